/*
 * Integration tests of ModbusInterface against a TA125.exe process started under mono by StandIn.
 * The process serves Modbus TCP on a free loopback port and Modbus RTU on a file path, as TI125
 * type 2. xUnit creates one StandIn per test class, shares it across all tests and disposes it at
 * the end. The assertions expect read and write calls to return false on success and true on
 * failure, with getStatus giving 0 or an error code.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.IO.Ports;
using System.Threading;
using ModbusLib;
using Xunit;

namespace ModbusLib.Tests
{
    // Starts the TA125 stand-in (TI125 type 2) on a free port of 127.0.0.1 and on a pseudo-terminal; ends it at the end.
    public sealed class StandIn : IDisposable
    {
        public readonly int Port = FreePort();
        public readonly string Com;
        private readonly Process process;
        /// <summary>
        /// Every stdout and stderr line is appended here under a lock on process, so failure
        /// messages can show it.
        /// </summary>
        public string Output = "";   // what the stand-in printed

        /// <summary>
        /// Uses a new directory under the temp path for each instance, so parallel runs do not
        /// share a port path, and waits for a line starting with "Serial side".
        /// </summary>
        public StandIn() : this(Path.Combine(Path.GetTempPath(), "ta125-" + Guid.NewGuid().ToString("N"), "COM4"), "", "Serial side")
        {
        }

        // The stand-in presenting itself on USB, its TI125 announced beside com (TextLink V3's WMI stand-in lists it)
        public static StandIn OnUsb(string com)
        {
            // Adds --usb and waits for a line starting with "USB:" instead.
            return new StandIn(com, " --usb", "USB:");
        }

        private StandIn(string com, string options, string readyLine)
        {
            Com = com;
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TA125.exe");
            ManualResetEvent ready = new ManualResetEvent(false);
            // Runs "mono TA125.exe --tcp <Port> --com <Com> --type 2" plus options, with both
            // output streams redirected.
            process = new Process { StartInfo = new ProcessStartInfo("mono", "\"" + exe + "\" --tcp " + Port + " --com \"" + Com + "\" --type 2" + options)
                { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true } };
            // A null e.Data, sent when a stream ends, still appends a newline but never sets
            // ready.
            DataReceivedEventHandler collect = (s, e) => { lock (process) Output += e.Data + "\n"; if (e.Data != null && e.Data.StartsWith(readyLine)) ready.Set(); };
            process.OutputDataReceived += collect;
            process.ErrorDataReceived += collect;
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            // Waits up to 20 s for the ready line; on timeout it ends the process and fails with
            // everything printed so far.
            if (!ready.WaitOne(20000))
            {
                Dispose();
                Assert.Fail("stand-in did not start: " + Output);
            }
        }

        public static int FreePort()
        {
            // Seeded from a new Guid's hash so each call starts at an unrelated port in 10000 to
            // 29999, then tries upward until a loopback listener can start. The port is released
            // again before returning.
            for (int port = new Random(Guid.NewGuid().GetHashCode()).Next(10000, 30000); ; port++)
            {
                TcpListener listener = new TcpListener(IPAddress.Loopback, port);
                try { listener.Start(); listener.Stop(); return port; }
                catch (SocketException) { }
            }
        }

        public void Dispose()
        {
            try
            {
                // as Ctrl+C or kill would end it (the stand-in takes its USB announcement away)
                Process.Start("kill", process.Id.ToString()).WaitForExit();
                if (!process.WaitForExit(5000)) { process.Kill(); }
            }
            catch (InvalidOperationException) { }
        }
    }

    public class ModbusInterfaceTests : IClassFixture<StandIn>
    {
        private readonly StandIn standIn;

        public ModbusInterfaceTests(StandIn standIn)
        {
            this.standIn = standIn;
        }

        // Register 0 = 0x0080, then the text and a zero byte, as TiInterfaceModel.WriteNormalMode writes it; the odd
        // byte count fills the last register with a zero byte.
        private static void RoundTrip(ModbusInterface modbus)
        {
            // Five bytes: register 0 = 0x0080, then "Hi" and a zero. Reading back six bytes shows
            // the padding zero added to fill the third register.
            byte[] sent = { 0x00, 0x80, (byte)'H', (byte)'i', 0x00 };
            Assert.False(modbus.writeRegisters(0, (byte)sent.Length, sent));
            byte[] read = new byte[6];
            Assert.False(modbus.readRegisters(0, 6, read));
            Assert.Equal(new byte[] { 0x00, 0x80, (byte)'H', (byte)'i', 0x00, 0x00 }, read);
            Assert.False(modbus.isBusy());
            Assert.Equal(0u, modbus.getStatus());
        }

        [Fact]
        public void TcpWritesReadsAndIdentifiesTheTi125()
        {
            using (ModbusInterface modbus = new ModbusInterface(IPAddress.Loopback, standIn.Port))
            {
                RoundTrip(modbus);
                // A single register write at address 100 must read back the same two bytes.
                Assert.False(modbus.writeRegister(100, new byte[] { 0x12, 0x34 }));
                byte[] read = new byte[2];
                Assert.False(modbus.readRegisters(100, 2, read));
                Assert.Equal(new byte[] { 0x12, 0x34 }, read);

                ModbusBase.DeviceDescription description;
                Assert.False(modbus.readDeviceIdentification(out description));
                // The third dot-separated part of the product code must be "2", matching --type 2.
                Assert.Equal("2", description.productCode.Split('.')[2]);   // as TiInterfaceModel.GetConnectedType reads it
            }
        }

        [Fact]
        public void RtuWritesAndReadsBackOnTheSerialPort()
        {
            using (ModbusInterface modbus = new ModbusInterface(0, standIn.Com, 115200, 8, Parity.None, StopBits.One))
            {
                RoundTrip(modbus);
            }
        }

        [Fact]
        public void ReadPastTheRegistersFailsWithTheExceptionAndAGoodExchangeClearsIt()
        {
            using (ModbusInterface modbus = new ModbusInterface(IPAddress.Loopback, standIn.Port))
            {
                // Starting at the last holding register, four bytes reach one register past the
                // end, so the read must fail with ILLEGAL_DATA_ADDRESS.
                Assert.True(modbus.readRegisters((UInt16)(modbus.getNumberOfHoldingregisters() - 1), 4, new byte[4]));
                Assert.Equal((uint)ModbusBase.ExceptCode.ILLEGAL_DATA_ADDRESS, modbus.getStatus());
                Assert.False(modbus.isBusy());
                // After isBusy returns false, the status must read 0 again.
                Assert.Equal(0u, modbus.getStatus());
            }
        }

        [Fact]
        public void AbsentDeviceFailsWithoutThrowing()
        {
            // Nothing listens on a freshly found port, and the path ending in "-absent" does not
            // exist. Both interfaces must report failure through return values and status rather
            // than by throwing.
            using (ModbusInterface tcp = new ModbusInterface(IPAddress.Loopback, StandIn.FreePort()))
            using (ModbusInterface rtu = new ModbusInterface(0, standIn.Com + "-absent", 115200, 8, Parity.None, StopBits.One))
            {
                byte[] buf = { 0x00, 0x80 };
                Assert.True(tcp.writeRegisters(0, 2, buf));
                Assert.NotEqual(0u, tcp.getStatus());
                Assert.True(rtu.isBusy());
                Assert.NotEqual(0u, rtu.getStatus());
            }
        }
    }
}
