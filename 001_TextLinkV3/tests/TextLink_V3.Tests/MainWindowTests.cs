using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using TextLink_V3.View;
using TextLink_V3.View.GuiElements;
using Xunit;

// The main window as Program.Main joins it: MainModel, MainView, MainPresenter.
public class MainWindowTests
{
	static IEnumerable<Control> All(Control parent)
	{
		foreach (Control child in parent.Controls)
		{
			yield return child;
			foreach (Control grandChild in All(child)) { yield return grandChild; }
		}
	}

	static bool PreviewShowsSomething(Panel preview)
	{
		using (var bitmap = new Bitmap(preview.Width, preview.Height))
		{
			preview.DrawToBitmap(bitmap, new Rectangle(0, 0, preview.Width, preview.Height));
			Color background = bitmap.GetPixel(preview.Width / 2, preview.Height - 3);
			for (int x = 3; x < bitmap.Width - 3; x += 2)
				for (int y = 3; y < bitmap.Height / 4; y++)
					if (bitmap.GetPixel(x, y) != background) { return true; }
			return false;
		}
	}

	[Fact]
	public void MainWindowStartsAndFollowsTheEditorVariablesAndPreview()
	{
		var model = new MainModel();
		var view = new MainView();
		var presenter = new MainPresenter(model, view);
		view.Show();
		try
		{
			GuiVariable[] rows = All(view).OfType<GuiVariable>().ToArray();
			Assert.Equal(8, rows.Length);
			Assert.All(rows, row => Assert.Equal("String", row.Type));
			Assert.Equal(1, model.ActivePageNumber);
			Assert.Contains(All(view).OfType<StatusStrip>().Single().Items.Cast<ToolStripItem>(), i => i.Text == "TI125: Not Connected");
			Assert.False(PreviewShowsSomething(view.GetPreviewPanel()));

			// typing in the editor reaches the page and the preview
			TiRichTextBox editor = view.GetTiRichTextBox();
			editor.SelectedText = "Hi ";
			Assert.Equal(Start("[mHi "), model.GetEscSequence());
			Assert.True(PreviewShowsSomething(view.GetPreviewPanel()));

			// ticking a row inserts its variable at the cursor, Backspace behind it removes it
			editor.Select(3, 0);
			All(rows[1]).OfType<CheckBox>().Single().Checked = true;
			Assert.True(model.IsVariableUsed(1));
			Assert.Equal(Start("[mHi \x1b[2;4;0;0V"), model.GetEscSequence());
			editor.Select(7, 0);
			presenter.RtbKeyDown(editor, new KeyEventArgs(Keys.Back));
			Assert.False(model.IsVariableUsed(1));
			Assert.False(rows[1].Used);
		}
		finally
		{
			view.SetAskAtClose(false);
			view.Dispose();
		}
	}

	static string Start(string rest) { return "\x1b[2J\x1b[H\x1b" + rest; }
}
