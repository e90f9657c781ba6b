// TA125 stand-in: Profibus DP through the TI125 adapter on the serial side. The adapter passes the FDL frames
// through: SD1 (10 DA SA FC FCS 16) and SD2 (68 LE LE 68 DA SA FC data FCS 16), FCS = sum of DA..data.
// - FDL status request (FC 'I'): answered with FC 0.
// - Slave diagnosis (DSAP 60): Station_status_1 (byte 9 of the reply) is 0 once the slave has been
//   parameterised (DSAP 61) and configured (DSAP 62), which get the short acknowledgement E5.
// - Data exchange (no SAPs, 34 output bytes): output data other than the last are new (Textlink.net toggles
//   bit 0 of the handshake, byte 0, for each text packet): text (bit 1 clear) goes to the display, page mode
//   (bit 1 set; bit 3 = digital output) shows page byte 1 with the eight variable codes after it. The 4 input bytes
//   answer with the acknowledge bit 7 = bit 0 received, then DI1..DI8 (the "DI:" label) and the word of the 12
//   digital inputs, DI1 = bit 0 (the DI buttons), as Textlink.net reads them; the inputs come from --di.
//   Before it is ready the slave answers data exchange with FC 3 (SAP not activated).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace TA125
{
    public class ProfibusSide : ISerialSide
    {
        private const byte SD1 = 0x10, SD2 = 0x68, ED = 0x16, SC = 0xE5;
        private const byte SAP_DIAG = 60, SAP_PRM = 61, SAP_CFG = 62;

        private readonly Display display;
        private readonly byte address;
        private readonly List<byte> buffer = new List<byte>();
        private DateTime last = DateTime.MinValue;
        private byte[] parameters;   // Set_Prm data, null before
        private byte[] config;       // Chk_Cfg data, null before
        private byte master = 0xFF;
        private byte[] output = new byte[0];   // output data last taken
        public static int Inputs;   // DI1..DI12 as bits 0..11

        public ProfibusSide(Display display, byte address)
        {
            this.display = display;
            this.address = address;
        }

        private static byte Sum(IList<byte> data, int start, int count)
        {
            int sum = 0;
            for (int i = start; i < start + count; i++) sum += data[i];
            return (byte)sum;
        }

        public byte[] Receive(byte[] chunk)
        {
            if ((DateTime.Now - last).TotalMilliseconds > 500) buffer.Clear();   // a pause ends a broken frame
            last = DateTime.Now;
            buffer.AddRange(chunk);
            List<byte> answer = new List<byte>();
            while (buffer.Count > 0)
            {
                int length = buffer[0] == SD1 ? 6 : buffer[0] == SD2 && buffer.Count >= 4 ? buffer[1] + 6 : buffer[0] == SD2 ? 0 : -1;
                if (length == 0 || length > buffer.Count) break;
                int data = buffer[0] == SD1 ? 1 : 4, size = length - data - 2;
                if (length < 0 || buffer[length - 1] != ED || Sum(buffer, data, size) != buffer[length - 2]
                    || (buffer[0] == SD2 && (buffer[1] != buffer[2] || buffer[3] != SD2 || size < 3)))
                {
                    buffer.RemoveAt(0);   // not a frame start: look for the next one
                    continue;
                }
                byte[] frame = buffer.GetRange(data, size).ToArray();   // DA SA FC data
                buffer.RemoveRange(0, length);
                if ((frame[0] & 0x7F) == address) answer.AddRange(Answer(frame));
            }
            return answer.ToArray();
        }

        private byte[] Answer(byte[] f)
        {
            byte sa = (byte)(f[1] & 0x7F);
            if (f.Length == 3)
                return f[2] == 'I' ? Frame(sa, address, 0x00, null) : new byte[0];   // FDL status
            if ((f[0] & 0x80) != 0 && (f[1] & 0x80) != 0 && f.Length >= 5)
            {
                byte[] data = new byte[f.Length - 5];
                Array.Copy(f, 5, data, 0, data.Length);
                switch (f[3])
                {
                    case SAP_DIAG:
                        bool ready = parameters != null && config != null;
                        byte[] diag = { (byte)(ready ? 0x00 : 0x02), (byte)(parameters == null ? 0x05 : 0x04), 0, master,
                            (byte)(parameters == null ? 0 : parameters[4]), (byte)(parameters == null ? 0 : parameters[5]) };
                        return Frame(f[1], f[0], 0x08, new[] { f[4], f[3] }, diag);
                    case SAP_PRM:
                        if (data.Length < 7) return new byte[0];
                        parameters = data;
                        master = sa;
                        Console.WriteLine("TA125 Profibus: parameterised by master " + sa + ": " + BitConverter.ToString(data));
                        return new[] { SC };
                    case SAP_CFG:
                        if (data.Length == 0) return new byte[0];
                        config = data;
                        Console.WriteLine("TA125 Profibus: configured: " + BitConverter.ToString(data));
                        return new[] { SC };
                }
                return new byte[0];
            }
            if (parameters == null || config == null || f.Length < 4) return Frame(sa, address, 0x03, null);
            byte[] received = new byte[f.Length - 3];
            Array.Copy(f, 3, received, 0, received.Length);
            if (!received.SequenceEqual(output))
            {
                output = received;
                if ((f[3] & 0x02) == 0)
                {
                    StringBuilder text = new StringBuilder();
                    for (int i = 4; i < f.Length; i++) text.Append((char)f[i]);
                    display.Feed(text.ToString().TrimEnd('\0'));
                }
                else if (f.Length >= 5)
                {
                    Console.WriteLine("TA125 page mode (handshake 0x" + f[3].ToString("X2") + "): page " + f[4] + ", digital output " +
                        ((f[3] & 0x08) != 0 ? "set" : "clear") + ", variable codes " + BitConverter.ToString(f, 5, f.Length - 5));
                    display.Feed("\x1B[" + f[4] + "T");
                }
            }
            return Frame(sa, address, 0x08, null, new byte[] { (byte)((f[3] & 1) << 7), (byte)Inputs, (byte)(Inputs >> 8), (byte)Inputs });
        }

        // SD1 without data, SD2 with SAPs and/or data.
        private static byte[] Frame(byte da, byte sa, byte fc, byte[] saps, byte[] data = null)
        {
            List<byte> body = new List<byte> { da, sa, fc };
            if (saps != null) body.AddRange(saps);
            if (data != null) body.AddRange(data);
            List<byte> frame = new List<byte>();
            if (body.Count == 3) frame.Add(SD1);
            else frame.AddRange(new[] { SD2, (byte)body.Count, (byte)body.Count, SD2 });
            frame.AddRange(body);
            frame.Add(Sum(body, 0, body.Count));
            frame.Add(ED);
            return frame.ToArray();
        }
    }
}
