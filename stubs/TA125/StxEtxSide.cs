// TA125 stand-in: the STX/ETX protocol on the serial side. SYN gets ACK; a frame from STX to its ETX (frames
// nest: an upload sends STX ESC[n t STX ... ETX ETX) gets ACK, and the text inside goes to the display.
using System.Collections.Generic;
using System.Text;

namespace TA125
{
    public class StxEtxSide : ISerialSide
    {
        private const byte STX = 2, ETX = 3, ACK = 6, SYN = 22;

        private readonly Display display;
        private StringBuilder frame;   // text of the open frame, null outside one
        private int depth;

        public StxEtxSide(Display display)
        {
            this.display = display;
        }

        public byte[] Receive(byte[] chunk)
        {
            List<byte> answer = new List<byte>();
            foreach (byte b in chunk)
            {
                if (frame == null)
                {
                    if (b == SYN) answer.Add(ACK);
                    else if (b == STX) { frame = new StringBuilder(); depth = 1; }
                    continue;   // anything else outside a frame has no meaning
                }
                if (b == STX) depth++;
                if (b == ETX && --depth == 0)
                {
                    display.Feed(frame.ToString());
                    frame = null;
                    answer.Add(ACK);
                    continue;
                }
                frame.Append((char)b);
            }
            return answer.ToArray();
        }
    }
}
