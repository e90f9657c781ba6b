/*
 * Reads and writes the seven-byte Modbus TCP MBAP header fields directly in a caller's buffer,
 * high byte first: transaction id at bytes 0–1, protocol id at 2–3, length at 4–5 and unit
 * identifier at byte 6.
 */
using System;

namespace ModbusLib
{
    class MbapHeader
    {
        /// <summary>
        /// Holds the caller's array, not a copy, so every setter changes that buffer; it must be at
        /// least seven bytes long.
        /// </summary>
        private byte[] data_;

        public MbapHeader(byte[] buf)
        {
            data_ = buf;
        }

        public UInt16 getTransactionId()
        {
            return ModbusBase.mergeHiLo(data_[0], data_[1]);
        }

        public UInt16 getProtocolId()
        {
            return ModbusBase.mergeHiLo(data_[2], data_[3]);
        }

        public UInt16 getLength()
        {
            return ModbusBase.mergeHiLo(data_[4], data_[5]);
        }

        public byte getUnitIdentifier()
        {
            return data_[6];
        }

        public void setTransactionId(UInt16 id)
        {
            data_[0] = ModbusBase.msb(id);
            data_[1] = ModbusBase.lsb(id);
        }

        public void setProtocolId(UInt16 id)
        {
            data_[2] = ModbusBase.msb(id);
            data_[3] = ModbusBase.lsb(id);
        }

        public void setLength(UInt16 byteCount)
        {
            data_[4] = ModbusBase.msb(byteCount);
            data_[5] = ModbusBase.lsb(byteCount);
        }

        public void setUnitIdentifier(byte address)
        {
            data_[6] = address;
        }
    }
}
