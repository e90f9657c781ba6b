using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.View
{
	// Base of the dialogs the presenters open: fixed size, centred on the main window
	public class DialogView : Form, IView
	{
		public event EventHandler Initialize;

		protected DialogView(string title, Size clientSize)
		{
			Text = title;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = clientSize;
		}
	}
}
