/*
 * Rebuilds a 4 × 40 grid of characters and colours from the model's RTF whenever the model
 * changes, always on the panel's thread, and paints that grid on each Paint. Variable placeholder
 * characters are replaced by the matching character of that variable's default view. A 500 ms
 * timer flips the blink phase and invalidates the panel. Each paint draws into an off-screen
 * bitmap that is scaled vertically so one row fills its cell height.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using TextLink_V3.Model;

namespace TextLink_V3.Presenters
{
    // Draws the active page into the preview panel the way the TA125 shows it: 4 lines of 40
    // (1 line in XXL), each variable in its default view, blue blinking, red inverse.
    public class PreviewPresenter
    {
        private const int Columns = 40;
        private MainModel _model;
        private Panel _panel;
        /// <summary>
        /// A Windows Forms timer, so it ticks on the UI thread; toggling every 500 ms makes one
        /// blink cycle last a second.
        /// </summary>
        private Timer _blinkTimer = new Timer { Interval = 500 };
        private bool _blinkOn = true;
        private bool _xxl;
        /// <summary>
        /// Rows by columns; cells left at '\0' are empty and not drawn.
        /// </summary>
        private char[,] _chars = new char[4, Columns];
        private Color[,] _colors = new Color[4, Columns];

        public PreviewPresenter(MainModel model, Panel panel)
        {
            _model = model;
            _panel = panel;
            _panel.Paint += PanelPaint;
            _model.Changed += ModelChanged;
            _blinkTimer.Tick += (s, e) => { _blinkOn = !_blinkOn; _panel.Invalidate(); };
            _blinkTimer.Start();
            ReadPage();
        }

        private void ModelChanged(object sender, EventArgs e)
        {
            // The model may change on another thread, so the page is read on the panel's thread.
            if (_panel.InvokeRequired) { _panel.BeginInvoke(new Action(ReadPage)); }
            else { ReadPage(); }
        }

        /// <summary>
        /// Builds a temporary MVariable from the model's type, length and post-length for that
        /// number.
        /// </summary>
        private string GetVariableDefaultView(int number)
        {
            var variable = new MVariable(MVariable.String2Type(_model.GetVariableType(number)),
                _model.GetVariableLength(number), _model.GetVariablePostLength(number), true);
            return variable.GetDefaultView();
        }

        private void ReadPage()
        {
            _xxl = _model.IsXxl();
            // New arrays, so no cells of the previous page remain.
            _chars = new char[4, Columns];
            _colors = new Color[4, Columns];
            // A hidden RichTextBox turns the RTF into plain text with a colour for each character.
            using (RichTextBox rtb = new RichTextBox())
            {
                rtb.Rtf = _model.GetRtf().Rtf;
                string text = rtb.Text;
                int line = 0, column = 0, varPosition = 0;
                Color attribute = Color.Black;
                for (int i = 0; i < text.Length && line < 4; i++)
                {
                    // as the ESC sequence does: black, blue and red switch the attribute, it holds until the next
                    rtb.Select(i, 1);
                    int argb = rtb.SelectionColor.ToArgb();
                    foreach (Color color in new[] { Color.Black, Color.Blue, Color.Red })
                    {
                        // Any other colour leaves the current attribute unchanged.
                        if (color.ToArgb() == argb) { attribute = color; }
                    }

                    char c = text[i];
                    // A newline starts the next row; the loop stops after the fourth row.
                    if (c == '\n') { line++; column = 0; continue; }
                    // Characters past column 40 are dropped until the next newline.
                    if (column >= Columns) { continue; }

                    _colors[line, column] = attribute;
                    if (MVariable.IsVarChar(c))
                    {
                        // A run of the same variable character counts up positions: "AAA" shows
                        // view[0], view[1] and view[2], and positions past the view's end show a
                        // space.
                        varPosition = (i > 0 && text[i - 1] == c) ? varPosition + 1 : 0;
                        string view = GetVariableDefaultView(MVariable.GetIndexForChar(c));
                        c = varPosition < view.Length ? view[varPosition] : ' ';
                    }
                    _chars[line, column++] = c;
                }
            }
            _panel.Invalidate();
        }

        private void PanelPaint(object sender, PaintEventArgs e)
        {
            // XXL shows only the first row.
            int rows = _xxl ? 1 : 4;
            // Cells split the client area evenly, e.g. 400 px wide gives 10 px cells.
            float cellWidth = (float)_panel.ClientSize.Width / Columns;
            float cellHeight = (float)_panel.ClientSize.Height / rows;
            Color background = Color.FromArgb(20, 30, 20);
            Color foreground = Color.FromArgb(120, 255, 120);

            // At least 1 × 1 so a collapsed panel still yields a valid bitmap.
            using (var bitmap = new Bitmap(Math.Max(1, _panel.ClientSize.Width), Math.Max(1, _panel.ClientSize.Height)))
            using (Graphics g = Graphics.FromImage(bitmap))
            using (var font = new Font(FontFamily.GenericMonospace, cellWidth * 1.2f, _xxl ? FontStyle.Bold : FontStyle.Regular, GraphicsUnit.Pixel))
            using (var backBrush = new SolidBrush(background))
            using (var foreBrush = new SolidBrush(foreground))
            {
                g.Clear(background);
                // XXL: the characters stretched over the height of the display
                float scale = cellHeight / (font.GetHeight(g) * 1.1f);
                // Scales the drawing vertically so one text line fills a cell: cellHeight 50 and a
                // font height of 10 give 50 / 11, about 4.5.
                g.ScaleTransform(1, scale);
                for (int row = 0; row < rows; row++)
                {
                    for (int column = 0; column < Columns; column++)
                    {
                        char c = _chars[row, column];
                        Color color = _colors[row, column];
                        // y is divided by scale because the transform multiplies it again.
                        float x = column * cellWidth, y = row * cellHeight / scale;
                        bool inverse = color == Color.Red;
                        // Red cells are drawn inverse: filled with the foreground colour, with
                        // text in the background colour.
                        if (inverse) { g.FillRectangle(foreBrush, x, y, cellWidth, cellHeight / scale); }
                        // Blue text is skipped in the off phase; an inverse fill already drawn
                        // stays.
                        if (c == '\0' || (color == Color.Blue && !_blinkOn)) { continue; }
                        g.DrawString(c.ToString(), font, inverse ? backBrush : foreBrush, x - cellWidth * 0.15f, y);
                    }
                }
                // The finished bitmap is drawn onto the panel in one call.
                e.Graphics.DrawImage(bitmap, 0, 0);
            }
        }
    }
}
