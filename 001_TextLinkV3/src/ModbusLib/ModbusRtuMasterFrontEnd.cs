/*
 * Wraps each PDU in an RTU frame of slave address, PDU and CRC (low byte first), opening the
 * serial port on first use and writing the frame. The reply length is not known in advance:
 * exchange reads the first bytes, derives the total from the function code, and has receive fill
 * the list up to each needed count under one shared deadline. The reply must carry this slave's
 * address and a matching CRC; it is returned without address and CRC. Any failure returns null
 * with status_ set, and the base class's transfer passes that on.
 */
using System;
using System.Collections.Generic;
using System.IO.Ports;

namespace ModbusLib
{
    // Modbus RTU over a serial port: slave address, PDU, CRC-16 low byte first.
    public class ModbusRtuMasterFrontEnd : ModbusMasterFrontEnd
    {
        private byte slaveAddress_;
        private SerialPort port_;

        public ModbusRtuMasterFrontEnd(byte slaveAddress, string portName, int baudRate, byte byteSize, Parity parity, StopBits stopBits)
        {
            slaveAddress_ = slaveAddress;
            port_ = new SerialPort(portName, baudRate, parity, byteSize, stopBits);
            // Starting values only; receive overwrites ReadTimeout with the time left before each
            // read.
            port_.ReadTimeout = TIMEOUT_MS;
            port_.WriteTimeout = TIMEOUT_MS;
        }

        /// <summary>
        /// CRC-16 with start value 0xFFFF and reflected polynomial 0xA001, taken over the first
        /// length bytes.
        /// </summary>
        private static UInt16 crc16(byte[] buf, int length)
        {
            UInt16 crc = 0xFFFF;
            for (int i = 0; i < length; i++)
            {
                crc ^= buf[i];
                for (int bit = 0; bit < 8; bit++)
                {
                    // Shifts toward the low bit and XORs the polynomial whenever the bit shifted
                    // out was 1.
                    crc = (UInt16)(((crc & 1) != 0) ? ((crc >> 1) ^ 0xA001) : (crc >> 1));
                }
            }
            return crc;
        }

        protected override byte[] exchange(byte[] pdu, int length)
        {
            // The port is opened on first use and stays open between exchanges until
            // closeConnection.
            if (!port_.IsOpen)
            {
                try
                {
                    port_.Open();
                }
                catch
                {
                    status_ = ERROR_NO_CONNECTION;
                    return null;
                }
            }

            // Address, PDU and 2 CRC bytes, e.g. a 5-byte read request gives an 8-byte frame.
            byte[] frame = new byte[length + 3];
            frame[0] = slaveAddress_;
            Array.Copy(pdu, 0, frame, 1, length);
            // The CRC covers the address and the PDU.
            UInt16 crc = crc16(frame, length + 1);
            frame[length + 1] = ModbusBase.lsb(crc);
            frame[length + 2] = ModbusBase.msb(crc);
            // Drops leftover input from an earlier exchange so it is not read as the start of this
            // reply.
            port_.DiscardInBuffer();
            port_.Write(frame, 0, frame.Length);

            List<byte> reply = new List<byte>();
            // One deadline for the whole reply, so a slowly arriving reply can't stretch the wait
            // past TIMEOUT_MS.
            DateTime deadline = DateTime.Now.AddMilliseconds(TIMEOUT_MS);
            // Address and function code are enough to choose the frame length.
            if (!receive(reply, 2, deadline)) { return null; }
            int total;
            if ((reply[1] & 0x80) != 0)
            {
                // Exception reply: address, function | 0x80, exception code and 2 CRC bytes make
                // 5.
                total = 5;
            }
            else if (reply[1] == (byte)ModbusBase.FunctionCode.READ_HOLDING_REGISTERS)
            {
                if (!receive(reply, 3, deadline)) { return null; }
                // The byte count at index 2 gives the length: address, function, count, data and
                // CRC, so a count of 6 gives 11 bytes.
                total = 5 + reply[2];
            }
            else if (reply[1] == (byte)ModbusBase.FunctionCode.READ_DEVICE_IDENTIFICATION)
            {
                // address, function, MEI, code, conformity, more follows, next id, number of objects, objects (id, length, data)
                if (!receive(reply, 8, deadline)) { return null; }
                total = 8;
                // reply[7] is the object count; each pass waits for an object's id and length
                // bytes, then skips id, length and data, e.g. a 4-byte object at offset 8 moves
                // total to 14.
                for (int i = 0; i < reply[7]; i++)
                {
                    if (!receive(reply, total + 2, deadline)) { return null; }
                    total += 2 + reply[total + 1];
                }
                // The two CRC bytes after the last object.
                total += 2;
            }
            else
            {
                // Other replies are taken as address, 5 PDU bytes and CRC, e.g. a write echo of
                // function, address and value.
                total = 8;
            }
            if (!receive(reply, total, deadline)) { return null; }

            byte[] buf = reply.ToArray();
            // Recomputed over everything except the received CRC.
            crc = crc16(buf, total - 2);
            if (buf[0] != slaveAddress_ || buf[total - 2] != ModbusBase.lsb(crc) || buf[total - 1] != ModbusBase.msb(crc))
            {
                status_ = ERROR_FRAME;
                return null;
            }
            // Removes the address byte and the 2 CRC bytes.
            byte[] replyPdu = new byte[total - 3];
            Array.Copy(buf, 1, replyPdu, 0, replyPdu.Length);
            return replyPdu;
        }

        // Reads until reply holds count bytes; false (status set) when the deadline passes first.
        private bool receive(List<byte> reply, int count, DateTime deadline)
        {
            // Each read asks only for the bytes still missing, so the list never grows past count.
            byte[] chunk = new byte[256];
            while (reply.Count < count)
            {
                int left = (int)(deadline - DateTime.Now).TotalMilliseconds;
                int n = 0;
                if (left > 0)
                {
                    // Each read waits only for the time left before the deadline.
                    port_.ReadTimeout = left;
                    try
                    {
                        n = port_.Read(chunk, 0, Math.Min(chunk.Length, count - reply.Count));
                    }
                    catch (TimeoutException)
                    {
                        n = 0;
                    }
                }
                if (n <= 0)
                {
                    status_ = ERROR_TIMEOUT;
                    return false;
                }
                for (int i = 0; i < n; i++) { reply.Add(chunk[i]); }
            }
            return true;
        }

        protected override void closeConnection()
        {
            // Close errors are ignored; port_ stays in place, so the next exchange opens it again.
            if (port_ != null && port_.IsOpen)
            {
                try { port_.Close(); } catch { }
            }
        }
    }
}
