/*
 * Holds one page: its RTF, eight variable slots, the output and Xxl flags, the chosen colour and
 * the selection, in a shape XmlSerializer can write and read.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml.Serialization;

namespace TextLink_V3.Model
{
	[Serializable]
	public class Page
	{
		public MVariable[] VariableSet { get; set; }

		public bool OutputOn { get; set; }

		public bool Xxl { get; set; }

		public string Rtf { get; set; }

		[XmlIgnore]
		public Color SelectedColor { get; set; }

		/// <summary>
		/// The colour is written by name, so known colours such as Black come back unchanged on
		/// load.
		/// </summary>
		[XmlElement("SelectedColor")]
		public string SelectedColorAsString
		{
			get { return SelectedColor.Name; }
			set { SelectedColor = Color.FromName(value); }
		}

		public int SelectionStart { get; set; }

		public int SelectionLength { get; set; }

		public Page()
		{
			Rtf = "";
			VariableSet = new MVariable[8];
			Xxl = false;
			OutputOn = false;
			SelectedColor = Color.Black;
			SelectionStart = 0;
			SelectionLength = 0;
			for (int i = 0; i < 8; i++)
			{
				VariableSet[i] = new MVariable();
			}
		}
	}
}
