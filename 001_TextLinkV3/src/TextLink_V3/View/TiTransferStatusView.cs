using System;
using System.Drawing;
using System.Windows.Forms;

namespace TextLink_V3.View
{
	// Progress of a transfer to the TI125 (erase / upload pages); the presenter closes it when the transfer ends
	public class TiTransferStatusView : DialogView
	{
		private readonly Label _message1 = new Label { Location = new Point(12, 12), Size = new Size(300, 20) };
		private readonly Label _message2 = new Label { Location = new Point(12, 36), Size = new Size(300, 20) };
		private readonly ProgressBar _progress = new ProgressBar { Location = new Point(12, 62), Size = new Size(300, 22), Minimum = 0, Maximum = 100 };

		public event EventHandler Cancel;

		public TiTransferStatusView() : base("", new Size(324, 130))
		{
			ControlBox = false;

			var cancel = new Button { Text = "Cancel", Location = new Point(237, 95) };
			cancel.Click += (sender, e) => Cancel?.Invoke(this, e);
			Controls.AddRange(new Control[] { _message1, _message2, _progress, cancel });
		}

		// set here: a form without control box gets its size from the client size only once loaded (Mono)
		protected override void OnLoad(EventArgs e)
		{
			ClientSize = new Size(324, 130);
			base.OnLoad(e);
		}

		public void SetTitel(string titel)
		{
			Text = titel;
		}

		public void SetMessage1(string message)
		{
			_message1.Text = message;
		}

		public void SetMessage2(string message)
		{
			_message2.Text = message;
		}

		public void SetProgress(int progress)
		{
			_progress.Value = Math.Max(0, Math.Min(100, progress));
			// draw now: the progress messages keep the queue busy
			Refresh();
			foreach (Control control in Controls) { control.Update(); }
		}
	}
}
