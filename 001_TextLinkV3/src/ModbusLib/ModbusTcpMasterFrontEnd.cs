/*
 * Sends each PDU behind a 7-byte MBAP header over a TcpClient that is connected on first use, with
 * a TIMEOUT_MS limit, and is kept for later exchanges. Every request carries the next transaction
 * id. The reply header must echo that id, have protocol id 0 and a length of at least 2, and its
 * length field then gives the number of PDU bytes to read. A bad header, a timeout or a closed
 * stream closes the connection so the next exchange reconnects, with status_ saying why.
 */
using System;
using System.Net;
using System.Net.Sockets;

namespace ModbusLib
{
    // Modbus TCP: MBAP header (transaction id, protocol 0, length, unit id) and PDU.
    public class ModbusTcpMasterFrontEnd : ModbusMasterFrontEnd
    {
        private const int MBAP_LENGTH = 7;

        private IPAddress ipAddress_;
        private int port_;
        private TcpClient client_;
        private NetworkStream stream_;
        /// <summary>
        /// Incremented before each send, so the first request carries 1; after 65535 it wraps to 0.
        /// </summary>
        private UInt16 transactionId_ = 0;

        public ModbusTcpMasterFrontEnd(IPAddress ipAddress, int port)
        {
            ipAddress_ = ipAddress;
            port_ = port;
        }

        protected override byte[] exchange(byte[] pdu, int length)
        {
            if (client_ == null)
            {
                client_ = new TcpClient();
                // Connects asynchronously so the wait can be limited to TIMEOUT_MS.
                IAsyncResult connecting = client_.BeginConnect(ipAddress_, port_, null, null);
                if (!connecting.AsyncWaitHandle.WaitOne(TIMEOUT_MS) || !client_.Connected)
                {
                    // Drops the unconnected client so the next call starts a new connect.
                    closeConnection();
                    status_ = ERROR_NO_CONNECTION;
                    return null;
                }
                client_.EndConnect(connecting);
                stream_ = client_.GetStream();
                stream_.ReadTimeout = TIMEOUT_MS;
                stream_.WriteTimeout = TIMEOUT_MS;
            }

            byte[] frame = new byte[MBAP_LENGTH + length];
            MbapHeader header = new MbapHeader(frame);
            header.setTransactionId(++transactionId_);
            header.setProtocolId(0);
            // The MBAP length counts the unit id plus the PDU, hence length + 1.
            header.setLength((UInt16)(length + 1));
            header.setUnitIdentifier(0);
            Array.Copy(pdu, 0, frame, MBAP_LENGTH, length);
            stream_.Write(frame, 0, frame.Length);

            byte[] head = new byte[MBAP_LENGTH];
            if (!receive(head)) { return null; }
            MbapHeader replyHeader = new MbapHeader(head);
            // Header fields that don't match mean the stream is out of step; closing discards
            // whatever is still pending on it.
            if (replyHeader.getTransactionId() != transactionId_ || replyHeader.getProtocolId() != 0 || replyHeader.getLength() < 2)
            {
                closeConnection();
                status_ = ERROR_FRAME;
                return null;
            }
            // The header length minus the unit id byte is the PDU size; the check above guarantees
            // at least one byte.
            byte[] replyPdu = new byte[replyHeader.getLength() - 1];
            if (!receive(replyPdu)) { return null; }
            return replyPdu;
        }

        // Fills buf from the connection; false (status set, connection closed) on timeout or end of stream.
        private bool receive(byte[] buf)
        {
            // Loops because a read may return fewer bytes than asked; a 0 return or an
            // IOException, which includes a read timeout, ends with ERROR_TIMEOUT and a closed
            // connection.
            int count = 0;
            while (count < buf.Length)
            {
                int n;
                try
                {
                    n = stream_.Read(buf, count, buf.Length - count);
                }
                catch (System.IO.IOException)
                {
                    n = 0;
                }
                if (n <= 0)
                {
                    closeConnection();
                    status_ = ERROR_TIMEOUT;
                    return false;
                }
                count += n;
            }
            return true;
        }

        protected override void closeConnection()
        {
            if (client_ != null)
            {
                // Both fields are cleared so the next exchange connects again.
                client_.Close();
                client_ = null;
                stream_ = null;
            }
        }
    }
}
