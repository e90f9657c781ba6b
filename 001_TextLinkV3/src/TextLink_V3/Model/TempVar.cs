/*
 * Finds, in a RichTextBox, the full run of a repeated character at or after a start index, and can
 * delete that run. The constructor searches with Find, widens the hit backwards to the run's first
 * character, counts forwards to its end, then restores the caller's selection.
 */
using System.Linq;
using System.Windows.Forms;

namespace TextLink_V3.Model {
    class TempVar {
        private int _number;
        private int _varStart;
        private int _length;
        public int Number { get { return _number; } }
        public int Length { get { return _length; } }
        public int Start { get { return _varStart; } }
        public int End { get { return _varStart + _length; } }

        public TempVar (RichTextBox rtb, char c, int startIndex = 0) {
            _number = MVariable.GetIndexForChar(c);
            _length = 0;
            _varStart = -1;

            // When the character is absent or startIndex is past the text, Start stays -1 and
            // Delete does nothing.
            if (startIndex < rtb.Text.Length) {
                int oldSelectionStart = rtb.SelectionStart;
                int oldSelectionLength = rtb.SelectionLength;

                rtb.SelectionLength = 0;
                _varStart = rtb.Find(c.ToString(), startIndex, -1, RichTextBoxFinds.MatchCase | RichTextBoxFinds.NoHighlight);
                if (_varStart != -1) {
                    // With text ab##c, '#' and startIndex 3: Find returns 3, the backward scan
                    // passes 2 and stops at 'b', so Start is 2, Length 2 and End 4.
                    int i = _varStart;
                    while (rtb.Text[i] == c) {
                        i--;
                        if (i < 0)
                            break;
                    }
                    i++;
                    _varStart = i;

                    while (rtb.Text[i] == c) {
                        _length++;
                        i++;
                        if (i >= rtb.Text.Length)
                            break;
                    }
                }

                rtb.Select(oldSelectionStart, oldSelectionLength);
            }
        }

         public void Delete (RichTextBox rtb) {
            if (Start != -1) {
                rtb.Select(Start, Length);
                rtb.SelectedText = "";
            }
         }
    }
}
