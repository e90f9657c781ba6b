using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TextLink_V3.View.GuiElements;

namespace TextLink_V3.View
{
	// Main window: menus, page number, output, XXL, colour, 8 variable rows, editor, preview and status.
	public class MainView : Form, IView
	{
		/// <summary>
		/// Raised in OnLoad before base.OnLoad, so its handlers run before any Load event handler
		/// and before the form is first shown.
		/// </summary>
		public event EventHandler Initialize;

		public event EventHandler UsedChanged;
		public event EventHandler TypeChanged;
		public event EventHandler LengthChanged;
		public event EventHandler PostLengthChanged;
		public event EventHandler OutputChanged;
		public event EventHandler XxlChanged;
		public event EventHandler ColorChanged;
		public event EventHandler PageNumberChanged;

		public event EventHandler RtbTextChanged;
		public event EventHandler RtbSelectionChanged;
		public event KeyEventHandler RtbKeyDown;
		public event EventHandler RtbCopy;
		public event EventHandler RtbPaste;

		public event EventHandler FileSave;
		public event EventHandler FileSaveAs;
		public event EventHandler FileLoad;
		public event EventHandler OpenInterfaceSettings;
		public event EventHandler MasterResetTa125;
		public event EventHandler ErasePagesTa125;
		public event EventHandler UpLoadPagesTa125;
		public event EventHandler SettingsTa125;
		public event EventHandler UpLoadSettingsTa125;
		public event EventHandler TestTa125;

		// The colours the TA125 knows: black normal, blue blinking, red inverse
		private static readonly Color[] _colors = { Color.Black, Color.Blue, Color.Red };
		/// <summary>
		/// Parallel to _colors: the name at index i labels the colour at index i, both in the
		/// colour menu and on the button.
		/// </summary>
		private static readonly string[] _colorNames = { "Normal", "Blink", "Inverse" };

		private readonly TiRichTextBox _rtb = new TiRichTextBox();
		private readonly Panel _preview = new Panel();
		/// <summary>
		/// Eight rows; the number argument of the per-row setters is the index here, so it must be
		/// 0 to 7 or the array access throws.
		/// </summary>
		private readonly GuiVariable[] _variables = new GuiVariable[8];
		private readonly NumericUpDown _pageNumber = new NumericUpDown();
		private readonly CheckBox _output = new CheckBox();
		private readonly CheckBox _xxl = new CheckBox();
		private readonly Button _color = new Button();
		private readonly ContextMenuStrip _colorMenu = new ContextMenuStrip();
		private readonly ToolStripMenuItem _saveMenu;
		private readonly ToolStripMenuItem _ta125Menu;
		private readonly ToolStripStatusLabel _status = new ToolStripStatusLabel();
		/// <summary>
		/// Returned by GetColor and changed only by SetColorButton.
		/// </summary>
		private Color _selectedColor = Color.Black;
		private bool _askAtClose;
		/// <summary>
		/// True only while Set runs an action; Raise drops events during that time.
		/// </summary>
		private bool _setting;

