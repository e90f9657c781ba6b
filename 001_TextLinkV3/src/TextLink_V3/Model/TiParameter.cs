/*
 * Holds the TI125 settings with the defaults the constructor sets. XmlSerializer writes the public
 * properties; the three IPAddress properties are ignored and are written instead through the
 * string properties under the same element names.
 */
using System;
using System.Net;
using System.Xml.Serialization;

namespace TextLink_V3.Model
{
	// Settings of the TI125, sent by EscGenerator.getSettingsEscString and saved with the pages.
	[Serializable]
	public class TiParameter
	{
		public string Language { get; set; }
		public int DeviceType { get; set; }

		// 0: serial
		public string Baud { get; set; }
		public string Parity { get; set; }
		public int Bits { get; set; }
		public int StopBits { get; set; }
		public string Protocol { get; set; }
		public string Answer { get; set; }
		public int Skip1 { get; set; }
		public int DeviceAddressLength { get; set; }
		public int DeviceAddress { get; set; }
		public int WatchdogTime { get; set; }
		public int StartDelimiter { get; set; }
		public int EndDelimiter { get; set; }
		public int StringTerminator { get; set; }
		public int DataLength { get; set; }
		public int Skip2 { get; set; }

		// 1: Modbus RTU, 2: Profibus DP, 3: Modbus TCP, 4: ProfiNet
		public int DeviceAddressRtu { get; set; }
		public int DInNo { get; set; }
		public int DeviceAddressDp { get; set; }

		/// <summary>
		/// Skipped by XmlSerializer; saved through IpAsString and the two properties like it below.
		/// </summary>
		[XmlIgnore]
		public IPAddress Ip { get; set; }
		[XmlIgnore]
		public IPAddress Gateway { get; set; }
		[XmlIgnore]
		public IPAddress Netmask { get; set; }

		/// <summary>
		/// Element "Ip" is written from this string; reading back goes through IPAddress.Parse,
		/// which throws on text that isn't an address.
		/// </summary>
		[XmlElement("Ip")]
		public string IpAsString
		{
			get { return Ip?.ToString(); }
			set { Ip = IPAddress.Parse(value); }
		}

		[XmlElement("Gateway")]
		public string GatewayAsString
		{
			get { return Gateway?.ToString(); }
			set { Gateway = IPAddress.Parse(value); }
		}

		[XmlElement("Netmask")]
		public string NetmaskAsString
		{
			get { return Netmask?.ToString(); }
			set { Netmask = IPAddress.Parse(value); }
		}

		public int Port { get; set; }
		public bool UseDhcp { get; set; }

		/// <summary>
		/// XmlSerializer also runs this constructor before applying the saved values, so elements
		/// missing from a saved file keep these defaults.
		/// </summary>
		public TiParameter()
		{
			Language = "English";
			DeviceType = 0;
			Baud = "9600";
			Parity = "none";
			Bits = 8;
			StopBits = 1;
			Protocol = "off";
			Answer = "off";
			Skip1 = 0;
			DeviceAddressLength = 0;
			DeviceAddress = 0;
			WatchdogTime = 0;
			StartDelimiter = 2;
			EndDelimiter = 3;
			StringTerminator = 0;
			DataLength = 0;
			Skip2 = 0;
			DeviceAddressRtu = 1;
			DInNo = 0;
			DeviceAddressDp = 3;
			Ip = IPAddress.Parse("192.168.0.50");
			Gateway = IPAddress.Parse("192.168.0.1");
			Netmask = IPAddress.Parse("255.255.255.0");
			Port = 502;
			UseDhcp = false;
		}
	}
}
