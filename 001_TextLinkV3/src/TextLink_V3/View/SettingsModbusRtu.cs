/*
 * Modbus RTU settings: adds baud rate, parity, watchdog, slave address and digital-input rows
 * below the inherited Language row, each filled from parameter. TakeValues copies them back into
 * the same Parameter object.
 */
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.View.GuiElements;

namespace TextLink_V3.View
{
	// TI125 type 1: Modbus RTU
	public class SettingsModbusRtu : SettingsBase
	{
		private readonly ComboBox _baud, _parity, _dinLogic;
		private readonly NumericUpDown _watchdog, _address;

		public SettingsModbusRtu(TiParameter parameter) : base(parameter, "TI125 Modbus RTU settings")
		{
			_baud = AddCombo("Baud rate", new ComboBoxBaud(), parameter.Baud);
			_parity = AddCombo("Parity", new ComboBoxParity(), parameter.Parity);
			// AddNumber clamps out-of-range values, so a stored slave address of 0 shows as 1.
			_watchdog = AddNumber("Watchdog time", 0, 65535, parameter.WatchdogTime);
			_address = AddNumber("Slave address", 1, 247, parameter.DeviceAddressRtu);
			_dinLogic = AddDinLogic(parameter.DInNo);
		}

		protected override void TakeValues()
		{
			// Chosen keeps the old value when no entry is selected, for example when the stored
			// value matched no list entry.
			Parameter.Baud = Chosen(_baud, Parameter.Baud);
			Parameter.Parity = Chosen(_parity, Parameter.Parity);
			Parameter.WatchdogTime = (int)_watchdog.Value;
			Parameter.DeviceAddressRtu = (int)_address.Value;
			// The TI125 value is the index: 0 for normally open, 1 for normally closed.
			Parameter.DInNo = ChosenIndex(_dinLogic, Parameter.DInNo);
		}
	}
}
