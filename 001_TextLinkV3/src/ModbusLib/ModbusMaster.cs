/*
 * Each call builds one Modbus request PDU in a fresh 263-byte buffer using ModbusBase's indication
 * helpers. It passes the buffer and its length to the front end's transfer, then unpacks the reply
 * into the caller's read buffer or into a new device description. True means failure; the reason
 * is in the front end's status, set either by transfer or by frameError when a reply is too short.
 * The stored description is replaced only after a successful identification read, so
 * getDeviceDescription otherwise keeps returning the previous one, which starts out empty.
 */
using System;
using System.Collections.Generic;

namespace ModbusLib
{
    // Modbus master: builds the requests with ModbusBase's Indication classes, reads the replies with its Response classes.
    public class ModbusMaster
    {
        /// <summary>
        /// MEI type written into the identification request.
        /// </summary>
        private const byte MEI_READ_DEVICE_IDENTIFICATION = 0x0E;

        private ModbusMasterFrontEnd frontEnd_;
        /// <summary>
        /// Replaced as a whole on each successful identification read, so a caller holding the old
        /// object keeps the old values.
        /// </summary>
        private ModbusBase.DeviceDescription deviceDescription_ = new ModbusBase.DeviceDescription();

        public ModbusMaster(ModbusMasterFrontEnd frontEnd)
        {
            frontEnd_ = frontEnd;
        }

        public ModbusBase.DeviceDescription getDeviceDescription()
        {
            return deviceDescription_;
        }

