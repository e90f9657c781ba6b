/*
 * Test dialog for a TA125: the user picks a page from 1 to 255 and clicks Recall. The caller reads
 * GetPageNumber, does the work and shows the resulting register through SetPageModeRegister.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.View
{
	// Test of the TA125: recall a page, show the page-mode register
	public class TaTestView : DialogView
	{
		private readonly NumericUpDown _page = new NumericUpDown { Minimum = 1, Maximum = 255, Location = new Point(120, 12), Width = 70 };
		private readonly Label _register = new Label { Location = new Point(12, 48), Size = new Size(270, 20) };

		public event EventHandler RecallClick;

		public TaTestView() : base("Test TA125", new Size(294, 115))
		{
			var recall = new Button { Text = "Recall", Location = new Point(205, 11) };
			var close = new Button { Text = "Close", DialogResult = DialogResult.Cancel, Location = new Point(205, 80) };
			// Raised again with the dialog as sender. Recall is also the AcceptButton, so Enter
			// triggers it without closing the dialog.
			recall.Click += (sender, e) => RecallClick?.Invoke(this, e);
			AcceptButton = recall;
			CancelButton = close;
			Controls.AddRange(new Control[] { new Label { Text = "Page", Location = new Point(12, 15), Size = new Size(100, 20) }, _page, recall, _register, close });
		}

		public int GetPageNumber()
		{
			return (int)_page.Value;
		}

		/// <summary>
		/// Shows the value in decimal and as four hex digits; for example, 128 gives "Page mode
		/// register 40001: 128 (0x0080)".
		/// </summary>
		public void SetPageModeRegister(ushort register)
		{
			_register.Text = string.Format("Page mode register 40001: {0} (0x{0:X4})", register);
		}
	}
}
