/*
 * Serial settings: line format, protocol, answer, addressing, watchdog, delimiters, terminator and
 * data lengths, filled from parameter and written back to Parameter by TakeValues. List fields
 * keep their old value when nothing is selected, while numeric fields are always taken from their
 * controls.
 */
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.View.GuiElements;

namespace TextLink_V3.View
{
	// TI125 type 0: serial interface
	public class SettingsSerial : SettingsBase
	{
		private readonly ComboBox _baud, _parity, _bits, _stopBits, _protocol, _answer;
		private readonly NumericUpDown _skip1, _addressLength, _address, _watchdog, _startDelimiter, _endDelimiter, _stringTerminator, _dataLength, _skip2;

		public SettingsSerial(TiParameter parameter) : base(parameter, "TI125 Serial settings")
		{
			_baud = AddCombo("Baud rate", new ComboBoxBaud(), parameter.Baud);
			_parity = AddCombo("Parity", new ComboBoxParity(), parameter.Parity);
			// The items are boxed ints, so one is preselected only when parameter.Bits equals 7 or
			// 8 as an object. Otherwise nothing is selected and TakeValues keeps the old value.
			_bits = AddChoice("Data bits", new object[] { 7, 8 }, parameter.Bits);
			_stopBits = AddChoice("Stop bits", new object[] { 1, 2 }, parameter.StopBits);
			// Protocol and Answer each get their own ComboBoxProtocol holding "off" and "on".
			_protocol = AddCombo("Protocol", new ComboBoxProtocol(), parameter.Protocol);
			_answer = AddCombo("Answer", new ComboBoxProtocol(), parameter.Answer);
			_skip1 = AddNumber("Skip 1", 0, 255, parameter.Skip1);
			_addressLength = AddNumber("Address length", 0, 255, parameter.DeviceAddressLength);
			_address = AddNumber("Address", 0, 255, parameter.DeviceAddress);
			// The watchdog allows 0 to 65535, while the other numeric rows here allow 0 to 255;
			// values outside these ranges are clamped when shown.
			_watchdog = AddNumber("Watchdog time", 0, 65535, parameter.WatchdogTime);
			_startDelimiter = AddNumber("Start delimiter", 0, 255, parameter.StartDelimiter);
			_endDelimiter = AddNumber("End delimiter", 0, 255, parameter.EndDelimiter);
			_stringTerminator = AddNumber("String terminator", 0, 255, parameter.StringTerminator);
			_dataLength = AddNumber("Data length", 0, 255, parameter.DataLength);
			_skip2 = AddNumber("Skip 2", 0, 255, parameter.Skip2);
		}

		/// <summary>
		/// A NumericUpDown always holds a value within its range, so the numeric fields need no
		/// check before the cast.
		/// </summary>
		protected override void TakeValues()
		{
			Parameter.Baud = Chosen(_baud, Parameter.Baud);
			Parameter.Parity = Chosen(_parity, Parameter.Parity);
			Parameter.Bits = Chosen(_bits, Parameter.Bits);
			Parameter.StopBits = Chosen(_stopBits, Parameter.StopBits);
			Parameter.Protocol = Chosen(_protocol, Parameter.Protocol);
			Parameter.Answer = Chosen(_answer, Parameter.Answer);
			Parameter.Skip1 = (int)_skip1.Value;
			Parameter.DeviceAddressLength = (int)_addressLength.Value;
			Parameter.DeviceAddress = (int)_address.Value;
			Parameter.WatchdogTime = (int)_watchdog.Value;
			Parameter.StartDelimiter = (int)_startDelimiter.Value;
			Parameter.EndDelimiter = (int)_endDelimiter.Value;
			Parameter.StringTerminator = (int)_stringTerminator.Value;
			Parameter.DataLength = (int)_dataLength.Value;
			Parameter.Skip2 = (int)_skip2.Value;
		}
	}
}