        // Returns true when the exchange failed (frontEnd.getStatus() tells why).
        public bool send(ModbusBase.FunctionCode code, UInt16 readAddress, byte readByteCount, byte[] readBuf,
                         UInt16 writeAddress, byte writeByteCount, byte[] writeBuf)
        {
            // 7 + 2 * 128 = 263 bytes; the helpers write into it in place, only the first length
            // bytes are sent, and unwritten bytes stay zero.
            byte[] request = new byte[7 + 2 * 128];
            int length;
            UInt16 registers;
            switch (code)
            {
                case ModbusBase.FunctionCode.READ_HOLDING_REGISTERS:
                    ModbusBase.IndicationReadHoldingRegisters read = new ModbusBase.IndicationReadHoldingRegisters(request);
                    read.setFunctionCode(code);
                    read.setRegisterAddress(readAddress);
                    // Bytes are rounded up to whole 16-bit registers, e.g. 5 bytes gives (5 + 1) /
                    // 2 = 3 registers.
                    read.setNoOfRegisters((UInt16)((readByteCount + 1) / 2));
                    // Function code, 2-byte address and 2-byte register count make 5 bytes.
                    length = 5;
                    break;
                case ModbusBase.FunctionCode.PRESET_MULTIPLE_HOLDING_REGISTERS:
                    ModbusBase.IndicationPresetMultipleRegisters write = new ModbusBase.IndicationPresetMultipleRegisters(request);
                    // Rounded up as for reads: 3 bytes give 2 registers and a byte count of 4, and
                    // the fourth data byte stays zero from the new buffer.
                    registers = (UInt16)((writeByteCount + 1) / 2);
                    write.setFunctionCode(code);
                    write.setRegisterAddress(writeAddress);
                    write.setNoOfRegisters(registers);
                    write.setByteCount((byte)(registers * 2));
                    Array.Copy(writeBuf, 0, request, write.getDataIndex(), writeByteCount);
                    // The request ends after the padded data, at the data index plus 2 bytes per
                    // register.
                    length = write.getDataIndex() + registers * 2;
                    break;
                case ModbusBase.FunctionCode.PRESET_SINGLE_HOLDING_REGISTER:
                    ModbusBase.IndicationPresetSingleRegister single = new ModbusBase.IndicationPresetSingleRegister(request);
                    single.setFunctionCode(code);
                    single.setRegisterAddress(writeAddress);
                    // Only the first one or two bytes of writeBuf are used; a single byte is
                    // merged with a zero second byte.
                    single.setPresetData(ModbusBase.mergeHiLo(writeBuf[0], (writeByteCount > 1) ? writeBuf[1] : (byte)0));
                    length = 5;
                    break;
                case ModbusBase.FunctionCode.FETCH_COMM_EVENT_COUNTER:
                    new ModbusBase.IndicationFetchCommEventCounter(request).setFunctionCode(code);
                    // The request is the function code alone.
                    length = 1;
                    break;
                case ModbusBase.FunctionCode.READ_DEVICE_IDENTIFICATION:
                    ModbusBase.IndicationReadDeviceIdentification ident = new ModbusBase.IndicationReadDeviceIdentification(request);
                    ident.setFunctionCode(code);
                    ident.setMei(MEI_READ_DEVICE_IDENTIFICATION);
                    ident.setDeviceIdCode(ModbusBase.AccessType.BASIC_STREAM);
                    ident.setObjectId(0);
                    // Function code, MEI type, device id code and object id make 4 bytes.
                    length = 4;
                    break;
                default:
                    // An unsupported code fails without calling the front end, so its status is
                    // left unchanged.
                    return true;
            }

            // transfer sets the status; null covers no connection, timeout, an exception reply and
            // a wrong function code.
            byte[] reply = frontEnd_.transfer(request, length);
            if (reply == null)
            {
                return true;
            }

            switch (code)
            {
                case ModbusBase.FunctionCode.READ_HOLDING_REGISTERS:
                    ModbusBase.ResponseReadHoldingRegisters readReply = new ModbusBase.ResponseReadHoldingRegisters(reply);
                    // Checked against the caller's byte count so the copy stays inside the reply;
                    // for an odd count the padding byte is not copied.
                    if (reply.Length < readReply.getDataIndex() + readByteCount) { return frameError(); }
                    Array.Copy(reply, readReply.getDataIndex(), readBuf, 0, readByteCount);
                    break;
                case ModbusBase.FunctionCode.FETCH_COMM_EVENT_COUNTER:
                    ModbusBase.ResponseFetchCommEventCounter counterReply = new ModbusBase.ResponseFetchCommEventCounter(reply);
                    if (reply.Length < counterReply.getDataIndex() + 4) { return frameError(); }
                    // Copies at most four bytes after the data index, fewer when readBuf is
                    // shorter.
                    Array.Copy(reply, counterReply.getDataIndex(), readBuf, 0, Math.Min(4, readBuf.Length));
                    break;
                case ModbusBase.FunctionCode.READ_DEVICE_IDENTIFICATION:
                    Dictionary<int, String> objects = new ModbusBase.ResponseReadDeviceIdentification(reply).getObjects();
                    // A reply whose objects can't be read counts as a frame error and leaves the
                    // old description in place.
                    if (objects == null) { return frameError(); }
                    // A fresh description, so objects missing from this reply read as empty
                    // strings rather than as values from an earlier one.
                    deviceDescription_ = new ModbusBase.DeviceDescription();
                    String value;
                    // Object ids 0, 1 and 2 fill vendor name, product code and revision.
                    deviceDescription_.vendorName  = objects.TryGetValue(0, out value) ? value : "";
                    deviceDescription_.productCode = objects.TryGetValue(1, out value) ? value : "";
                    deviceDescription_.revision    = objects.TryGetValue(2, out value) ? value : "";
                    break;
                default:
                    // Write replies are not parsed further; they only have to be at least 5 bytes.
                    if (reply.Length < 5) { return frameError(); }
                    break;
            }
            return false;
        }

        /// <summary>
        /// Sets ERROR_FRAME and returns true, so a caller can fail with a single return
        /// frameError().
        /// </summary>
        private bool frameError()
        {
            frontEnd_.setStatus(ModbusMasterFrontEnd.ERROR_FRAME);
            return true;
        }
    }
}
