using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using ModbusLib.Tests;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using Xunit;

// The jobs of TextLink V3 that talk to the TA125, through MainModel and TiInterfaceModel as the presenters call them,
// against the TA125 stand-in (TI125 type 2) over Ethernet on 127.0.0.1; what the stand-in printed is read.
public class DeviceTests : IClassFixture<StandIn>
{
	readonly StandIn standIn;

	public DeviceTests(StandIn standIn) { this.standIn = standIn; }

	// As InterfaceSelectionPresenter passes the fields on and tests the connection
	static bool Connect(TiInterfaceModel ti, string ip, string port)
	{
		ti.SelectUsbInterface(false);
		ti.SetIp(ip);
		ti.SetPort(port);
		return ti.TestTiOverEth();
	}

	MainModel ConnectedModel()
	{
		var model = new MainModel();
		model.ActivePageNumber = 1;
		Assert.True(Connect(model.TiInterface, "127.0.0.1", standIn.Port.ToString()));
		return model;
	}

	// As the editor hands a typed text to the model
	static void Type(MainModel model, string text)
	{
		using (var editor = new RichTextBox())
		{
			editor.Text = text;
			model.SetRtf(new RtbParameter(editor.Rtf, 0, 0));
		}
	}

	// Where the stand-in printed the text (after from), waiting for it a bounded time; the window's thread
	// (here the test's) takes the transfer's progress and end
	int Printed(string text, int from = 0) { return Printed(standIn, text, from); }

	static int Printed(StandIn device, string text, int from = 0)
	{
		Until(() => device.Output.IndexOf(text, from) >= 0);
		Assert.Contains(text, device.Output.Substring(from));
		return device.Output.IndexOf(text, from);
	}

	static void Until(Func<bool> condition, int milliseconds = 10000)
	{
		var watch = Stopwatch.StartNew();
		while (!condition() && watch.ElapsedMilliseconds < milliseconds) { Application.DoEvents(); Thread.Sleep(20); }
	}

	static void Finished(TiInterfaceModel ti)
	{
		Until(() => !ti.TransferIsBusy(), 20000);
		Assert.False(ti.TransferIsBusy());
	}

	[Fact]
	public void ConnectsOverEthernetWithValidFieldsAndReadsTheType()
	{
		var ti = new MainModel().TiInterface;
		ti.SelectUsbInterface(false);
		ti.SetIp("127.0.0.300");
		ti.SetPort(standIn.Port.ToString());
		Assert.False(ti.IpAndPortIsValid());
		ti.SetIp("127.000.0.01");
		Assert.True(ti.IpAndPortIsValid());

		Assert.True(Connect(ti, "127.0.0.1", standIn.Port.ToString()));
		Assert.Equal("TI125: Connected 127.0.0.1", ti.GetInterfaceStatus());
		Assert.Equal(2, ti.GetConnectedType());
	}

	[Fact]
	public void AbsentDeviceIsReportedAndATestAfterAChangeConnectsAnew()
	{
		int from = standIn.Output.Length;
		var model = ConnectedModel();
		Printed("TA125 received: <ESC>[2J<ESC>[H<ESC>[m", from);   // the live display of the connection is through
		var ti = model.TiInterface;
		int errors = 0;
		ti.Error += (s, e) => errors++;

		Assert.False(Connect(ti, "127.0.0.1", StandIn.FreePort().ToString()));
		Assert.Equal("TI125: Not Connected", ti.GetInterfaceStatus());
		Assert.Equal("TI125 does not respond!", ti.ErrorString);
		Assert.Equal(1, errors);
		Assert.Equal(-1, ti.GetConnectedType());

		Assert.True(Connect(ti, "127.0.0.1", standIn.Port.ToString()));
	}

	[Fact]
	public void EachChangeSendsTheActivePage()
	{
		var model = ConnectedModel();
		Type(model, "Live text");
		Printed("TA125 received: <ESC>[2J<ESC>[H<ESC>[mLive text");
		model.SetOutput(true);
		Printed("TA125 received: <ESC>[2J<ESC>[H<ESC>[1X<ESC>[mLive text");
	}

	[Fact]
	public void MasterResetReachesTheTa125()
	{
		ConnectedModel().TiInterface.MasterResetTa125();
		Printed("TA125 received: <ESC>[22l");
	}

	[Fact]
	public void UploadStoresTheUsedPagesAndEraseErasesAllUnlessCancelled()
	{
		var model = ConnectedModel();
		var ti = model.TiInterface;
		Type(model, "Stored one");
		model.ActivePageNumber = 3;
		Type(model, "Stored three");

		int from = standIn.Output.Length;
		ti.UpLoadPages(model.getUsedPages());
		Finished(ti);
		Printed("TA125 page 1 stored: <ESC>[2J<ESC>[H<ESC>[mStored one", from);
		Printed("TA125 page 3 stored: <ESC>[2J<ESC>[H<ESC>[mStored three", from);
		Assert.DoesNotContain("TA125 page 2 stored", standIn.Output.Substring(from));

		from = standIn.Output.Length;
		ti.ErasePages();
		ti.CancelTransfer();
		Finished(ti);
		Printed("TA125 page 1 erased", from);
		Assert.DoesNotContain("TA125 page 255 erased", standIn.Output.Substring(from));

		ti.ErasePages();
		Finished(ti);
		Printed("TA125 page 255 erased", from);
	}

