/*
 * Normalises page RTF for the model, where a variable's placeholder is a run of one of eight
 * variable chars. ValidateText refreshes each placeholder from the model and drops unused or
 * repeated ones. It also cuts lines to 40 chars and the page to 1 or 4 lines, then sets the fonts.
 * AdjustSelection moves a cursor or selection so edits do not split a placeholder, with isInVar
 * deciding whether a position lies inside one. Every step works on a temporary RichTextBox.
 */
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace TextLink_V3.Model
{
	public class ModelRtbFunctions
	{
		private Font _normalFont;
		private Font _varFont;
		private MainModel _model;
		private System.Drawing.Text.PrivateFontCollection _privateFontCollection;

		public ModelRtbFunctions(MainModel model)
		{
			_model = model;

			try
			{
				_privateFontCollection = new System.Drawing.Text.PrivateFontCollection();
				_privateFontCollection.AddFontFile(".\\resources\\cour.ttf");
				_privateFontCollection.AddFontFile(".\\resources\\courbd.ttf");
				_privateFontCollection.AddFontFile(".\\resources\\courbi.ttf");
				_privateFontCollection.AddFontFile(".\\resources\\couri.ttf");
				_privateFontCollection.AddFontFile(".\\resources\\seguisym.ttf");
			}
			catch (System.IO.IOException)
			{
				// Without the font files the program shows an error and ends the process.
				MessageBox.Show("Font files not found!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Hand);
				Application.Exit();
				System.Environment.Exit(1);   // Application.Exit alone lets this go on without the fonts
			}

			// by the family's name: Mono's libgdiplus cannot measure a font made from a private family
			_normalFont = new Font(_privateFontCollection.Families[0].Name, 16.800001f, FontStyle.Regular);
			_varFont = new Font(_privateFontCollection.Families[1].Name, 16 * 0.75f, FontStyle.Regular);
		}

		/// <summary>
		/// Keeps only the first placeholder of a used variable, and deletes an unused variable's
		/// first placeholder and the later copies found after it. A variable marked used but absent
		/// from the text is marked unused through the model.
		/// </summary>
		private void removeUselessVariables(RichTextBox rtb)
		{
			for (int i = 0; i < 8; i++)
			{
				rtb.SelectionLength = 0;
				TempVar tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(i));
				if (tmpVar.Start != -1)
				{
					if (!_model.IsVariableUsed(i))
					{
						tmpVar.Delete(rtb);
					}
				}
				else
				{
					if (_model.IsVariableUsed(i))
					{
						_model.RemoveVariableWithoutEvent(i);
						continue;
					}
				}

				while (tmpVar.Start != -1)   // remove further occurrences
				{
					// Searching again from the end of the last run finds the next copy of the same
					// variable.
					tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(i), tmpVar.End);
					if (tmpVar.Start != -1)
					{
						rtb.Select(tmpVar.Start, tmpVar.Length);
						rtb.SelectedText = "";
					}
				}
			}
		}

		public string ValidateText(string rtf)
		{
			using (RichTextBox rtb = new RichTextBox())
			{
				// With wrapping off, line numbers follow line breaks rather than the control's
				// width.
				rtb.WordWrap = false;
				rtb.Rtf = RepairRtf(rtf);
				for (int i = 0; i < 8; i++)
				{
					rtb.SelectionLength = 0;
					// Rewriting each placeholder from the model's edit view applies changed
					// lengths or types to the text.
					TempVar tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(i));
					if (tmpVar.Start != -1)
					{
						rtb.Select(tmpVar.Start, tmpVar.Length);
						rtb.SelectedText = _model.GetVariableEditView(i);
					}
				}
				removeUselessVariables(rtb);

				for (int i = 0; i < rtb.Lines.Length; i++)
				{
					int charCount = rtb.Lines[i].Length;
					// For a 45-char line the cut starts 40 chars into the line with length 5, and
					// AdjustSelection moves it so it does not split a placeholder.
					int newStart = rtb.GetFirstCharIndexFromLine(i) + 40;
					if (charCount > 40)
					{
						int newLength = charCount - 40;
						AdjustSelection(rtb.Rtf, newStart, newLength, out newStart, out newLength);

						rtb.Select(newStart, newLength);
						rtb.SelectedText = "";
					}
				}

				// proofs the resulting text.
				int count = (_model.IsXxl() ? 1 : 4);
				// Xxl pages keep 1 line and others 4; each pass removes the last line together
				// with its leading line break.
				while (rtb.Lines.Length > count)
				{
					int oldLastLineStart = rtb.Text.LastIndexOf("\n");
					rtb.Select(oldLastLineStart, rtb.Text.Length);
					rtb.SelectedText = "";
				}

				// A used variable whose placeholder was cut off above is found missing now and
				// marked unused.
				removeUselessVariables(rtb);
				// All text gets the normal font first, then each placeholder gets the variable
				// font.
				rtb.Select(0, rtb.TextLength);
				rtb.SelectionFont = _normalFont;
				for (int i = 0; i < 8; i++)
				{
					rtb.SelectionLength = 0;
					TempVar tmpVar = new TempVar(rtb, MVariable.GetCharForIndex(i));
					if (tmpVar.Start != -1)
					{
						rtb.Select(tmpVar.Start, tmpVar.Length);
						System.Console.WriteLine("sindex = " + i + " selection $" + rtb.SelectedRtf + "$");
						rtb.SelectionFont = _varFont;
						System.Console.WriteLine("eindex = " + i + " selection $" + rtb.SelectedRtf + "$");
					}
				}
				return RepairRtf(rtb.Rtf);
			}
		}

		// Mono's RichTextBox writes a variable's char (①..⑧) as \'2460, which it reads back as "$60",
		// and ends with one \par more than it reads back: give such RTF the form that reads back alike.
		public static string RepairRtf(string rtf)
		{
			if (!rtf.Contains(@"{\*\generator Mono RichTextBox;}")) { return rtf; }
			rtf = Regex.Replace(rtf, @"\\'246([0-7])", m => @"\u" + (0x2460 + m.Groups[1].Value[0] - '0') + "?");
			// Drops the last \par before the closing brace at the very end.
			return Regex.Replace(rtf, @"\\par\s*}\s*$", "}");
		}

		/// <summary>
		/// A cursor inside a placeholder becomes a selection of the whole placeholder. For a
		/// selection, a start inside a placeholder selects that placeholder, and an end inside one
		/// is pushed to that placeholder's end.
		/// </summary>
		public void AdjustSelection(string rtf, int selectionStart, int selectionLength,
			out int newStart, out int newLength)
		{
			using (RichTextBox rtb = new RichTextBox())
			{
				rtb.Rtf = RepairRtf(rtf);
				rtb.Select(selectionStart, selectionLength);
				if (rtb.SelectionStart != -1)
				{
					if (rtb.SelectionLength == 0)
					{
						char varChar;
						if (isInVar(rtb, rtb.SelectionStart, out varChar))
						{
							TempVar tmpVar = new TempVar(rtb, varChar, rtb.SelectionStart);
							rtb.Select(tmpVar.Start, tmpVar.Length);
						}
					}
					else
					{
						char varChar;
						if (isInVar(rtb, rtb.SelectionStart, out varChar))
						{
							TempVar leftVar = new TempVar(rtb, varChar, rtb.SelectionStart);
							rtb.Select(leftVar.Start, leftVar.Length);
						}
						if (isInVar(rtb, rtb.SelectionStart + rtb.SelectionLength, out varChar))
						{
							TempVar rightVar = new TempVar(rtb, varChar, rtb.SelectionStart + rtb.SelectionLength);
							rtb.Select(rtb.SelectionStart, rightVar.End - rtb.SelectionStart);
						}
					}
				}

				newStart = rtb.SelectionStart;
				newLength = rtb.SelectionLength;
			}
		}

		/// <summary>
		/// A position is inside a placeholder when the chars on both sides are the same variable
		/// char. In "ab①①c", position 3 is inside and position 2 is not, and the first and last
		/// positions never are. The control's selection is restored before returning.
		/// </summary>
		private bool isInVar(RichTextBox rtb, int start, out char varChar)
		{
			bool rv = false;
			varChar = ' ';

			int old_start = rtb.SelectionStart;
			int old_length = rtb.SelectionLength;

			if (start == 0)
			{
				// if the begin of the text is selected, the selection is set to the begin anyway.
				rv = false;
			}
			else if (start >= rtb.Text.Length)
			{
				// if the end of the text is selected, the selection is set to the end anyway.
				rv = false;
			}
			else
			{
				rtb.Select(start - 1, 2);
				char left = rtb.Text[start - 1];
				char right = rtb.Text[start];

				if (MVariable.IsVarChar(left) && MVariable.IsVarChar(right) && left == right)
				{
					varChar = left;
					rv = true;
				}
			}

			rtb.Select(old_start, old_length);

			return rv;
		}
	}
}
