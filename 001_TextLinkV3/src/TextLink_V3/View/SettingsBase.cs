using System;
using System.Drawing;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.View.GuiElements;

namespace TextLink_V3.View
{
	// Settings dialog of a TI125 type: shows the fields its settings ESC string sends
	// (EscGenerator.getSettingsEscString) and writes them into Parameter on OK only.
	public class SettingsBase : DialogView
	{
		private const int RowHeight = 28;
		private readonly ComboBoxSprache _language = new ComboBoxSprache();
		private readonly Button _ok = new Button { Text = "OK", DialogResult = DialogResult.None };
		private readonly Button _cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
		private int _rows;

		public TiParameter Parameter { get; private set; }

		protected SettingsBase(TiParameter parameter, string title) : base(title, new Size(342, 60))
		{
			Parameter = parameter;
			AcceptButton = _ok;
			CancelButton = _cancel;
			Controls.Add(_ok);
			Controls.Add(_cancel);
			_ok.Click += OkClick;

			AddCombo("Language", _language, parameter.Language);
		}

		protected void AddRow(string label, Control control)
		{
			int y = 12 + _rows++ * RowHeight;
			Controls.Add(new Label { Text = label, Location = new Point(12, y + 3), Size = new Size(150, 20) });
			control.Location = new Point(170, y);
			control.Width = 160;
			Controls.Add(control);

			int buttonsY = 12 + _rows * RowHeight + 8;
			_ok.Location = new Point(170, buttonsY);
			_cancel.Location = new Point(255, buttonsY);
			ClientSize = new Size(342, buttonsY + 35);
		}

		protected ComboBox AddCombo(string label, ComboBox combo, object value)
		{
			combo.DropDownStyle = ComboBoxStyle.DropDownList;
			AddRow(label, combo);
			combo.SelectedItem = value;
			return combo;
		}

		protected ComboBox AddChoice(string label, object[] items, object value)
		{
			var combo = new ComboBox();
			combo.Items.AddRange(items);
			return AddCombo(label, combo, value);
		}

		// Digital input logic: the TI125 value is the index
		protected ComboBox AddDinLogic(int value)
		{
			object[] logic = { "normally open", "normally closed" };
			return AddChoice("Digital input", logic, value >= 0 && value < logic.Length ? logic[value] : null);
		}

		protected NumericUpDown AddNumber(string label, int min, int max, int value)
		{
			var number = new NumericUpDown { Minimum = min, Maximum = max };
			number.Value = Math.Max(min, Math.Min(max, value));
			AddRow(label, number);
			return number;
		}

		protected TextBox AddIp(string label, IPAddress value)
		{
			var text = new TextBox { Text = value == null ? "" : value.ToString() };
			AddRow(label, text);
			return text;
		}

		protected CheckBox AddCheck(string label, bool value)
		{
			var check = new CheckBox { Checked = value };
			AddRow(label, check);
			return check;
		}

		// The entry chosen, or the old value when none is chosen
		protected static T Chosen<T>(ComboBox combo, T oldValue)
		{
			return combo.SelectedItem == null ? oldValue : (T)combo.SelectedItem;
		}

		protected static int ChosenIndex(ComboBox combo, int oldValue)
		{
			return combo.SelectedIndex < 0 ? oldValue : combo.SelectedIndex;
		}

		// An IPv4 address of four parts, leading zeros stripped as InterfaceConfig does, or null (and the field
		// marked) when the text is none
		protected static IPAddress ParseIp(TextBox text)
		{
			IPAddress ip = null;
			string digits = Regex.Replace(text.Text.Trim(), "\\b0+(\\d+)", "$1");
			bool valid = digits.Split('.').Length == 4 && IPAddress.TryParse(digits, out ip) && ip.AddressFamily == AddressFamily.InterNetwork;
			text.BackColor = valid ? SystemColors.Window : Color.LightPink;
			return valid ? ip : null;
		}

		// Checks the fields; false keeps the dialog open
		protected virtual bool ValuesAreValid()
		{
			return true;
		}

		// Writes the fields of the type into Parameter
		protected virtual void TakeValues()
		{
		}

		private void OkClick(object sender, EventArgs e)
		{
			if (ValuesAreValid())
			{
				Parameter.Language = Chosen(_language, Parameter.Language);
				TakeValues();
				DialogResult = DialogResult.OK;
			}
		}
	}
}
