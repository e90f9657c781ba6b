// Stand-in for System.Management (WMI), which is a Windows service: Mono's own assembly throws
// NotImplementedException, even from a watcher's finalizer. Only the members that UsbTools'
// UsbFinder and UsbWatcher call, answering as a machine with no PnP device attached:
// a search finds no device, a watcher starts and stops and never raises EventArrived.
using System.Collections;
using System.Collections.Generic;

namespace System.Management
{
	public class ManagementBaseObject
	{
		private readonly Dictionary<string, object> _properties = new Dictionary<string, object>();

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

		// This machine has no PnP devices to report: every query finds nothing.
		public ManagementObjectCollection Get()
		{
			return new ManagementObjectCollection(new List<ManagementBaseObject>());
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

		private bool _started;

		// No device is attached or detached here, so a started watcher has nothing to report.
		public void Start()
		{
			if (Query == null)
				throw new ArgumentNullException("Query");
			_started = true;
		}

		public void Stop()
		{
			_started = false;
		}

		public void Dispose()
		{
			Stop();
			EventArrived = null;
		}
	}
}
