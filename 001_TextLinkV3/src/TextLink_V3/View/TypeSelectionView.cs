/*
 * Dialog for choosing the TI125 type, where the list index is the type number, with a line naming
 * the type of the connected device. OK raises OkClick and closes the dialog with DialogResult OK;
 * the caller reads the choice with GetTI125Type.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.View
{
	// Choice of the TI125 type (0 serial, 1 Modbus RTU, 2 Profibus DP, 3 Modbus TCP, 4 ProfiNet)
	public class TypeSelectionView : DialogView
	{
		/// <summary>
		/// The index into this array is the type number, 0 to 4.
		/// </summary>
		private static readonly string[] _types = { "Serial", "Modbus RTU", "Profibus DP", "Modbus TCP", "ProfiNet" };
		private readonly ComboBox _type = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Location = new Point(120, 12), Width = 160 };
		private readonly Label _connected = new Label { Location = new Point(12, 44), Size = new Size(270, 20) };

		public event EventHandler OkClick;

		public TypeSelectionView() : base("TA125 settings", new Size(294, 110))
		{
			_type.Items.AddRange(_types);
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(120, 72) };
			var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(205, 72) };
			ok.Click += (sender, e) => OkClick?.Invoke(this, e);
			AcceptButton = ok;
			CancelButton = cancel;
			Controls.AddRange(new Control[] { new Label { Text = "TI125 type", Location = new Point(12, 15), Size = new Size(100, 20) }, _type, _connected, ok, cancel });
		}

		public void SetTI125Type(int type)
		{
			// A type outside 0 to 4 selects nothing (-1).
			_type.SelectedIndex = type >= 0 && type < _types.Length ? type : -1;
		}

		public int GetTI125Type()
		{
			// Returns -1 when nothing is selected.
			return _type.SelectedIndex;
		}

		public void SetTypeOfConnectedTi(int type)
		{
			// Unknown numbers are shown as digits; for example, 7 gives "Connected TI125: 7".
			_connected.Text = "Connected TI125: " + (type >= 0 && type < _types.Length ? _types[type] : type.ToString());
		}

		protected override void OnFormClosed(FormClosedEventArgs e)
		{
			// Cleared on close, so a later showing of this instance starts without the old text
			// until SetTypeOfConnectedTi is called again.
			_connected.Text = "";
			base.OnFormClosed(e);
		}
	}
}
