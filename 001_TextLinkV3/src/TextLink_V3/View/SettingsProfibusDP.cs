/*
 * Profibus DP settings: the slave address and the digital input logic beyond Language.
 */
using System.Windows.Forms;
using TextLink_V3.Model;

namespace TextLink_V3.View
{
	// TI125 type 2: Profibus DP
	public class SettingsProfibusDP : SettingsBase
	{
		private readonly ComboBox _dinLogic;
		private readonly NumericUpDown _address;

		public SettingsProfibusDP(TiParameter parameter) : base(parameter, "TI125 Profibus DP settings")
		{
			// Limited to 0 to 126; a stored value outside this range is clamped when shown.
			_address = AddNumber("Slave address", 0, 126, parameter.DeviceAddressDp);
			_dinLogic = AddDinLogic(parameter.DInNo);
		}

		protected override void TakeValues()
		{
			Parameter.DeviceAddressDp = (int)_address.Value;
			Parameter.DInNo = ChosenIndex(_dinLogic, Parameter.DInNo);
		}
	}
}
