/*
 * Keeps the device settings and 256 pages, and writes or reads them as XML. Change detection
 * compares a keyed hash of the current object with one taken after construction, a save or a load.
 * Once a difference is seen the flag stays set until the next reset, so undoing an edit still
 * counts as a change.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace TextLink_V3.Model
{
	[XmlRoot("TextLink", Namespace = "http://www.vendor.example", IsNullable = false)]
	public class SaveableConfig
	{
		[XmlIgnore]
		private bool _dirty = false;

		public bool DataChanged()
		{
			if (!_dirty)
			{
				byte[] secretKey = { 0x00, 0x00, 0x00, 0x00 };
				var newHash = this.GetKeyedHash<HMACMD5>(secretKey);
				_dirty = (newHash != startHash);
			}
			return _dirty;
		}

		public void ResetDataChanged()
		{
			byte[] secretKey = { 0x00, 0x00, 0x00, 0x00 };
			startHash = this.GetKeyedHash<HMACMD5>(secretKey);
			_dirty = false;
		}

		public TiParameter settings;

		[NonSerialized]
		private string startHash;

		[XmlElement("Page")]
		public Page[] page = new Page[256];

		public SaveableConfig()
		{
			settings = new TiParameter();
			for (int i = 0; i < page.Count(); i++)
			{
				page[i] = new Page();
			}
			ResetDataChanged();
		}

		public void Save(string path)
		{
			try
			{
				XmlSerializer serializer = new XmlSerializer(typeof(SaveableConfig));
				using (TextWriter writer = new StreamWriter(path))
				{
					serializer.Serialize(writer, this);
				}
				// The saved state becomes the new reference only after the file was written; on
				// error the change state is left as it was.
				ResetDataChanged();
			}
			catch (Exception ex)
			{
				MessageBox.Show("Can't read: " + path + Environment.NewLine +
					"Error: " + ex.Message
				);
			}
		}

		public void Load(string path)
		{
			XmlSerializer serializer = new XmlSerializer(typeof(SaveableConfig));
			try
			{
				using (FileStream stream = new FileStream(path, FileMode.Open))
				{
					SaveableConfig config = (SaveableConfig)serializer.Deserialize(stream);
					// Only settings and pages are taken from the file. On any error a message is
					// shown, and the current data and change state are kept.
					this.settings = config.settings;
					this.page = config.page;
				}
				ResetDataChanged();
			}
			catch (Exception ex)
			{
				MessageBox.Show("Can't read: " + path + Environment.NewLine +
					"Error: " + ex.Message
				);
			}
		}
	}
}
