using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using TextLink_V3.View;
using TextLink_V3.View.GuiElements;
using Xunit;

// The main window as Program.Main joins it: MainModel, MainView, MainPresenter.
public class MainWindowTests
{
	internal static IEnumerable<Control> All(Control parent)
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

	// The main window as Program.Main joins it (MainModel, MainView, MainPresenter), shown while job runs
	internal static void InMainWindow(Action<MainModel, MainView> job)
	{
		var model = new MainModel();
		var view = new MainView();
		new MainPresenter(model, view);
		view.Show();
		try
		{
			job(model, view);
		}
		finally
		{
			view.SetAskAtClose(false);
			view.Dispose();
		}
	}

	[Fact]
	public void MainWindowStartsAndFollowsTheEditorVariablesAndPreview()
	{
		InMainWindow((model, view) =>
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

			// ticking a row inserts its variable at the cursor
			editor.Select(3, 0);
			All(rows[1]).OfType<CheckBox>().Single().Checked = true;
			Assert.True(model.IsVariableUsed(1));
			Assert.Equal(Start("[mHi \x1b[2;4;0;0V"), model.GetEscSequence());
			Assert.True(rows[1].Used);
		});
	}

	// A key pressed in the editor, as the window gets it: WM_KEYDOWN (KeyDown to the presenter, then the editor's
	// own handling) and, for Backspace, its WM_CHAR
	static void Press(Control editor, Keys key)
	{
		MethodInfo wndProc = typeof(Control).GetMethod("WndProc", BindingFlags.NonPublic | BindingFlags.Instance);
		wndProc.Invoke(editor, new object[] { Message.Create(editor.Handle, 0x0100, (IntPtr)key, IntPtr.Zero) });
		if (key == Keys.Back) { wndProc.Invoke(editor, new object[] { Message.Create(editor.Handle, 0x0102, (IntPtr)8, IntPtr.Zero) }); }
		Application.DoEvents();
	}

	[Fact]
	public void DeleteAndBackspaceRemoveAVariableOnlyWhereItStands()
	{
		InMainWindow((model, view) =>
		{
			TiRichTextBox editor = view.GetTiRichTextBox();
			editor.SelectedText = "Hi ";
			editor.Select(3, 0);
			CheckBox row = All(All(view).OfType<GuiVariable>().ElementAt(1)).OfType<CheckBox>().Single();
			row.Checked = true;
			string variable = editor.Text.Substring(3);

			editor.Select(2, 0);
			Press(editor, Keys.Delete);   // the character at the cursor goes, not the variable after it
			Assert.Equal("Hi" + variable, editor.Text);
			Assert.True(model.IsVariableUsed(1));
			editor.Select(2, 0);
			Press(editor, Keys.Back);     // the character before the cursor goes
			Assert.Equal("H" + variable, editor.Text);
			Assert.True(model.IsVariableUsed(1));

			editor.Select(1, 0);
			Press(editor, Keys.Delete);   // the variable at the cursor goes
			Assert.False(model.IsVariableUsed(1));
			Assert.Equal("H", editor.Text);

			editor.SelectedText = "o";
			editor.Select(1, 0);
			row.Checked = true;
			editor.Select(1 + variable.Length, 0);
			Press(editor, Keys.Back);     // the variable before the cursor goes, and the cursor stands where it began
			Assert.False(model.IsVariableUsed(1));
			Assert.Equal("Ho", editor.Text);
			Assert.Equal(1, editor.SelectionStart);
		});
	}

	[Fact]
	public void ClosingWithChangedPagesAsksToSaveAndNotAfterSave()
	{
		InMainWindow((model, view) =>
		{
			string file = Path.GetTempFileName();
			int asked = 0;
			// answers the question with Cancel, which keeps the window open
			var answer = new Timer { Interval = 50 };
			answer.Tick += (s, e) =>
			{
				foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f != view).ToArray())
				{
					asked++;
					All(form).OfType<Button>().First(b => b.Text == "Cancel").PerformClick();
				}
			};
			answer.Start();
			try
			{
				view.GetTiRichTextBox().SelectedText = "Changed";
				view.Close();
				Assert.Equal(1, asked);
				Assert.False(view.IsDisposed);

				model.SetFilePath(file);
				All(view).OfType<MenuStrip>().Single().Items.Cast<ToolStripMenuItem>().First(m => m.Text == "File")
					.DropDownItems.Cast<ToolStripItem>().First(m => m.Text == "Save").PerformClick();
				Application.DoEvents();
				view.Close();
				Assert.Equal(1, asked);
				Assert.True(view.IsDisposed);
			}
			finally
			{
				answer.Dispose();
				File.Delete(file);
			}
		});
	}

	static string Start(string rest) { return "\x1b[2J\x1b[H\x1b" + rest; }
}