		public MainView()
		{
			Text = "TextLink V3";
			ClientSize = new Size(960, 560);
			StartPosition = FormStartPosition.CenterScreen;

			var menu = new MenuStrip();
			var fileMenu = new ToolStripMenuItem("File");
			fileMenu.DropDownItems.Add("Load...", null, (s, e) => FileLoad?.Invoke(this, e));
			// Starts disabled; OnFormClosing reads its Enabled state to choose between FileSave
			// and FileSaveAs.
			_saveMenu = new ToolStripMenuItem("Save", null, (s, e) => FileSave?.Invoke(this, e)) { Enabled = false };
			fileMenu.DropDownItems.Add(_saveMenu);
			fileMenu.DropDownItems.Add("Save As...", null, (s, e) => FileSaveAs?.Invoke(this, e));
			var interfaceMenu = new ToolStripMenuItem("Interface settings", null, (s, e) => OpenInterfaceSettings?.Invoke(this, e));
			// Disabled until SetEnableOnlineMenues(true) is called.
			_ta125Menu = new ToolStripMenuItem("TA125") { Enabled = false };
			_ta125Menu.DropDownItems.Add("Master reset", null, (s, e) => MasterResetTa125?.Invoke(this, e));
			_ta125Menu.DropDownItems.Add("Erase pages", null, (s, e) => ErasePagesTa125?.Invoke(this, e));
			_ta125Menu.DropDownItems.Add("Upload pages", null, (s, e) => UpLoadPagesTa125?.Invoke(this, e));
			_ta125Menu.DropDownItems.Add("Settings...", null, (s, e) => SettingsTa125?.Invoke(this, e));
			_ta125Menu.DropDownItems.Add("Upload settings", null, (s, e) => UpLoadSettingsTa125?.Invoke(this, e));
			_ta125Menu.DropDownItems.Add("Test...", null, (s, e) => TestTa125?.Invoke(this, e));
			menu.Items.AddRange(new ToolStripItem[] { fileMenu, interfaceMenu, _ta125Menu });
			MainMenuStrip = menu;

			var statusStrip = new StatusStrip();
			statusStrip.Items.Add(_status);

			Controls.Add(new Label { Text = "Page", Location = new Point(12, 40), AutoSize = true });
			_pageNumber.SetBounds(60, 37, 60, 24);
			_pageNumber.Minimum = 1;
			_pageNumber.Maximum = 255;
			// Goes through Raise, so page changes made while _setting is true raise no
			// PageNumberChanged.
			_pageNumber.ValueChanged += (s, e) => Raise(PageNumberChanged, this);
			_output.Text = "Output";
			_output.SetBounds(140, 37, 80, 24);
			_output.CheckedChanged += (s, e) => Raise(OutputChanged, this);
			_xxl.Text = "XXL";
			_xxl.SetBounds(230, 37, 70, 24);
			_xxl.CheckedChanged += (s, e) => Raise(XxlChanged, this);
			_color.SetBounds(310, 35, 100, 27);
			// Opens the colour menu directly below the button.
			_color.Click += (s, e) => _colorMenu.Show(_color, new Point(0, _color.Height));
			for (int i = 0; i < _colors.Length; i++)
			{
				// A fresh variable per pass gives each click handler its own colour. Capturing i
				// would instead read i = 3 after the loop and index past the three colours.
				Color color = _colors[i];
				var item = new ToolStripMenuItem(_colorNames[i]) { ForeColor = color };
				// The button is updated first, so ColorChanged handlers that call GetColor already
				// see the new colour. This path does not go through Raise.
				item.Click += (s, e) => { SetColorButton(color); ColorChanged?.Invoke(this, e); };
				_colorMenu.Items.Add(item);
			}
			// Starts on black, so the button reads "Normal".
			SetColorButton(Color.Black);
			Controls.AddRange(new Control[] { _pageNumber, _output, _xxl, _color });

			var variables = new GroupBox { Text = "Variables (used, type, length, decimals)" };
			variables.SetBounds(12, 72, 320, 290);
			for (int i = 0; i < 8; i++)
			{
				// Rows are 33 px apart; row 7 sits at y = 22 + 7 * 33 = 253, inside the 290 px
				// group box.
				var variable = new GuiVariable(i) { Location = new Point(8, 22 + i * 33) };
				// The row control is passed on as sender instead of the form, so handlers can tell
				// which of the eight rows changed.
				variable.UsedChanged += (s, e) => UsedChanged?.Invoke(s, e);
				variable.TypeChanged += (s, e) => TypeChanged?.Invoke(s, e);
				variable.LengthChanged += (s, e) => LengthChanged?.Invoke(s, e);
				variable.PostLengthChanged += (s, e) => PostLengthChanged?.Invoke(s, e);
				_variables[i] = variable;
				variables.Controls.Add(variable);
			}
			Controls.Add(variables);

			Controls.Add(new Label { Text = "Editor", Location = new Point(345, 72), AutoSize = true });
			_rtb.SetBounds(345, 92, 600, 125);
			_rtb.Multiline = true;
			_rtb.WordWrap = false;
			_rtb.ScrollBars = RichTextBoxScrollBars.None;
			// Monospaced, unwrapped and without scroll bars.
			_rtb.Font = new Font(FontFamily.GenericMonospace, 16.8f);
			_rtb.TextChanged += (s, e) => RtbTextChanged?.Invoke(s, e);
			_rtb.SelectionChanged += (s, e) => RtbSelectionChanged?.Invoke(s, e);
			_rtb.KeyDown += (s, e) => RtbKeyDown?.Invoke(s, e);
			// TiRichTextBox raises these for Ctrl+C and Ctrl+V with CopyPasteEventArgs as e; they
			// are forwarded unchanged.
			_rtb.RtbCopy += (s, e) => RtbCopy?.Invoke(s, e);
			_rtb.RtbPaste += (s, e) => RtbPaste?.Invoke(s, e);
			Controls.Add(_rtb);

			Controls.Add(new Label { Text = "Preview", Location = new Point(345, 232), AutoSize = true });
			_preview.SetBounds(345, 252, 600, 130);
			_preview.BorderStyle = BorderStyle.FixedSingle;
			Controls.Add(_preview);

			Controls.Add(statusStrip);
			Controls.Add(menu);
		}

