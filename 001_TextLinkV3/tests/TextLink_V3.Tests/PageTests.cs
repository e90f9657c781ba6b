/*
 * Unit tests of MainModel's page editing. Each test builds a model with page 1 active and feeds it
 * text as the editor would, as RTF made by a RichTextBox. It then checks both the plain text read
 * back from the model's RTF and the ESC string built for the page. Type and Text convert between
 * plain text and RTF. Var builds the run of placeholder chars that a variable occupies in the
 * text. The tests cover line limits, variables and their limits, colours, the clipboard, save and
 * load, and EscGenerator's settings string for each TI125 type.
 */
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using TextLink_V3.Model;
using TextLink_V3.Presenters;
using Xunit;

// The page jobs of TextLink V3 through MainModel, called the way MainPresenter calls it.
public class PageTests
{
	const string E = "\x1b";
	/// <summary>
	/// Every page sequence asserted here begins with this clear-and-home prefix, followed by the
	/// style part "[m" or "[1m".
	/// </summary>
	const string Start = E + "[2J" + E + "[H";

	static MainModel NewModel()
	{
		var model = new MainModel();
		// The page jobs act on the active page, so it is set before any text is typed.
		model.ActivePageNumber = 1;
		return model;
	}

	// As the editor hands a typed text to the model
	static void Type(MainModel model, string text)
	{
		using (var editor = new RichTextBox())
		{
			editor.Text = text;
			// The selection start and length are handed over as 0 and 0.
			model.SetRtf(new RtbParameter(editor.Rtf, 0, 0));
		}
	}

	static string Text(string rtf)
	{
		using (var rtb = new RichTextBox())
		{
			rtb.Rtf = rtf;
			return rtb.Text;
		}
	}

	static string Text(MainModel model) { return Text(model.GetRtf().Rtf); }

	/// <summary>
	/// For example, Var(0, 4) is four of variable 0's chars, as the model writes a variable of
	/// length 4 into the text.
	/// </summary>
	static string Var(int number, int length) { return new string(MVariable.GetCharForIndex(number), length); }

	[Fact]
	public void TypedPageIsCutToFourLinesOf40AndToOneLineInXxl()
	{
		var model = NewModel();
		string a40 = new string('a', 40);
		Type(model, a40 + "bcd\nb\nc\nd\ne");
		// The 43-char first line is cut to 40 and the fifth line is dropped.
		Assert.Equal(a40 + "\nb\nc\nd", Text(model));
		// After the full 40-char line no "\n\r" is written, so "b" follows directly, while the
		// shorter lines are joined by "\n\r".
		Assert.Equal(Start + E + "[m" + a40 + "b\n\rc\n\rd", model.GetEscSequence());

		model.SetXxl(true);
		Assert.Equal(a40, Text(model));
		Assert.Equal(Start + E + "[1m" + a40, model.GetEscSequence());
	}

	[Fact]
	public void VariableIsInsertedAtTheCursorAndRemovedWithItsChars()
	{
		var model = NewModel();
		Type(model, "T=  C");
		// Variable 0 is placed at position 2 with length 4; in the sequence its first field is 1,
		// one above its index.
		model.InsertVariable(0, 2, 0);
		Assert.True(model.IsVariableUsed(0));
		Assert.Equal("T=" + Var(0, 4) + "  C", Text(model));
		Assert.Equal(Start + E + "[mT=" + E + "[1;4;0;0V  C", model.GetEscSequence());

		model.RemoveVariable(0);
		Assert.False(model.IsVariableUsed(0));
		Assert.Equal("T=  C", Text(model));

		// chars deleted in the editor: the variable is no longer used
		model.InsertVariable(3, 0, 0);
		// Retyping the text without the placeholder chars leaves variable 3 unused.
		Type(model, "T=  C");
		Assert.False(model.IsVariableUsed(3));

		// a second occurrence of a variable is dropped
		model.InsertVariable(1, 0, 0);
		Type(model, Var(1, 4) + "x" + Var(1, 4));
		// The second run of variable 1's chars is removed and the text after the first run is
		// kept.
		Assert.Equal(Var(1, 4) + "x", Text(model));
	}

	[Fact]
	public void CursorInAVariableSelectsTheWholeVariable()
	{
		var model = NewModel();
		Type(model, "ab");
		model.InsertVariable(0, 1, 0);
		string rtf = model.GetRtf().Rtf;

		model.AdjustSelection(rtf, 3, 0, out int start, out int length);
		// The text is "a", four chars of variable 0, then "b", so a cursor at 3 is widened to the
		// variable at start 1 with length 4.
		Assert.Equal(new[] { 1, 4 }, new[] { start, length });
		model.AdjustSelection(rtf, 0, 2, out start, out length);
		// A selection of 0 to 2 overlaps the variable and grows to 0..5, which covers "a" and the
		// whole variable.
		Assert.Equal(new[] { 0, 5 }, new[] { start, length });
	}

