using System;
using System.Windows.Forms;

namespace TextLink_V3.View.GuiElements
{
	// Combo boxes of the TI125 settings dialogs; the TI125 value of an entry is its index in the list.
	public class TiValueComboBox : ComboBox
	{
		public TiValueComboBox(string[] values)
		{
			DropDownStyle = ComboBoxStyle.DropDownList;
			Items.AddRange(values);
		}
	}

	public class ComboBoxSprache : TiValueComboBox
	{
		private static readonly string[] _values = { "Deutsch", "English" };
		public ComboBoxSprache() : base(_values) { }
		public static int stringToTiValue(string value) { return Array.IndexOf(_values, value); }
	}

	public class ComboBoxBaud : TiValueComboBox
	{
		private static readonly string[] _values = { "300", "600", "1200", "2400", "4800", "9600", "19200", "38400" };
		public ComboBoxBaud() : base(_values) { }
		public static int stringToTiValue(string value) { return Array.IndexOf(_values, value); }
	}

	public class ComboBoxParity : TiValueComboBox
	{
		private static readonly string[] _values = { "none", "even", "odd" };
		public ComboBoxParity() : base(_values) { }
		public static int stringToTiValue(string value) { return Array.IndexOf(_values, value); }
	}

	// Protocol and answer of the serial TI125: off or on
	public class ComboBoxProtocol : TiValueComboBox
	{
		private static readonly string[] _values = { "off", "on" };
		public ComboBoxProtocol() : base(_values) { }
		public static int stringToTiValue(string value) { return Array.IndexOf(_values, value); }
	}
}
