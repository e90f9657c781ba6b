/*
 * Builds one row of four controls at fixed positions, labelled with the variable's character.
 * Control change events reach the public events through Raise, and every value set from code goes
 * through Set, which raises _setting so Raise drops the events those changes fire. Value setters
 * clamp to the current limits before assigning.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using TextLink_V3.Model;

namespace TextLink_V3.View.GuiElements
{
	// One variable row of the main window: used, type, length and decimals.
	// Raises its events on the user's changes only, not on the values the view sets.
	public class GuiVariable : UserControl
	{
		private readonly CheckBox _used = new CheckBox();
		private readonly ComboBox _type = new ComboBox();
		private readonly NumericUpDown _length = new NumericUpDown();
		private readonly NumericUpDown _postLength = new NumericUpDown();
		/// <summary>
		/// True only while Set runs its action; control events fire synchronously inside it and are
		/// dropped.
		/// </summary>
		private bool _setting;

		public event EventHandler UsedChanged;
		public event EventHandler TypeChanged;
		public event EventHandler LengthChanged;
		public event EventHandler PostLengthChanged;

		public int Number { get; private set; }

		public GuiVariable(int number)
		{
			Number = number;
			_used.Text = MVariable.GetCharForIndex(number).ToString();
			_used.SetBounds(0, 2, 50, 24);
			_type.DropDownStyle = ComboBoxStyle.DropDownList;
			_type.SetBounds(55, 2, 130, 24);
			_length.SetBounds(190, 2, 50, 24);
			_postLength.SetBounds(245, 2, 50, 24);
			Controls.AddRange(new Control[] { _used, _type, _length, _postLength });
			Size = new Size(300, 30);

			_used.CheckedChanged += (s, e) => Raise(UsedChanged);
			_type.SelectedIndexChanged += (s, e) => Raise(TypeChanged);
			_length.ValueChanged += (s, e) => Raise(LengthChanged);
			_postLength.ValueChanged += (s, e) => Raise(PostLengthChanged);
		}

		private void Raise(EventHandler handler)
		{
			if (!_setting) { handler?.Invoke(this, EventArgs.Empty); }
		}

		private void Set(Action action)
		{
			_setting = true;
			action();
			_setting = false;
		}

		public bool Used
		{
			get { return _used.Checked; }
			set { Set(() => _used.Checked = value); }
		}

		public string Type
		{
			get { return (string)_type.SelectedItem; }
			set { Set(() => _type.SelectedItem = value); }
		}

		public int Length
		{
			get { return (int)_length.Value; }
			// Clamped to the current limits, since NumericUpDown rejects values outside them: with
			// limits 1 to 20, 25 becomes 20.
			set { Set(() => _length.Value = Math.Max(_length.Minimum, Math.Min(_length.Maximum, value))); }
		}

		public int PostLength
		{
			get { return (int)_postLength.Value; }
			set { Set(() => _postLength.Value = Math.Max(_postLength.Minimum, Math.Min(_postLength.Maximum, value))); }
		}

		/// <summary>
		/// Keeps the selected item and selects it again after the list is replaced, without raising
		/// TypeChanged.
		/// </summary>
		public void SetTypes(List<string> types)
		{
			object selected = _type.SelectedItem;
			Set(() => { _type.Items.Clear(); _type.Items.AddRange(types.ToArray()); _type.SelectedItem = selected; });
		}

		/// <summary>
		/// Through Set because a new limit can move Value into range, which would otherwise raise
		/// LengthChanged.
		/// </summary>
		public int LengthMin { set { Set(() => _length.Minimum = value); } }
		public int LengthMax { set { Set(() => _length.Maximum = value); } }
		public int PostLengthMin { set { Set(() => _postLength.Minimum = value); } }
		public int PostLengthMax { set { Set(() => _postLength.Maximum = value); } }

		public bool PostLengthEnabled
		{
			// Not wrapped in Set, since enabling a control fires no value event.
			set { _postLength.Enabled = value; }
		}
	}
}
