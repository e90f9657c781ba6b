/*
 * Offers a small register-level API over one Modbus slave, reached by serial RTU or by TCP. Each
 * constructor builds the matching front end and hands it to a ModbusMaster. Every operation then
 * calls master_.send with a function code, a read address, count and buffer, and a write address,
 * count and buffer, leaving the unused half zero or null. Dispose releases the front end and drops
 * both references.
 */
using System;
using System.Net;
using System.IO.Ports;

namespace ModbusLib
{
    public class ModbusInterface : IDisposable
    {
        private ModbusMasterFrontEnd frontEnd_;
        private ModbusMaster         master_;

        // Constructor used for Modbus RTU protocol, IO by comport.
        public ModbusInterface(Byte          slaveAddress,
                               String        portName,
                               int           baudRate,
                               Byte          byteSize,
                               Parity        parity,
                               StopBits      stopBits)
        {
            frontEnd_ = new ModbusRtuMasterFrontEnd(slaveAddress, portName, baudRate, byteSize, parity, stopBits);
            master_   = new ModbusMaster(frontEnd_);
        }


        // Constructor used for Modbus TCP protocol, IO by ethernet.
        public ModbusInterface(IPAddress ipAddress, int port)
        {
            frontEnd_ = new ModbusTcpMasterFrontEnd(ipAddress, port);
            master_ = new ModbusMaster(frontEnd_);
        }

        public bool isBusy()
        {
            // Starts true, so with master_ null, as after Dispose, the slave reports busy.
            bool returnValue = true;
            // Four zeroed bytes, the size of the status and event count words in
            // ResponseFetchCommEventCounter; if send writes nothing, only its return value
            // decides.
            byte[] buf = new byte[4];
            if (master_ != null)
            {
                returnValue = master_.send(ModbusBase.FunctionCode.FETCH_COMM_EVENT_COUNTER, 0, 0, buf, 0, 0, null);
            }

            // buf[0] and buf[1] holds the slave status. If any of the two bytes is not 0 the slave is busy.
            if (returnValue || (buf[0]!=0 || buf[1]!=0)) {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Passes address, count and buffer in send's read slots; with master_ null it returns the
        /// initial true without sending.
        /// </summary>
        public bool readRegisters(UInt16 registerAddr, byte bytesNo, byte[] buf)
        {
            bool returnValue = true;
            if (master_ != null)
            {
                returnValue = master_.send(ModbusBase.FunctionCode.READ_HOLDING_REGISTERS, registerAddr, bytesNo, buf, 0, 0, null);
            }
            return returnValue;
        }

        public bool writeRegisters(UInt16 registerAddr, byte bytesNo, byte[] buf)
        {
            bool returnValue = true;
            if (master_ != null)
            {
                // Uses send's write slots, leaving the read slots empty.
                returnValue = master_.send(ModbusBase.FunctionCode.PRESET_MULTIPLE_HOLDING_REGISTERS, 0, 0, null, registerAddr, bytesNo, buf);
            }
            return returnValue;
        }

        public bool writeRegister(UInt16 registerAddr, byte[] buf)
        {
            bool returnValue = true;
            if (master_ != null)
            {
                // One register is a 16-bit word, so the byte count is fixed at 2.
                returnValue = master_.send(ModbusBase.FunctionCode.PRESET_SINGLE_HOLDING_REGISTER, 0, 0, null, registerAddr, 0x02, buf);
            }
            return returnValue;
        }

        public bool readDeviceIdentification(out ModbusBase.DeviceDescription deviceDescription)
        {
            bool returnValue = true;
            if (master_ != null)
            {
                returnValue = master_.send(ModbusBase.FunctionCode.READ_DEVICE_IDENTIFICATION, 0, 0, null, 0, 0, null);
            }
            deviceDescription = master_.getDeviceDescription();
            return returnValue;
        }

        public uint getStatus()
        {
            // Returned unchanged once the front end has been disposed.
            uint returnValue = 0xFFFFFFFF;
            if (frontEnd_ != null)
            {
                returnValue = frontEnd_.getStatus();
            }
            return returnValue;
        }


        public int getNumberOfHoldingregisters()
        {
            return (int)ModbusBase.HOLDING_REGISTER_NO;
        }

        #region IDisposable
        /// <summary>
        /// Nulls each reference after releasing it, so a second call finds nothing to dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (frontEnd_ != null)
            {
                frontEnd_.Dispose();
                frontEnd_ = null;
            }
            master_ = null;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~ModbusInterface()
        {  // the parameter is not relevant; it's here for style conformance
            Dispose(false);
        }
        #endregion
    }
}
