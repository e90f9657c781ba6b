/*
 * Manages the link to a TI125 over a serial port or TCP through a ModbusInterface master, and runs
 * page erase and upload transfers on a BackgroundWorker. Connect builds the master from the
 * current InterfaceConfig when there is none. Each read or write first calls Connect, then works
 * under interfaceLock, which Disconnect also takes, so a disposal waits for a running write. A USB
 * watcher connects or disconnects as a port appears or vanishes. Changes of connection, settings
 * and transfer progress go out through Changed; failures go out through Error, which also cancels
 * a running transfer.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.IO.Ports;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using UsbTools;
using UsbTools.Usb;
using ModbusLib;
using static ModbusLib.ModbusBase;

namespace TextLink_V3.Model
{
    public class TiInterfaceModel
    {
        /// <summary>
        /// Serializes creating, using and disposing _modbusMaster across the window thread, the
        /// transfer worker and the USB watcher callback.
        /// </summary>
        private readonly object interfaceLock = new object();
        private UsbWatcher _UsbWatcher;
        private ModbusInterface _modbusMaster;
        private DeviceDescription _deviceDescription;
        private InterfaceConfig _config;
        /// <summary>
        /// Snapshot taken by Backup; Restore copies it back once and then clears it.
        /// </summary>
        private InterfaceConfig _bakConfig;
        private BackgroundWorker _backgroundWorker;
        private int _progress;
        private String _titel;
        private String _message1;
        private String _message2;
        /// <summary>
        /// Chooses what the worker does per page: true sends an erase command, false stores the
        /// page text.
        /// </summary>
        private Boolean _erasePages;
        /// <summary>
        /// Page number to text; the worker walks it in enumeration order, one write per entry.
        /// </summary>
        private Dictionary<int, String> _usedPages;

        /// <summary>
        /// Set ahead of each attempt in Connect and on a failed transfer, so an Error listener can
        /// show it.
        /// </summary>
        public String ErrorString { get; set; }

        /// <summary>
        /// Reads the third dot-separated field of the product code the device reported in Connect,
        /// e.g. "1.2.3" gives 3. When disconnected, or when that field is missing or not a number,
        /// the result is -1.
        /// </summary>
        public int GetConnectedType()
        {
            int type = -1;
            if (IsConnected)
            {
                try
                {
                    type = int.Parse(_deviceDescription.productCode.Split('.')[2]);
                }
                catch
                {
                    type = -1;
                }
            }
            return type;
        }

        // Initial check of hardware setting
        // start watcher
        private void HwInit()
        {
            // An empty string means no matching port was found; then no connection is tried and
            // only the watcher is started.
            _config.ComPort = UsbFinder.getComPortNumber(1003, 24575);

            if (_config.ComPort != "") { Connect(); }
            _UsbWatcher = new UsbWatcher();
            _UsbWatcher.Changed += TiAttachedDetached;
        }

        // Tries to connect to TI125
        // Event fired when USB hardware is changed
        private void TiAttachedDetached(object sender, EventArgs e)
        {
            // Only USB mode reacts to attach and detach; in network mode these events are ignored.
            if (UsbIsSelected())
            {
                string comPort = UsbFinder.getComPortNumber(1003, 24575);

                // Empty means the device is gone. A port equal to the stored one is left as it is,
                // and a different one is stored before Connect, which builds the serial master
                // from it.
                if (comPort == "")
                {
                    // Not connected
                    Disconnect();
                }
                else if(comPort != _config.ComPort)
                {
                    // Connected
                    _config.ComPort = comPort;
                    Connect();
                }
            }
        }

        /// <summary>
        /// Clearing ComPort makes a later attach on the same port count as new in
        /// TiAttachedDetached.
        /// </summary>
        private void Disconnect()
        {
            _config.ComPort = "";
            lock (interfaceLock)   // not while a transfer writes through it
            {
                if (_modbusMaster != null) { _modbusMaster.Dispose(); _modbusMaster = null; }
            }
            SetConnected(false);
        }

        // Check if TI125 is connected
        private void Connect()
        {
            // Monitor locks are re-entrant, so WriteNormalMode and ReadPageModeRegister40001 may
            // call this and then lock again.
            lock(interfaceLock)
            {
                // a master kept from other interface settings is dropped: connect with the current ones
                if (!IsConnected && _modbusMaster != null) { _modbusMaster.Dispose(); _modbusMaster = null; }
                // A connected master is reused as it is; a new one is only built when none is
                // left.
                if (_modbusMaster == null)
                {
                    //Config UART
                    if (_config.UsbIsActive)
                    {
                        _modbusMaster = new ModbusInterface(0, _config.ComPort, 115200, 8, Parity.None, StopBits.One);
                        // The message is set before the checks so it already fits if the master
                        // turns out not to answer.
                        ErrorString = "No TI125 on " + _config.ComPort + " found!";
                    }
                    else
                    {
                        _config.GetIpAndPort(out IPAddress ip, out ushort port);
                        _modbusMaster = new ModbusInterface(ip, port);
                        ErrorString = "No TI125 with " + _config.IpAddress + " found!";
                    }

                    //Check if TI125 is connected and responses to command
                    if (_modbusMaster != null && _modbusMaster.isBusy())
                    {
                        _modbusMaster.Dispose();
                        _modbusMaster = null;
                        ErrorString = "TI125 does not respond!";
                    }

                    // The identification read fills _deviceDescription, which GetConnectedType
                    // parses later.
                    if (_modbusMaster != null) { _modbusMaster.readDeviceIdentification(out _deviceDescription); }
                    else { ErrorEvent(); }
                    // SetConnected raises Changed only when the state actually flips.
                    SetConnected(_modbusMaster != null);
                }
            }
        }

        /// <summary>
        /// Sends a string to the device as one register write. On any exception it drops the
        /// master, so the next Connect builds a fresh one, then raises Error.
        /// </summary>
        public void WriteNormalMode(String data)
        {
            bool failed = false;
            Connect();

            lock (interfaceLock)
            {
                try
                {
                    if (_modbusMaster != null)
                    {
                        // Polls every 200 ms until the master is idle; a non-zero status while
                        // waiting counts as failure.
                        while (_modbusMaster.isBusy())
                        {
                            if (_modbusMaster.getStatus() != 0) { throw new IOException(); }
                            Thread.Sleep(200);
                        }

                        // Two header bytes, one byte per character, then a closing zero. E.g. "AB"
                        // gives 00 80 41 42 00, and indexToSend ends at 5.
                        byte[] dataToSend = new byte[(data.Length + 2) + 1];
                        dataToSend[0] = 0x00;
                        dataToSend[1] = 0x80;
                        int indexToSend = 2;
                        foreach (char actChar in data)
                        {
                            // Convert.ToByte throws OverflowException for a character above 255,
                            // which ends up in the catch like a line failure.
                            dataToSend[indexToSend++] = Convert.ToByte(actChar);
                        }
                        dataToSend[indexToSend++] = 0x00;
                        // A true result from writeRegisters is treated as failure.
                        if (_modbusMaster.writeRegisters(0, (byte)indexToSend, dataToSend))
                        {
                            throw new IOException();
                        }
                    }
                }
                catch
                {
                    // Error is raised only after the lock is released, through failed.
                    ErrorString = "No connection to TI125" + Environment.NewLine + "Error: " + _modbusMaster.getStatus().ToString();
                    _modbusMaster.Dispose();
                    _modbusMaster = null;
                    failed = true;
                }
            }
            if (failed) { ErrorEvent(); }   // a transfer stops here and says so; its message box holds no lock
        }

        /// <summary>
        /// Reads two bytes from register 0. The result stays 0 if there is no master or the read
        /// fails, and no Error is raised in that case.
        /// </summary>
        public void ReadPageModeRegister40001(out UInt16 register)
        {
            register = 0;

            Connect();

            lock (interfaceLock)
            {
                try
                {
                    if (_modbusMaster != null)
                    {
                        while (_modbusMaster.isBusy())
                        {
                            if (_modbusMaster.getStatus() != 0) { throw new IOException(); }
                            Thread.Sleep(200);
                        }

                        byte[] data = new byte[2];
                        if (_modbusMaster.readRegisters(0, 2, data))
                        {
                            throw new IOException();
                        }

                        // The first byte is the high byte: bytes 01 02 give 258.
                        register = (UInt16)(data[0] * 256 + data[1]);
                    }
                }
                catch
                {
                    ErrorString = "No connection to TI125" + Environment.NewLine + "Error: " + _modbusMaster.getStatus().ToString();
                    _modbusMaster.Dispose();
                    _modbusMaster = null;
                }
            }
        }

        // ****************************************************** Public Functions ************************************************************ //

        public event EventHandler Changed;
        public event EventHandler Error;

        private void SetConnected(bool value)
        {
            if (_config.Connected != value)
            {
                _config.Connected = value;
                ChangedEvent();
            }
        }

        public Boolean IsConnected { get { return _config.Connected; } }

        public String GetInterfaceStatus()
        {
            if (_config.UsbIsActive)
            {
                if (_config.Connected)
                {
                    return "TI125: Connected " + _config.ComPort;
                }
                else
                {
                    return "TI125: Not Connected";
                }
            }
            else
            {
                if (_config.Connected)
                { 
                    return "TI125: Connected " + _config.IpAddress;
                }
                else
                {
                    return "TI125: Not Connected";
                }
            }
        }

        public void SelectUsbInterface(Boolean value)
        {
            if (value != _config.UsbIsActive)
            {
                _config.UsbIsActive = value;
                // Switching the interface marks the link down, so the next Connect throws away a
                // master built for the other interface.
                SetConnected(false);
                // USB chosen: connect to the TI125 attached now, as when it comes
                if (value) { _config.ComPort = ""; TiAttachedDetached(this, EventArgs.Empty); }
                ChangedEvent();
            }
        }

        public Boolean UsbIsSelected()
        {
            return _config.UsbIsActive;
        }

        public void SetIp(String value)
        {
            if (value != _config.IpAddress)
            {
                _config.IpAddress = value;
                // Marking the link down makes the next Connect dispose the master built for the
                // old address.
                SetConnected(false);
                ChangedEvent();
            }
        }

        public String GetIp()
        {
            return _config.IpAddress;
        }

        public Boolean IpAndPortIsValid()
        {
            var onlyDigits = Regex.Replace(_config.IpAddress, @"\b0+(\d+)", "$1");
            Boolean isIp = IPAddress.TryParse(onlyDigits, out IPAddress ip);
            // The port must fit a UInt16, i.e. 0 to 65535.
            Boolean isPort = UInt16.TryParse(_config.Port, out UInt16 port);
            return (isIp && isPort);
        }

        public void SetPort(String value)
        {
            if (value != _config.Port)
            {
                _config.Port = value;
                SetConnected(false);
                ChangedEvent();
            }
        }

        public String GetPort()
        {
            return _config.Port;
        }

        /// <summary>
        /// Connect uses the settings as they are now, so a changed address or port is tried here.
        /// </summary>
        public bool TestTiOverEth()
        {
            Connect();
            return IsConnected;
        }

        public void Backup()
        {
            _bakConfig = _config.Copy();
        }
        public void Restore()
        {
            // Without an earlier Backup nothing happens. The restored settings are not reconnected
            // here.
            if (_bakConfig != null) { _config = _bakConfig.Copy(); _bakConfig = null; ChangedEvent(); }
        }

        public int GetProgress()
        {
            return _progress;
        }

        public String GetTitel()
        {
            return _titel;
        }

        public String GetMessage1()
        {
            return _message1;
        }

        public String GetMessage2()
        {
            return _message2;
        }

        public void CancelTransfer()
        {
            // HwInit runs before the worker exists, so a failed first Connect reaches here with a
            // null worker, which ?. tolerates.
            _backgroundWorker?.CancelAsync();
        }

        public Boolean TransferIsBusy()
        {
            return _backgroundWorker.IsBusy;
        }

        public void MasterResetTa125()
        {
            WriteNormalMode(EscGenerator.getMasterReset());
        }

        public void ErasePages()
        {
            _titel = "Erase pages";
            _message1 = "Erasing page";
            _message2 = "";
            _erasePages = true;
            _usedPages = new Dictionary<int, string>();
            // Pages 1 to 255, each with empty text, so the worker erases every one.
            for (int i = 0; i < 255; i++) { _usedPages.Add((i + 1), "");  }
            // The display is cleared on the caller's thread before the worker starts.
            WriteNormalMode(EscGenerator.getClearScreen() + EscGenerator.getCursorHome());
            _backgroundWorker.RunWorkerAsync();
        }

        public void UpLoadPages(Dictionary<int, String> usedPages)
        {
            _titel = "Upload pages";
            _message1 = "Uploading page";
            _message2 = "";
            _erasePages = false;
            _usedPages = usedPages;
            WriteNormalMode(EscGenerator.getClearScreen() + EscGenerator.getCursorHome());
            // RunWorkerAsync throws InvalidOperationException if a transfer is still running.
            _backgroundWorker.RunWorkerAsync();
        }

        // ****************************************************** BackgroundWorker ************************************************************ //

        public TiInterfaceModel()
        {
            _config = new InterfaceConfig();

            HwInit();

            // The worker is created after HwInit.
            _backgroundWorker = new BackgroundWorker();
            _backgroundWorker.WorkerSupportsCancellation = true;
            _backgroundWorker.WorkerReportsProgress = true;
            _backgroundWorker.DoWork += BackgroundWorkerDoWork;
            _backgroundWorker.ProgressChanged += BackgroundWorkerProgressChanged;
            _backgroundWorker.RunWorkerCompleted += BackgroundWorkerRunWorkerCompleted;

            ChangedEvent();
        }

        private void BackgroundWorkerDoWork(object sender, DoWorkEventArgs e)
        {
            var bgWrk = sender as BackgroundWorker;

            float progress = 0.0f;
            // E.g. 255 pages give a step of about 0.392, so the first two pages report 0% and the
            // third reports 1%. With no pages the step is infinite, but the loop does not run.
            float progressStep = 100.0f / _usedPages.Count;

            foreach (KeyValuePair<int, String> actText in _usedPages)
            {
                progress = progress + progressStep;
                bgWrk.ReportProgress((int)progress);

                if (_erasePages)
                {
                    WriteNormalMode(EscGenerator.getErasePageCmd(actText.Key) + EscGenerator.getCursorHome() + "Page " + actText.Key + " erased!");                    
                }
                else
                {
                    WriteNormalMode(EscGenerator.getStoreText(actText.Key, actText.Value) + EscGenerator.getCursorHome() + "Page " + actText.Key + " saved!");
                }

                //Break if Cancel signal
                if (bgWrk.CancellationPending) { break; }
            }
            // Marks the run as cancelled when it stopped early. A failed write stops it too,
            // because ErrorEvent calls CancelTransfer.
            if (bgWrk.CancellationPending) { e.Cancel = true; }
        }

        private void BackgroundWorkerProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // BackgroundWorker raises this on the synchronization context captured at
            // RunWorkerAsync, so listeners on the window thread need no marshalling.
            _progress = e.ProgressPercentage;
            _message2 = e.ProgressPercentage.ToString() + "%";
            ChangedEvent();
        }

        private void BackgroundWorkerRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // BackgroundWorker clears IsBusy before raising this event, so a Changed listener
            // already sees TransferIsBusy return false.
            WriteNormalMode(EscGenerator.getClearScreen() + EscGenerator.getCursorHome());
            ChangedEvent();
        }

        // ****************************************************** Helper ************************************************************ //

        private void ChangedEvent()
        {
            Changed?.Invoke(this, new EventArgs());
        }

        private void ErrorEvent()
        {
            // Cancelling first stops a running transfer after its current page.
            CancelTransfer();
            Error?.Invoke(this, new EventArgs());
        }

    }
}
