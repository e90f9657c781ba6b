/*
 * ProfiNet settings: beyond Language, only the digital input logic, stored as its index in DInNo.
 */
using System.Windows.Forms;
using TextLink_V3.Model;

namespace TextLink_V3.View
{
	// TI125 type 4: ProfiNet
	public class SettingsProfiNet : SettingsBase
	{
		private readonly ComboBox _dinLogic;

		public SettingsProfiNet(TiParameter parameter) : base(parameter, "TI125 ProfiNet settings")
		{
			_dinLogic = AddDinLogic(parameter.DInNo);
		}

		protected override void TakeValues()
		{
			Parameter.DInNo = ChosenIndex(_dinLogic, Parameter.DInNo);
		}
	}
}
