// TA125 stand-in: the text display. It takes the text streams the programs send (ESC sequences, pages stored
// between STX and ETX), keeps the stored pages and the 4 x 40 screen, and prints each stream received and what
// the screen then shows, control characters made visible.
using System;
using System.Collections.Generic;
using System.Text;

namespace TA125
{
    public class Display
    {
        private const int Lines = 4;
        private const int Columns = 40;
        private const char ESC = '\x1B', STX = '\x02', ETX = '\x03';
        private static readonly string[] ControlNames = ("NUL SOH STX ETX EOT ENQ ACK BEL BS HT LF VT FF CR SO SI " +
            "DLE DC1 DC2 DC3 DC4 NAK SYN ETB CAN EM SUB ESC FS GS RS US").Split(' ');

        private readonly object lock_ = new object();
        private readonly Dictionary<int, string> pages = new Dictionary<int, string>();
        private readonly string[] variables = new string[9];
        private readonly char[,] screen = new char[Lines, Columns];
        private int row, col;

        // Parser state, kept between streams: a sequence split over two streams goes on in the next.
        private StringBuilder escape;      // after ESC: "[" and the parameters so far
        private char blockCommand;         // 't' (store page) or 'v' (fill variable) waiting for its STX
        private int blockNumber;
        private StringBuilder block;       // text between STX and its ETX
        private int blockDepth;

        public Display()
        {
            Clear();
        }

        public static string Visible(string text)
        {
            StringBuilder sb = new StringBuilder();
            foreach (char c in text)
            {
                if (c < ' ') sb.Append('<').Append(ControlNames[c]).Append('>');
                else if (c == '\x7F') sb.Append("<DEL>");
                else sb.Append(c);
            }
            return sb.ToString();
        }

        public void Feed(string textStream)
        {
            lock (lock_)
            {
                Console.WriteLine("TA125 received: " + Visible(textStream));
                foreach (char c in textStream) Put(c);
                StringBuilder sb = new StringBuilder("TA125 display:\n  +" + new string('-', Columns) + "+\n");
                for (int r = 0; r < Lines; r++)
                {
                    sb.Append("  |");
                    for (int c = 0; c < Columns; c++) sb.Append(screen[r, c]);
                    sb.Append("|\n");
                }
                Console.Write(sb.Append("  +" + new string('-', Columns) + "+\n").ToString());
            }
        }

        private void Put(char c)
        {
            if (block != null)
            {
                if (c == STX) blockDepth++;
                if (c == ETX && --blockDepth == 0) { EndBlock(); return; }
                block.Append(c);
                return;
            }
            if (blockCommand != 0)
            {
                if (c == STX) { block = new StringBuilder(); blockDepth = 1; return; }
                blockCommand = '\0';
            }
            if (escape != null)
            {
                if (escape.Length == 0 && c != '[') { escape = null; return; }
                if (escape.Length == 0 || char.IsDigit(c) || c == ';') { escape.Append(c); return; }
                string parameters = escape.ToString(1, escape.Length - 1);
                escape = null;
                Command(c, parameters.Split(';'));
                return;
            }
            if (c == ESC) escape = new StringBuilder();
            else if (c == '\r') col = 0;
            else if (c == '\n') row++;
            else if (c >= ' ') Write(c);
        }

        private void Write(char c)
        {
            if (row < Lines) screen[row, col] = c;
            if (++col == Columns) { col = 0; row++; }
        }

        private static int Number(string[] p, int index, int fallback)
        {
            int value;
            return (index < p.Length && int.TryParse(p[index], out value)) ? value : fallback;
        }

        private void Command(char final, string[] p)
        {
            switch (final)
            {
                case 't':   // ESC[n t STX text ETX: store page n
                case 'v':   // ESC[n v STX text ETX: content of variable n
                    blockCommand = final;
                    blockNumber = Number(p, 0, 0);
                    break;
                case 'T':   // ESC[n T: show stored page n
                    string text;
                    Clear();
                    if (pages.TryGetValue(Number(p, 0, 0), out text)) foreach (char c in text) Put(c);
                    break;
                case 'J':   // ESC[2J: clear
                    if (Number(p, 0, 0) == 2) Clear();
                    break;
                case 'H':   // ESC[H, ESC[r;cH: cursor position
                    row = Math.Max(Number(p, 0, 1) - 1, 0);
                    col = Math.Min(Math.Max(Number(p, 1, 1) - 1, 0), Columns - 1);
                    break;
                case 'B':   // ESC[n B: cursor down
                    row += Number(p, 0, 1);
                    break;
                case 'V':   // ESC[n;length;decimals;type V: variable field
                    int length = Number(p, 1, 0);
                    string value = variables[Math.Min(Math.Max(Number(p, 0, 0), 0), 8)];
                    value = (value == null) ? new string('_', length) : value.PadLeft(length).Substring(0, length);
                    foreach (char c in value) Write(c);
                    break;
                case 'l':   // ESC[22l: master reset
                    if (Number(p, 0, 0) == 22)
                    {
                        pages.Clear();
                        Array.Clear(variables, 0, variables.Length);
                        Clear();
                        Console.WriteLine("TA125 master reset: pages erased");
                    }
                    break;
            }
        }

        private void EndBlock()
        {
            string text = block.ToString();
            block = null;
            if (blockCommand == 'v')
            {
                if (blockNumber >= 1 && blockNumber <= 8) variables[blockNumber] = text;
            }
            else if (blockNumber < 1 || blockNumber > 255)
            {
                Console.WriteLine("TA125 page " + blockNumber + " out of range 1-255");
            }
            else if (text.Length == 0)
            {
                pages.Remove(blockNumber);
                Console.WriteLine("TA125 page " + blockNumber + " erased");
            }
            else
            {
                pages[blockNumber] = text;
                Console.WriteLine("TA125 page " + blockNumber + " stored: " + Visible(text));
            }
            blockCommand = '\0';
        }

        private void Clear()
        {
            for (int r = 0; r < Lines; r++)
                for (int c = 0; c < Columns; c++) screen[r, c] = ' ';
            row = 0;
            col = 0;
        }
    }
}
