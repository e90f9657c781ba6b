using System;
using System.Windows.Forms;

namespace TextLink_V3.View.GuiElements
{
	// Copy and paste of the editor with its selection, so that the presenter can carry the variables along.
	public class CopyPasteEventArgs : EventArgs
	{
		public string Selection { get; private set; }
		public int SelectionStart { get; private set; }
		public int SelectionLength { get; private set; }

		public CopyPasteEventArgs(string selection, int selectionStart, int selectionLength)
		{
			Selection = selection;
			SelectionStart = selectionStart;
			SelectionLength = selectionLength;
		}
	}

	// The page editor: Ctrl+C and Ctrl+V raise RtbCopy and RtbPaste instead of the plain clipboard functions.
	public class TiRichTextBox : RichTextBox
	{
		public event EventHandler RtbCopy;
		public event EventHandler RtbPaste;

		protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
		{
			if (keyData == (Keys.Control | Keys.C))
			{
				RtbCopy?.Invoke(this, new CopyPasteEventArgs(SelectedRtf, SelectionStart, SelectionLength));
				return true;
			}
			if (keyData == (Keys.Control | Keys.V))
			{
				RtbPaste?.Invoke(this, new CopyPasteEventArgs(SelectedRtf, SelectionStart, SelectionLength));
				return true;
			}
			return base.ProcessCmdKey(ref msg, keyData);
		}
	}
}
