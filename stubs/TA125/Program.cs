// TA125 stand-in: a plain stand-in program for the TA125 text display and its TI125 interface, for running the
// programs and tests without the device. Modbus TCP on 127.0.0.1, and a serial side on a pseudo-terminal (made
// with socat) linked as DIR/COMn, in the bus protocol chosen on the command line. With --usb it presents itself,
// as the TI125 does, as a USB device: DIR/COMn.pnp says what a PnP entity of it holds (the WMI stand-in in
// stubs/System.Management lists it) until the stand-in ends.
//   mono TA125.exe [--tcp PORT] [--com DIR/COMn [--usb]] [--protocol modbus|stx|profibus] [--address N] [--type T]
//                  [--di HEX]
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Mono.Unix;
using Mono.Unix.Native;

namespace TA125
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int tcpPort = 0, type = 3;
            byte address = 1;
            string com = null, protocol = "modbus";
            bool usb = false;
            for (int i = 0; i < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--usb": usb = true; i--; break;
                    case "--tcp": tcpPort = int.Parse(args[i + 1]); break;
                    case "--com": com = args[i + 1]; break;
                    case "--protocol": protocol = args[i + 1]; break;
                    case "--address": address = byte.Parse(args[i + 1]); break;
                    case "--type": type = int.Parse(args[i + 1]); break;
                    case "--di": ProfibusSide.Inputs = Convert.ToInt32(args[i + 1], 16); break;
                    default: Console.WriteLine("unknown option " + args[i]); return 2;
                }
            }

            Display display = new Display();
            ModbusSlave slave = new ModbusSlave(display, type);
            ISerialSide side;
            switch (protocol)
            {
                case "modbus": side = new RtuSide(slave, address); break;
                case "stx": side = new StxEtxSide(display); break;
                case "profibus": side = new ProfibusSide(display, address); break;
                default: Console.WriteLine("protocol not available: " + protocol); return 2;
            }

            Console.WriteLine("TA125 stand-in: text display with TI125 interface type " + type + ", bus address " + address);
            if (tcpPort != 0)
            {
                TcpListener listener = new TcpListener(IPAddress.Loopback, tcpPort);
                listener.Start();
                Console.WriteLine("Modbus TCP on 127.0.0.1:" + tcpPort);
                Start(() => { while (true) { TcpClient client = listener.AcceptTcpClient(); Start(() => ServeTcp(client, slave)); } });
            }
            if (com != null)
            {
                ServeSerial(com, protocol, side);
                if (usb) AnnounceUsb(com);
            }
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        // The TI125's USB identity (VID 0x03EB, PID 0x5FFF), one instance a process, and its name, as WMI's
        // Win32_PnPEntity holds them; the file goes when the stand-in is ended (Ctrl+C or kill).
        private static void AnnounceUsb(string link)
        {
            string file = Path.GetFullPath(link) + ".pnp";
            File.WriteAllLines(file + ".new", new[] { "DeviceID=USB\\VID_03EB&PID_5FFF\\" + Process.GetCurrentProcess().Id, "Name=TI125" });
            File.Delete(file);   // left by a stand-in that was killed hard
            File.Move(file + ".new", file);   // whole when it appears
            Console.WriteLine("USB: TI125 announced in " + file);
            UnixSignal[] ends = { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) };
            Start(() => { UnixSignal.WaitAny(ends); File.Delete(file); Environment.Exit(0); });
        }

        private static void Start(ThreadStart work)
        {
            new Thread(work) { IsBackground = true }.Start();
        }

        private static bool ReadFully(Stream stream, byte[] buf, int count)
        {
            for (int done = 0, n; done < count; done += n)
            {
                n = stream.Read(buf, done, count - done);
                if (n <= 0) return false;
            }
            return true;
        }

        // Modbus TCP: MBAP header (transaction id, protocol 0, length, unit id), then the PDU; the reply keeps the
        // transaction and unit id.
        private static void ServeTcp(TcpClient client, ModbusSlave slave)
        {
            using (client)
            {
                NetworkStream stream = client.GetStream();
                byte[] head = new byte[7], pdu = new byte[256];
                try
                {
                    while (ReadFully(stream, head, 7))
                    {
                        int length = (head[4] << 8 | head[5]) - 1;
                        if (head[2] != 0 || head[3] != 0 || length < 1 || length > pdu.Length || !ReadFully(stream, pdu, length)) break;
                        byte[] reply = slave.Process(pdu, length);
                        byte[] frame = new byte[7 + reply.Length];
                        Array.Copy(head, frame, 7);
                        frame[4] = (byte)((reply.Length + 1) >> 8);
                        frame[5] = (byte)(reply.Length + 1);
                        Array.Copy(reply, 0, frame, 7, reply.Length);
                        stream.Write(frame, 0, frame.Length);
                    }
                }
                catch (IOException) { }
            }
        }

        // The serial side: socat makes the pseudo-terminal, links it as the given path and bridges it to a
        // loopback connection; each chunk from it goes to the protocol side, whose answer goes back.
        private static void ServeSerial(string link, string protocol, ISerialSide side)
        {
            string folder = Path.GetDirectoryName(Path.GetFullPath(link));
            Directory.CreateDirectory(folder);
            TcpListener bridge = new TcpListener(IPAddress.Loopback, 0);
            bridge.Start();
            int port = ((IPEndPoint)bridge.LocalEndpoint).Port;
            Process.Start(new ProcessStartInfo("socat", "PTY,link=\"" + Path.GetFullPath(link) + "\",raw,echo=0 TCP:127.0.0.1:" + port)
            { UseShellExecute = false });
            System.Threading.Tasks.Task<TcpClient> accept = bridge.AcceptTcpClientAsync();
            if (!accept.Wait(5000)) { Console.WriteLine("socat did not make the pseudo-terminal " + link); Environment.Exit(1); }
            TcpClient client = accept.Result;
            bridge.Stop();
            Console.WriteLine("Serial side (" + protocol + ") on " + link);
            Start(() =>
            {
                NetworkStream stream = client.GetStream();
                byte[] chunk = new byte[1024];
                int n;
                try
                {
                    while ((n = stream.Read(chunk, 0, chunk.Length)) > 0)
                    {
                        byte[] data = new byte[n];
                        Array.Copy(chunk, data, n);
                        byte[] answer = side.Receive(data);
                        if (answer.Length > 0) stream.Write(answer, 0, answer.Length);
                    }
                }
                catch (IOException) { }
                Console.WriteLine("Serial side closed");
            });
        }
    }
}