		/// <summary>
		/// Forwards with EventArgs.Empty only while no Set call is running.
		/// </summary>
		private void Raise(EventHandler handler, object sender)
		{
			if (!_setting) { handler?.Invoke(sender, EventArgs.Empty); }
		}

		/// <summary>
		/// SetOutput and SetXxl wrap their change in this. CheckedChanged fires synchronously
		/// inside action, and Raise drops it, so setting a value from code raises no OutputChanged
		/// or XxlChanged.
		/// </summary>
		private void Set(Action action)
		{
			_setting = true;
			action();
			_setting = false;
		}

		protected override void OnLoad(EventArgs e)
		{
			Initialize?.Invoke(this, e);
			base.OnLoad(e);
		}

		/// <summary>
		/// Asks only when SetAskAtClose(true) was called. Yes saves before closing, No closes
		/// without saving, and Cancel keeps the window open.
		/// </summary>
		protected override void OnFormClosing(FormClosingEventArgs e)
		{
			if (_askAtClose)
			{
				switch (MessageBox.Show("The pages have changed. Save them?", Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question))
				{
					// Yes uses Save when the Save menu is enabled and Save As otherwise; e is
					// passed as the event argument.
					case DialogResult.Yes:
						(_saveMenu.Enabled ? FileSave : FileSaveAs)?.Invoke(this, e);
						break;
					case DialogResult.Cancel:
						e.Cancel = true;
						break;
				}
			}
			base.OnFormClosing(e);
		}

		public TiRichTextBox GetTiRichTextBox() { return _rtb; }

		public Panel GetPreviewPanel() { return _preview; }

		/// <summary>
		/// Fills the type list of the row at index number.
		/// </summary>
		public void SetTypeComboBox(int number, List<string> types) { _variables[number].SetTypes(types); }

		public void SetType(int number, string type) { _variables[number].Type = type; }

		public void SetLengthMin(int number, int value) { _variables[number].LengthMin = value; }

		public void SetLengthMax(int number, int value) { _variables[number].LengthMax = value; }

		public void SetLength(int number, int value) { _variables[number].Length = value; }

		public void SetPostLengthMin(int number, int value) { _variables[number].PostLengthMin = value; }

		public void SetPostLengthMax(int number, int value) { _variables[number].PostLengthMax = value; }

		public void SetPostLength(int number, int value) { _variables[number].PostLength = value; }

		public void SetPostLengthEnabled(int number, bool value) { _variables[number].PostLengthEnabled = value; }

		public void Used(int number, bool value) { _variables[number].Used = value; }

		public bool IsOutputOn() { return _output.Checked; }

		/// <summary>
		/// Wrapped in Set so the change raises no OutputChanged; SetXxl below works the same way.
		/// </summary>
		public void SetOutput(bool value) { Set(() => _output.Checked = value); }

		public bool IsXxlOn() { return _xxl.Checked; }

		public void SetXxl(bool value) { Set(() => _xxl.Checked = value); }

		public Color GetColor() { return _selectedColor; }

		/// <summary>
		/// Changes only the button and the stored colour and raises no ColorChanged. A colour
		/// outside _colors shows its Name; for example, Color.Green gives "Green".
		/// </summary>
		public void SetColorButton(Color color)
		{
			_selectedColor = color;
			int index = Array.IndexOf(_colors, color);
			_color.Text = index < 0 ? color.Name : _colorNames[index];
			_color.ForeColor = color;
		}

		/// <summary>
		/// The control allows 1 to 255, so the cast never loses digits.
		/// </summary>
		public int getPageNumber() { return (int)_pageNumber.Value; }

		public void SaveMenuEnable(bool value) { _saveMenu.Enabled = value; }

		public void SetAskAtClose(bool value) { _askAtClose = value; }

		/// <summary>
		/// Enables or disables the whole TA125 menu with all its entries.
		/// </summary>
		public void SetEnableOnlineMenues(bool value) { _ta125Menu.Enabled = value; }

		public void SetStatustext(string text) { _status.Text = text; }
	}
}
