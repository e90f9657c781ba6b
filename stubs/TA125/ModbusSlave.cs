// TA125 stand-in: the Modbus slave of the TI125, shared by the Modbus TCP and the Modbus RTU side. It keeps
// 128 holding registers; text written from register 1 on goes to the display (register 0 with its high bit set
// is page mode instead: register 1 holds the page to show).
using System;
using System.Text;
using ModbusLib;

namespace TA125
{
    public class ModbusSlave
    {
        private const byte MEI_READ_DEVICE_IDENTIFICATION = 0x0E;

        private readonly object lock_ = new object();
        private readonly byte[] registers = new byte[2 * ModbusBase.HOLDING_REGISTER_NO];
        private readonly Display display;
        private readonly string[] identification;
        private UInt16 writes;

        public ModbusSlave(Display display, int type)
        {
            this.display = display;
            identification = new[] { "TA125 stand-in", "TI125.STUB." + type, "1.0" };
        }

        // Answers a request PDU (function code first) with the reply PDU.
        public byte[] Process(byte[] pdu, int length)
        {
            lock (lock_)
            {
                byte[] reply = new byte[256];
                ModbusBase.ExceptCode error = ModbusBase.ExceptCode.ILLEGAL_DATA_VALUE;
                int replyLength = 0;
                switch ((ModbusBase.FunctionCode)pdu[0])
                {
                    case ModbusBase.FunctionCode.READ_HOLDING_REGISTERS:
                        if (length < 5) break;
                        ModbusBase.IndicationReadHoldingRegisters read = new ModbusBase.IndicationReadHoldingRegisters(pdu);
                        int count = read.getNoOfRegisters();
                        if (count < 1 || count > 125) break;
                        if (!InRange(read.getRegisterAddress(), count, ref error)) break;
                        ModbusBase.ResponseReadHoldingRegisters readReply = new ModbusBase.ResponseReadHoldingRegisters(reply);
                        readReply.setFunctionCode(read.getFunctionCode());
                        readReply.setByteCount((byte)(2 * count));
                        Array.Copy(registers, 2 * read.getRegisterAddress(), reply, readReply.getDataIndex(), 2 * count);
                        replyLength = readReply.getDataIndex() + 2 * count;
                        break;
                    case ModbusBase.FunctionCode.PRESET_SINGLE_HOLDING_REGISTER:
                        if (length < 5) break;
                        ModbusBase.IndicationPresetSingleRegister single = new ModbusBase.IndicationPresetSingleRegister(pdu);
                        if (!InRange(single.getRegisterAddress(), 1, ref error)) break;
                        Array.Copy(pdu, single.getDataIndex(), registers, 2 * single.getRegisterAddress(), 2);
                        Array.Copy(pdu, reply, 5);
                        replyLength = 5;
                        Written(single.getRegisterAddress(), 1);
                        break;
                    case ModbusBase.FunctionCode.PRESET_MULTIPLE_HOLDING_REGISTERS:
                        if (length < 6) break;
                        ModbusBase.IndicationPresetMultipleRegisters write = new ModbusBase.IndicationPresetMultipleRegisters(pdu);
                        int number = write.getNoOfRegisters();
                        if (number < 1 || write.getByteCount() != 2 * number || length < write.getDataIndex() + 2 * number) break;
                        if (!InRange(write.getRegisterAddress(), number, ref error)) break;
                        Array.Copy(pdu, write.getDataIndex(), registers, 2 * write.getRegisterAddress(), 2 * number);
                        ModbusBase.ResponsePresetMultipleRegisters writeReply = new ModbusBase.ResponsePresetMultipleRegisters(reply);
                        writeReply.setFunctionCode(write.getFunctionCode());
                        writeReply.setRegisterAddress(write.getRegisterAddress());
                        writeReply.setNoOfRegisters((UInt16)number);
                        replyLength = 5;
                        Written(write.getRegisterAddress(), number);
                        break;
                    case ModbusBase.FunctionCode.FETCH_COMM_EVENT_COUNTER:
                        ModbusBase.ResponseFetchCommEventCounter counter = new ModbusBase.ResponseFetchCommEventCounter(reply);
                        counter.setFunctionCode(ModbusBase.FunctionCode.FETCH_COMM_EVENT_COUNTER);
                        counter.setStatus(0);   // idle
                        // The count sent here goes up only in Written, so successful reads and
                        // identification requests leave it unchanged. A Modbus device counts every
                        // successful message except exception responses, polls and this fetch
                        // itself.
                        counter.setEventCount(writes);
                        replyLength = 5;
                        break;
                    case ModbusBase.FunctionCode.READ_DEVICE_IDENTIFICATION:
                        if (length < 4) break;
                        ModbusBase.IndicationReadDeviceIdentification ident = new ModbusBase.IndicationReadDeviceIdentification(pdu);
                        if (ident.getMei() != MEI_READ_DEVICE_IDENTIFICATION) { error = ModbusBase.ExceptCode.ILLEGAL_FUNCTION; break; }
                        if (ident.getDeviceIdCode() < 1 || ident.getDeviceIdCode() > 3) break;
                        ModbusBase.ResponseReadDeviceIdentification identReply = new ModbusBase.ResponseReadDeviceIdentification(reply);
                        identReply.setFunctionCode(ident.getFunctionCode());
                        identReply.setMei(MEI_READ_DEVICE_IDENTIFICATION);
                        identReply.setDeviceIdCode(ident.getDeviceIdCode());
                        identReply.setConformityLevel((byte)ModbusBase.ConformityLevel.BASIC_STREAM_ONLY);
                        identReply.setMoreFollows(false);
                        identReply.setNextObjectId(0);
                        byte first = (ident.getObjectId() < identification.Length) ? ident.getObjectId() : (byte)0;
                        identReply.setNumberOfObjects((byte)(identification.Length - first));
                        byte position = 0;
                        for (byte id = first; id < identification.Length; id++)
                        {
                            byte[] text = Encoding.ASCII.GetBytes(identification[id]);
                            position = identReply.setObject(position, id, (byte)text.Length, text);
                        }
                        replyLength = 7 + position;
                        break;
                    default:
                        error = ModbusBase.ExceptCode.ILLEGAL_FUNCTION;
                        break;
                }
                if (replyLength == 0)
                {
                    ModbusBase.ResponseException exception = new ModbusBase.ResponseException(reply);
                    exception.setFunctionCode((ModbusBase.FunctionCode)pdu[0]);
                    exception.setExceptionCode(error);
                    replyLength = 2;
                    Console.WriteLine("TA125 Modbus exception " + error + " to function 0x" + pdu[0].ToString("X2"));
                }
                byte[] answer = new byte[replyLength];
                Array.Copy(reply, answer, replyLength);
                return answer;
            }
        }

        private static bool InRange(int address, int count, ref ModbusBase.ExceptCode error)
        {
            if (address + count <= ModbusBase.HOLDING_REGISTER_NO) return true;
            error = ModbusBase.ExceptCode.ILLEGAL_DATA_ADDRESS;
            return false;
        }

        // A write: page mode when register 0 got its high bit, else the text from register 1 on up to a zero byte.
        private void Written(int address, int count)
        {
            writes++;
            if (address == 0 && (registers[0] & 0x80) != 0)
            {
                int page = (count > 1) ? registers[3] : 0;
                Console.WriteLine("TA125 page mode (register 0 = 0x" + registers[0].ToString("X2") + registers[1].ToString("X2") +
                    "): page " + page + ", variable codes " + BitConverter.ToString(registers, 4, Math.Max(0, Math.Min(32, 2 * count - 4))));
                display.Feed("\x1B[" + page + "T");
            }
            else if (address <= 1 && address + count > 1)
            {
                StringBuilder text = new StringBuilder();
                for (int i = 2; i < 2 * (address + count) && registers[i] != 0; i++) text.Append((char)registers[i]);
                if (text.Length > 0) display.Feed(text.ToString());
            }
        }
    }
}