	[Fact]
	public void SettingsOfTheChosenTypeAreUploaded()
	{
		var model = ConnectedModel();
		var parameter = new TiParameter { DeviceType = 3, Port = 1502 };
		model.SetTiParameter(parameter);
		model.TiInterface.WriteNormalMode(EscGenerator.getSettingsEscString(model.GetTiParameter()));
		Printed("<ESC>[19;1502h");
	}

	[Fact]
	public void RecalledPageIsShownAndThePageModeRegisterRead()
	{
		var model = ConnectedModel();
		var ti = model.TiInterface;
		Type(model, "Recall me");
		ti.UpLoadPages(model.getUsedPages());
		Finished(ti);

		ti.WriteNormalMode(EscGenerator.getRecallPage(1));
		Printed("|Recall me", Printed("TA125 received: <ESC>[1T"));
		ti.ReadPageModeRegister40001(out ushort register);
		Assert.Equal(0x0080, register);
	}

	// Through the main window's TA125 menu after the TI125 went away: each failure is reported (the message boxes
	// answered with OK), and the transfer's window, shown meanwhile, closes when the transfer ends
	[Fact]
	public void TransferAfterTheTi125WentAwayIsReportedAndItsWindowCloses()
	{
		MainWindowTests.InMainWindow((model, view) =>
		{
			var reported = new List<string>();
			var answer = new System.Windows.Forms.Timer { Interval = 50 };
			answer.Tick += (s, e) =>
			{
				foreach (Form form in Application.OpenForms.Cast<Form>().ToArray())
				{
					Button ok = MainWindowTests.All(form).OfType<Button>().FirstOrDefault(b => b.Text == "OK");
					if (ok != null) { reported.Add(form.Text); ok.PerformClick(); }
				}
			};
			ToolStripMenuItem ta125 = view.MainMenuStrip.Items.Cast<ToolStripMenuItem>().Single(m => m.Text == "TA125");
			answer.Start();
			try
			{
				using (var gone = new StandIn())
				{
					// its first answer may take longer than the master waits, while mono compiles it
					using (var warm = new ModbusLib.ModbusInterface(System.Net.IPAddress.Loopback, gone.Port)) { Until(() => !warm.isBusy()); }
					Assert.True(Connect(model.TiInterface, "127.0.0.1", gone.Port.ToString()));
					Printed(gone, "TA125 received: <ESC>[2J<ESC>[H<ESC>[m");   // the live display of the connection is through
				}
				ta125.DropDownItems.Cast<ToolStripItem>().Single(m => m.Text == "Master reset").PerformClick();
				Assert.Equal(new[] { "Comunication error" }, reported);
				ta125.DropDownItems.Cast<ToolStripItem>().Single(m => m.Text == "Upload pages").PerformClick();
				Assert.Contains("Comunication error", reported.Skip(1));
				Assert.False(ta125.Enabled);
			}
			finally
			{
				answer.Dispose();
			}
		});
	}

	// USB, the default interface: the TI125 is looked up through WMI in the program's working folder, where the
	// stand-in announces itself beside its COM port. A folder of its own, with the program's fonts: the other
	// tests' models watch theirs.
	[Fact]
	public void UsbConnectsToTheAttachedTi125AndFollowsItsComingAndGoing()
	{
		string folder = Path.Combine(Path.GetTempPath(), "ta125-usb-" + Guid.NewGuid().ToString("N"));
		Directory.CreateDirectory(Path.Combine(folder, "resources"));
		foreach (string font in Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "resources")))
			File.Copy(font, Path.Combine(folder, "resources", Path.GetFileName(font)));
		string workingFolder = Directory.GetCurrentDirectory();
		Directory.SetCurrentDirectory(folder);
		StandIn usb = StandIn.OnUsb(Path.Combine(folder, "COM5"));
		try
		{
			var model = new MainModel();
			model.ActivePageNumber = 1;
			var ti = model.TiInterface;
			Assert.Equal("TI125: Connected COM5", ti.GetInterfaceStatus());
			Type(model, "Over USB");
			Printed(usb, "TA125 received: <ESC>[2J<ESC>[H<ESC>[mOver USB");

			usb.Dispose();
			Until(() => !ti.IsConnected);
			Assert.Equal("TI125: Not Connected", ti.GetInterfaceStatus());

			usb = StandIn.OnUsb(Path.Combine(folder, "COM6"));
			Until(() => ti.IsConnected);
			Assert.Equal("TI125: Connected COM6", ti.GetInterfaceStatus());

			ti.SelectUsbInterface(false);   // Ethernet chosen in Interface settings, then USB again
			ti.SelectUsbInterface(true);
			Assert.Equal("TI125: Connected COM6", ti.GetInterfaceStatus());
		}
		finally
		{
			usb.Dispose();
			Directory.SetCurrentDirectory(workingFolder);
		}
	}
}
