// TA125 stand-in: Modbus RTU on the serial side (address, PDU, CRC-16 low byte first). It answers its own
// address and 0, with the address of the request.
using System;
using System.Collections.Generic;

namespace TA125
{
    public class RtuSide : ISerialSide
    {
        private readonly ModbusSlave slave;
        private readonly byte address;
        private readonly List<byte> buffer = new List<byte>();
        private DateTime last = DateTime.MinValue;

        public RtuSide(ModbusSlave slave, byte address)
        {
            this.slave = slave;
            this.address = address;
        }

        public static UInt16 Crc16(IList<byte> data, int length)
        {
            UInt16 crc = 0xFFFF;
            for (int i = 0; i < length; i++)
            {
                crc ^= data[i];
                for (int bit = 0; bit < 8; bit++) crc = (UInt16)((crc & 1) != 0 ? (crc >> 1) ^ 0xA001 : crc >> 1);
            }
            return crc;
        }

        private bool CrcOk(int length)
        {
            UInt16 crc = Crc16(buffer, length - 2);
            return buffer[length - 2] == (crc & 0xFF) && buffer[length - 1] == (crc >> 8);
        }

        // Length of the request at the start of the buffer, 0 while more bytes are needed, -1 for an unknown function.
        private int FrameLength()
        {
            switch (buffer[1])
            {
                case 0x03: case 0x06: return 8;
                case 0x0B: return 4;
                case 0x2B: return 7;
                case 0x10: return buffer.Count < 7 ? 0 : 9 + buffer[6];
                default: return -1;
            }
        }

        public byte[] Receive(byte[] chunk)
        {
            if ((DateTime.Now - last).TotalMilliseconds > 500) buffer.Clear();   // a pause ends a broken frame
            last = DateTime.Now;
            buffer.AddRange(chunk);
            List<byte> answer = new List<byte>();
            while (buffer.Count >= 4)
            {
                int length = FrameLength();
                if (length < 0)   // unknown function: the frame ends where its CRC fits
                {
                    for (int n = 4; n <= buffer.Count && length < 0; n++) if (CrcOk(n)) length = n;
                }
                if (length == 0 || length > buffer.Count) break;
                if (length < 0 || !CrcOk(length)) { buffer.RemoveAt(0); continue; }
                byte[] frame = buffer.GetRange(0, length).ToArray();
                buffer.RemoveRange(0, length);
                if (frame[0] != address && frame[0] != 0) continue;
                byte[] pdu = new byte[length - 3];
                Array.Copy(frame, 1, pdu, 0, pdu.Length);
                byte[] reply = slave.Process(pdu, pdu.Length);
                answer.Add(frame[0]);
                answer.AddRange(reply);
                UInt16 crc = Crc16(answer.GetRange(answer.Count - reply.Length - 1, reply.Length + 1), reply.Length + 1);
                answer.Add((byte)(crc & 0xFF));
                answer.Add((byte)(crc >> 8));
            }
            return answer.ToArray();
        }
    }
}
