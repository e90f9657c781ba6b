using System;

namespace ModbusLib
{
    // Base of the Modbus RTU and TCP front ends: moves a request PDU to the slave and its reply PDU back.
    // getStatus() is 0 after a good exchange, the exception code after an exception reply, else one of the ERROR_ values.
    public abstract class ModbusMasterFrontEnd : IDisposable
    {
        public const uint ERROR_NO_CONNECTION = 0x100;  // port can't be opened, connection refused
        public const uint ERROR_TIMEOUT       = 0x200;  // no (complete) reply in time
        public const uint ERROR_FRAME         = 0x300;  // bad CRC, address, function or length

        protected const int TIMEOUT_MS = 1000;

        protected uint status_ = 0;

        public uint getStatus()
        {
            return status_;
        }

        internal void setStatus(uint status)
        {
            status_ = status;
        }

        // Sends the request PDU (function code first) and returns the reply PDU, null when the exchange failed.
        internal byte[] transfer(byte[] pdu, int length)
        {
            byte[] reply;
            try
            {
                reply = exchange(pdu, length);
            }
            catch
            {
                closeConnection();
                status_ = ERROR_NO_CONNECTION;
                return null;
            }
            if (reply == null)
            {
                return null;
            }
            if (reply.Length >= 2 && reply[0] == (pdu[0] | 0x80))
            {
                status_ = reply[1];
                return null;
            }
            if (reply.Length < 1 || reply[0] != pdu[0])
            {
                status_ = ERROR_FRAME;
                return null;
            }
            status_ = 0;
            return reply;
        }

        // Returns the reply PDU, or null with status_ set.
        protected abstract byte[] exchange(byte[] pdu, int length);

        protected abstract void closeConnection();

        #region IDisposable
        protected virtual void Dispose(bool disposing)
        {
            closeConnection();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
