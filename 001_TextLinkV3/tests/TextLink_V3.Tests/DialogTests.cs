/*
 * Two xunit tests build real WinForms dialogs, drive them only through their controls, and then
 * check the object they were given. The first test shows SettingsModbusTcp over a fresh
 * TiParameter. It presses OK with a bad address and then a good one, and checks that the parameter
 * changes only when the dialog result is OK. The second test joins InterfaceSelection to a
 * MainModel through InterfaceSelectionPresenter and does its work in the Shown handler. Its
 * asserts read flags captured there, so they rely on presenter.Show returning only after the view
 * has closed.
 */
using System.Linq;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using TextLink_V3.View;
using Xunit;

// The settings dialogs and the interface settings, driven through their fields and buttons.
public class DialogTests
{
	static Button FindButton(Form form, string text)
	{
		// Only the form's direct Controls are searched, so a button inside a panel would make
		// First throw.
		return form.Controls.OfType<Button>().First(b => b.Text == text);
	}

	[Fact]
	public void SettingsDialogWritesTheParameterOnlyOnOkAndReadsTheIpInFourDecimalParts()
	{
		var parameter = new TiParameter();
		using (var dialog = new SettingsModbusTcp(parameter))
		{
			dialog.Show();
			TextBox ip = dialog.Controls.OfType<TextBox>().First();
			dialog.Controls.OfType<NumericUpDown>().First().Value = 1502;

			ip.Text = "10.1.2";   // three parts: no address of the TI125
			FindButton(dialog, "OK").PerformClick();
			Assert.NotEqual(DialogResult.OK, dialog.DialogResult);
			Assert.Equal("192.168.0.50", parameter.Ip.ToString());
			Assert.Equal(502, parameter.Port);

			ip.Text = "010.000.000.007";   // leading zeros are no octal
			FindButton(dialog, "OK").PerformClick();
			Assert.Equal(DialogResult.OK, dialog.DialogResult);
			Assert.Equal("10.0.0.7", parameter.Ip.ToString());
			Assert.Equal(1502, parameter.Port);
		}
	}

	[Fact]
	public void InterfaceSettingsRefuseABadIpAndCancelRestoresTheInterface()
	{
		var model = new MainModel();
		var view = new InterfaceSelection();
		var presenter = new InterfaceSelectionPresenter(model, view);
		// Each flag starts at the opposite of its expected value, so the asserts fail if the Shown
		// handler never ran.
		bool okWithBadIp = true, testWithBadIp = true, okWithGoodIp = false, usbWhileShown = true;
		view.Shown += (s, e) =>
		{
			view.SetUsbSelected(false);
			view.SetIp("192.168.0.x");
			okWithBadIp = FindButton(view, "OK").Enabled;
			testWithBadIp = FindButton(view, "Test").Enabled;
			view.SetIp("127.0.0.1");
			okWithGoodIp = FindButton(view, "OK").Enabled;
			usbWhileShown = model.TiInterface.UsbIsSelected();
			view.Close();
		};

		presenter.Show();

		Assert.False(okWithBadIp);
		Assert.False(testWithBadIp);
		Assert.True(okWithGoodIp);
		Assert.False(usbWhileShown);
		Assert.True(model.TiInterface.UsbIsSelected());
		// Closing without OK gives back USB and the stored address in its zero-padded form, not
		// the typed 127.0.0.1.
		Assert.Equal("192.168.000.50", model.TiInterface.GetIp());
	}
}
