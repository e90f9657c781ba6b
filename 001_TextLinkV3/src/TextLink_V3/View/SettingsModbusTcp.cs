/*
 * Modbus TCP settings: IP, gateway, netmask, port, DHCP and digital input, filled from parameter.
 * OK is refused until all three addresses parse as IPv4. TakeValues stores the parsed addresses
 * back into Parameter.
 */
using System.Windows.Forms;
using TextLink_V3.Model;

namespace TextLink_V3.View
{
	// TI125 type 3: Modbus TCP
	public class SettingsModbusTcp : SettingsBase
	{
		private readonly TextBox _ip, _gateway, _netmask;
		private readonly NumericUpDown _port;
		private readonly CheckBox _dhcp;
		private readonly ComboBox _dinLogic;

		public SettingsModbusTcp(TiParameter parameter) : base(parameter, "TI125 Modbus TCP settings")
		{
			_ip = AddIp("IP address", parameter.Ip);
			_gateway = AddIp("Gateway", parameter.Gateway);
			_netmask = AddIp("Netmask", parameter.Netmask);
			_port = AddNumber("Port", 0, 65535, parameter.Port);
			// The DHCP box is independent: the addresses are still validated when it is checked.
			_dhcp = AddCheck("DHCP", parameter.UseDhcp);
			_dinLogic = AddDinLogic(parameter.DInNo);
		}

		/// <summary>
		/// Each ParseIp call runs before the &amp;&amp; chain, so every bad field is marked at once
		/// rather than only the first.
		/// </summary>
		protected override bool ValuesAreValid()
		{
			bool ip = ParseIp(_ip) != null;
			bool gateway = ParseIp(_gateway) != null;
			bool netmask = ParseIp(_netmask) != null;
			return ip && gateway && netmask;
		}

		protected override void TakeValues()
		{
			// Parsed again here; OkClick calls TakeValues only after ValuesAreValid passed, so
			// these values are not null.
			Parameter.Ip = ParseIp(_ip);
			Parameter.Gateway = ParseIp(_gateway);
			Parameter.Netmask = ParseIp(_netmask);
			Parameter.Port = (int)_port.Value;
			Parameter.UseDhcp = _dhcp.Checked;
			Parameter.DInNo = ChosenIndex(_dinLogic, Parameter.DInNo);
		}
	}
}
