/*
 * Dialog for choosing between a USB link and an Ethernet link given by IP address and port, with a
 * connection test and a status line. It holds no logic of its own: every change to the USB choice,
 * the IP, the port and every Test click is raised again as an event with the dialog as sender. The
 * caller then pushes its results back through the setters: status text, enabled states and the
 * validity colour.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.View
{
	// Interface settings: USB or Ethernet (IP and port), connection test and status
	public class InterfaceSelection : DialogView
	{
		/// <summary>
		/// Both radio buttons sit directly on the form, so WinForms makes them exclusive and
		/// checking one unchecks the other.
		/// </summary>
		private readonly RadioButton _usb = new RadioButton { Text = "USB", Location = new Point(12, 12), Size = new Size(100, 22) };
		private readonly RadioButton _ethernet = new RadioButton { Text = "Ethernet", Location = new Point(12, 40), Size = new Size(100, 22) };
		private readonly TextBox _ip = new TextBox { Location = new Point(120, 68), Width = 160 };
		private readonly TextBox _port = new TextBox { Location = new Point(120, 96), Width = 160 };
		private readonly Button _test = new Button { Text = "Test", Location = new Point(120, 124) };
		private readonly Label _status = new Label { Location = new Point(12, 156), Size = new Size(270, 20) };
		private readonly Button _ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(120, 184) };

		public event EventHandler UsbSelectedChanged;
		public event EventHandler IpChanged;
		public event EventHandler PortChanged;
		public event EventHandler TestClick;

		public InterfaceSelection() : base("Interface settings", new Size(294, 220))
		{
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(205, 184) };
			// Only _usb is watched. Because the pair is exclusive, switching to Ethernet also
			// unchecks _usb and so still raises UsbSelectedChanged.
			_usb.CheckedChanged += (sender, e) => UsbSelectedChanged?.Invoke(this, e);
			_ip.TextChanged += (sender, e) => IpChanged?.Invoke(this, e);
			_port.TextChanged += (sender, e) => PortChanged?.Invoke(this, e);
			_test.Click += (sender, e) => TestClick?.Invoke(this, e);
			// Enter clicks OK and Esc clicks Cancel, and their DialogResult values close the
			// dialog.
			AcceptButton = _ok;
			CancelButton = cancel;
			Controls.AddRange(new Control[] {
				_usb, _ethernet,
				new Label { Text = "IP address", Location = new Point(30, 71), Size = new Size(88, 20) }, _ip,
				new Label { Text = "Port", Location = new Point(30, 99), Size = new Size(88, 20) }, _port,
				_test, _status, _ok, cancel });
		}

		public bool IsUsbSelected() { return _usb.Checked; }
		public string GetIp() { return _ip.Text; }
		public string GetPort() { return _port.Text; }

		public void SetUsbSelected(bool usb)
		{
			// Both buttons are set explicitly, so a call with false leaves Ethernet checked rather
			// than neither.
			_usb.Checked = usb;
			_ethernet.Checked = !usb;
		}

		public void SetIp(string ip) { _ip.Text = ip; }
		public void SetPort(string port) { _port.Text = port; }
		public void SetStatus(string status) { _status.Text = status; }

		public void SetEthernetEnabled(bool enabled)
		{
			_ip.Enabled = enabled;
			_port.Enabled = enabled;
		}

		// Marks the IP and port fields when they don't hold a valid address
		public void SetIpAndPortValid(bool valid)
		{
			_ip.BackColor = valid ? SystemColors.Window : Color.LightPink;
			// The port copies the IP field's colour, so both fields are always marked or cleared
			// together.
			_port.BackColor = _ip.BackColor;
		}

		public void SetTestEnabled(bool enabled) { _test.Enabled = enabled; }
		public void SetOkEnabled(bool enabled) { _ok.Enabled = enabled; }
	}
}