	[Fact]
	public void VariableTypeLengthAndDecimalsKeepTheirLimits()
	{
		var model = NewModel();
		model.InsertVariable(0, 0, 0);
		model.SetVariableType(0, "Float 32 Bit");
		model.SetVariableLength(0, 20);
		model.SetVariablePostLength(0, 11);
		// Length 20 is clamped to 12 and decimals 11 to 10 for this type, and the text shrinks to
		// 12 chars.
		Assert.Equal(12, model.GetVariableLength(0));
		Assert.Equal(10, model.GetVariablePostLength(0));
		Assert.True(model.IsVariablePostLengthUsed(0));
		Assert.Equal(Var(0, 12), Text(model));
		Assert.Equal(Start + E + "[m" + E + "[1;12;10;8V", model.GetEscSequence());

		model.SetVariableType(0, "Boolean");
		// Boolean forces length and maximum length to 1 and decimals to 0.
		Assert.Equal(new[] { 1, 1, 0 }, new[] { model.GetVariableLength(0), model.GetVariableMaxLength(0), model.GetVariablePostLength(0) });
		Assert.Equal(Var(0, 1), Text(model));
	}

	[Fact]
	public void OutputXxlAndColourGoIntoTheEscSequence()
	{
		var model = NewModel();
		Type(model, "ab--cd");
		model.SetOutput(true);
		model.SetColor(Color.Blue, 0, 2);
		model.SetColor(Color.Red, 4, 2);
		// The selected colour is the one set last.
		Assert.Equal(Color.Red, model.GetSelectedColor());
		// The "[1X" set by SetOutput comes before "[m"; each coloured run gets its own code, and
		// the uncoloured middle gets "[25m".
		Assert.Equal(Start + E + "[1X" + E + "[m" + E + "[5mab" + E + "[25m--" + E + "[6mcd", model.GetEscSequence());
	}

	[Fact]
	public void CopiedTextTakesItsVariablesToAnotherPage()
	{
		var model = NewModel();
		Type(model, "Temp C");
		model.InsertVariable(2, 5, 0);
		// Variable 2 stands after "Temp " and has length 3, so the copy must carry that length to
		// the other page.
		model.SetVariableLength(2, 3);
		string selection;
		using (var editor = new RichTextBox())
		{
			editor.Rtf = model.GetRtf().Rtf;
			editor.Select(0, editor.TextLength);
			selection = editor.SelectedRtf;
		}
		ClipBoardData data = model.GetCopyDataObject(selection);

		model.ActivePageNumber = 2;
		model.SetPasteDataObject(data, 0, 0);
		Assert.True(model.IsVariableUsed(2));
		Assert.Equal(3, model.GetVariableLength(2));
		Assert.Equal("Temp " + Var(2, 3) + "C", Text(model));

		// A plain string is pasted as text at position 0, before the pasted variable.
		model.SetPasteDataObject("x", 0, 0);
		Assert.Equal("xTemp " + Var(2, 3) + "C", Text(model));
	}

	[Fact]
	public void SaveAndLoadGiveBackPagesAndSettingsAndClearTheChangeMark()
	{
		string path = Path.GetTempFileName();
		try
		{
			var model = NewModel();
			Assert.False(model.DataModifiedAfterLastSave());
			Type(model, "Hello ");
			model.InsertVariable(4, 6, 0);
			model.SetColor(Color.Blue, 0, 1);
			TiParameter parameter = model.GetTiParameter();
			parameter.DeviceType = 3;
			parameter.Ip = IPAddress.Parse("10.1.2.3");
			model.SetTiParameter(parameter);
			Assert.True(model.DataModifiedAfterLastSave());
			model.SetFilePath(path);
			bool toldTheView = false;
			// The handler checks that the change mark is already cleared when SaveData raises
			// Changed.
			model.Changed += (s, e) => toldTheView = !model.DataModifiedAfterLastSave();
			model.SaveData();
			Assert.True(toldTheView);

			var loaded = new MainModel();
			loaded.SetFilePath(path);
			loaded.LoadData();
			// The page is chosen after LoadData and before the page is read back.
			loaded.ActivePageNumber = 1;
			Assert.Equal("Hello " + Var(4, 4), Text(loaded));
			Assert.Equal(model.GetEscSequence(), loaded.GetEscSequence());
			Assert.Equal(Color.Blue, loaded.GetSelectedColor());
			Assert.Equal(3, loaded.GetDeviceType());
			Assert.Equal("10.1.2.3", loaded.GetTiParameter().Ip.ToString());
			Assert.False(loaded.DataModifiedAfterLastSave());
			loaded.SetOutput(true);
			// Any later change, here the output flag, sets the mark again.
			Assert.True(loaded.DataModifiedAfterLastSave());
		}
		finally { File.Delete(path); }
	}

	[Fact]
	public void SettingsStringHoldsTheFieldsOfEachTi125Type()
	{
		var parameter = new TiParameter();
		// Every settings string begins with this field, whatever the type.
		string language = E + "[0;1h";
		string[] expected =
		{
			E + "[1;5h" + E + "[2;0h" + E + "[3;1h" + E + "[4;0h" + E + "[5;0h" + E + "[6;0h" + E + "[7;0h" + E + "[8;0h"
				+ E + "[9;0h" + E + "[10;0h" + E + "[11;2h" + E + "[12;3h" + E + "[13;0h" + E + "[14;0h" + E + "[15;0h",
			E + "[1;5h" + E + "[2;0h" + E + "[10;0h" + E + "[9;1h" + E + "[21;0h",
			E + "[9;3h" + E + "[21;0h",
			E + "[16;192;168;0;50h" + E + "[17;192;168;0;1h" + E + "[18;255;255;255;0h" + E + "[19;502h" + E + "[20;0h" + E + "[21;0h",
			E + "[21;0h",
		};
		for (int type = 0; type < expected.Length; type++)
		{
			parameter.DeviceType = type;
			Assert.Equal(language + expected[type], EscGenerator.getSettingsEscString(parameter));
		}
	}
}
