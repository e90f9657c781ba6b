/*
 * Holds the connection choice (a COM port, or an IP address and port as strings) and turns the IP
 * pair into typed values on request; Copy gives a separate object with the same five values.
 */
using System.Net;
using System.Text.RegularExpressions;

namespace TextLink_V3.Model
{
	public class InterfaceConfig
	{
		private string _com;
		private bool _usbIsActive;
		private string _ipAddress;
		private string _port;
		private bool _connected;

		public InterfaceConfig()
		{
			_com = "";
			_usbIsActive = true;
			_ipAddress = "192.168.000.50";
			_port = "502";
			_connected = false;
		}

		public string ComPort { get { return _com; } set { _com = value; } }
		public bool UsbIsActive { get { return _usbIsActive; } set { _usbIsActive = value; } }
		public string IpAddress { get { return _ipAddress; } set { _ipAddress = value; } }
		public string Port { get { return _port; } set { _port = value; } }
		public bool Connected { get { return _connected; } set { _connected = value; } }

		public void GetIpAndPort(out IPAddress ip, out ushort port)
		{
			IPAddress.TryParse(Regex.Replace(IpAddress, "\\b0+(\\d+)", "$1"), out ip);
			ushort.TryParse(Port, out port);
		}

		public InterfaceConfig Copy()
		{
			return new InterfaceConfig
			{
				ComPort = this.ComPort,
				UsbIsActive = this.UsbIsActive,
				IpAddress = this.IpAddress,
				Port = this.Port,
				Connected = this.Connected
			};
		}
	}
}
