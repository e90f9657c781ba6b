// Stand-in for System.Management (WMI), which is a Windows service: Mono's own assembly throws
// NotImplementedException, even from a watcher's finalizer. Only the members that UsbTools' UsbFinder and
// UsbWatcher call. It answers from the devices attached here: the TA125 stand-in started with --usb announces
// its TI125 in the working folder as COMn.pnp beside its COMn link (lines DeviceID=... and Name=...). A search
// lists each as a Win32_PnPEntity, named after its port as Windows names a USB serial port ("TI125 (COMn)");
// a started watcher looks at the working folder of its start twice a second and raises EventArrived when a
// device comes or goes.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;

namespace System.Management
{
	public class ManagementBaseObject
	{
		private readonly Dictionary<string, object> _properties = new Dictionary<string, object>();

		// An announced device: its lines, then its description and its name with the port
		internal ManagementBaseObject(string announcement)
		{
			foreach (string line in File.ReadAllLines(announcement).Where(l => l.Contains("=")))
				_properties[line.Substring(0, line.IndexOf('='))] = line.Substring(line.IndexOf('=') + 1);
			_properties["Description"] = _properties["Name"];
			_properties["Name"] += " (" + Path.GetFileNameWithoutExtension(announcement) + ")";
		}

		public object GetPropertyValue(string propertyName)
		{
			return _properties[propertyName];
		}
	}

	public class ManagementObjectCollection : IEnumerable<ManagementBaseObject>, IDisposable
	{
		private readonly List<ManagementBaseObject> _objects;

		internal ManagementObjectCollection(List<ManagementBaseObject> objects)
		{
			_objects = objects;
		}

		public IEnumerator<ManagementBaseObject> GetEnumerator() { return _objects.GetEnumerator(); }

		IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

		public void Dispose() { _objects.Clear(); }
	}

	public class ManagementObjectSearcher : IDisposable
	{
		public string QueryString { get; private set; }

		public ManagementObjectSearcher(string queryString)
		{
			QueryString = queryString;
		}

		// The devices announced in the working folder
		public ManagementObjectCollection Get()
		{
			var devices = new List<ManagementBaseObject>();
			foreach (string announcement in Announced(Directory.GetCurrentDirectory()))
			{
				try { devices.Add(new ManagementBaseObject(announcement)); }
				catch (IOException) { }   // gone since it was listed
			}
			return new ManagementObjectCollection(devices);
		}

		internal static string[] Announced(string folder)
		{
			return Directory.GetFiles(folder, "COM*.pnp").OrderBy(a => a).ToArray();
		}

		public void Dispose() { }
	}

	public class EventQuery
	{
		public string QueryString { get; set; }
	}

	public class WqlEventQuery : EventQuery
	{
		public WqlEventQuery(string queryOrEventClassName)
		{
			QueryString = queryOrEventClassName;
		}
	}

	public class EventArrivedEventArgs : EventArgs
	{
	}

	public delegate void EventArrivedEventHandler(object sender, EventArrivedEventArgs e);

	public class ManagementEventWatcher : IDisposable
	{
		public event EventArrivedEventHandler EventArrived;

		public EventQuery Query { get; set; }

		private Timer _poll;

		public void Start()
		{
			if (Query == null)
				throw new ArgumentNullException("Query");
			string folder = Directory.GetCurrentDirectory();
			string[] devices = ManagementObjectSearcher.Announced(folder);
			_poll = new Timer(state =>
			{
				string[] now = ManagementObjectSearcher.Announced(folder);
				if (now.SequenceEqual(devices)) return;
				devices = now;
				EventArrived?.Invoke(this, new EventArrivedEventArgs());
			}, null, 500, 500);
		}

		public void Stop()
		{
			_poll?.Dispose();
			_poll = null;
		}

		public void Dispose()
		{
			Stop();
			EventArrived = null;
		}
	}
}
