/*
 * Defines the Modbus codes and a set of typed views over raw PDU byte arrays, one class per
 * request (Indication) and reply (Response) kind. Each view keeps a reference to the caller's
 * array, with the function code at byte 0 and other fields at fixed offsets after it. A caller
 * builds a frame by wrapping a buffer and calling setters, or decodes one by wrapping received
 * bytes and calling getters. Sixteen-bit fields go high byte first through mergeHiLo, msb and lsb.
 * The caller must size each array for every offset it touches, since an index past the end throws
 * IndexOutOfRangeException.
 */
using System;
using System.Collections.Generic;

namespace ModbusLib
{
    public class ModbusBase
    {
        /// <summary>
        /// Holder for identification strings; every field starts as an empty string, not null.
        /// </summary>
        public class DeviceDescription
        {
            public String vendorName;
            public String productCode;
            public String revision;
            public DeviceDescription()
            {
                vendorName  = "";
                productCode = "";
                revision    = "";
            }
        }

        /// <summary>
        /// The low bits name the basic, regular or extended level; the 0x80 bit adds individual
        /// access to stream access.
        /// </summary>
        public enum ConformityLevel : byte
        {
	        BASIC_STREAM_ONLY	= 0x01,	// Identification of a basic device
	        REGULAR_STREAM_ONLY	= 0x02,	// Identification of a regular device
	        EXTENDED_STREAM_ONLY= 0x03,	// Identification of an extended device
	        BASIC				= 0x81,	// Identification of a basic device; stream access and individual  access
	        REGULAR				= 0x82,	// Identification of a regular device; stream access and individual access
	        EXTENDED			= 0x83	// Identification of an extended device; stream access and individual access
        }

        /// <summary>
        /// Values 1–3 ask for a stream at one level and 4 asks for a single object; the request's
        /// setDeviceIdCode writes one of these to byte 2.
        /// </summary>
        public enum AccessType : byte
        {
	        BASIC_STREAM		= 0x01,		// Request to get the basic device identification (stream access)
	        REGULAR_STREAM		= 0x02,		// Request to get the regular device identification (stream access)
	        EXTENDED_STREAM		= 0x03,		// Request to get the extended device identification (stream access)
	        SINGLE				= 0x04,		// Request to get one specific identification object (individual access)
        }

        /// <summary>
        /// Exception replies store these as one byte in ResponseException.setExceptionCode, so only
        /// values up to 0xFF fit even though the enum is int.
        /// </summary>
        public enum ExceptCode : int     // DIAG field
        {
	        OK					= 0x00,	// normal response
	        ILLEGAL_FUNCTION	= 0x01,	// function code received in query is not recognized or allowed by slave	
	        ILLEGAL_DATA_ADDRESS= 0x02,	// data address of some or all the required entities are not allowed or do not exist in slave
	        ILLEGAL_DATA_VALUE	= 0x03,	// value is not accepted by slave
	        SLAVE_DEVICE_FAILURE= 0x04,	// unrecoverable error occurred while slave was attempting to perform requested action
	        ACKNOWLEDGE			= 0x05,	// slave has accepted request and is processing it, but a long duration of time will be required to do so
	        SLAVE_DEVICE_BUSY	= 0x06,	// slave is processing a long program command; master should retransmit message later when slave is free
	        NEGATIV_ACKNOWLEDGE	= 0x07,
	        MEMORY_PARITY_ERROR	= 0x08,	// slave attempted to read extended memory, but detected a parity error in the memory
        }

        /// <summary>
        /// getFunctionCode casts byte 0 without checking, so an unlisted code still yields an enum
        /// value that matches none of these names.
        /// </summary>
        public enum FunctionCode : byte
        {
	        READ_HOLDING_REGISTERS				= 0x03,
	        PRESET_SINGLE_HOLDING_REGISTER		= 0x06,
	        PRESET_MULTIPLE_HOLDING_REGISTERS	= 0x10,

	        READ_WRITE_REGISTERS			    = 0x17,

	        FETCH_COMM_EVENT_COUNTER			= 0x0B,

	        READ_DEVICE_IDENTIFICATION			= 0x2B
        }

        /// <summary>
        /// Register count reported by ModbusInterface.getNumberOfHoldingregisters: 0x80, that is
        /// 128.
        /// </summary>
        public const uint HOLDING_REGISTER_NO = 0x80;

        /// <summary>
        /// Joins two bytes into a big-endian word: hi 0x12 and lo 0x34 give (0x12 &lt;&lt; 8) |
        /// 0x34 = 0x1234; every getter passes the lower offset as hi.
        /// </summary>
        public static UInt16 mergeHiLo(byte hi, byte lo)
        {
            UInt16 hiW = hi;
            UInt16 loW = lo;
            return (UInt16)((hiW << 8) | loW);
        }

        /// <summary>
        /// msb and lsb split a word the other way: 0x1234 gives msb 0x12 and lsb 0x34, so
        /// mergeHiLo(msb(w), lsb(w)) returns w.
        /// </summary>
        public static byte msb(UInt16 w)
        {
            return (byte)((w >> 8) & 0xFF);
        }

        public static byte lsb(UInt16 w)
        {
            return (byte)(w & 0xFF);
        }

        /// <summary>
        /// Base of the request views: holds the PDU array by reference and exposes byte 0 as the
        /// function code; subclasses read their fields from byte 1 on.
        /// </summary>
        public class IndicationUniversel
        {
            protected byte[] data_;

            public IndicationUniversel(byte[] data)
            {
                data_ = data;
            }

            public FunctionCode getFunctionCode()
            {
                return (FunctionCode)data_[0];
            }

            public void setFunctionCode(FunctionCode code)
            {
                data_[0] = (byte)code;
            }
        }

        /// <summary>
        /// Request layout: byte 0 function code, 1–2 start address, 3–4 register count, 5 byte
        /// count, then the register values.
        /// </summary>
        public class IndicationPresetMultipleRegisters : IndicationUniversel
        {
            public IndicationPresetMultipleRegisters(byte[] data) : base(data) 
            { }
            public UInt16 getRegisterAddress()
            {
                return ModbusBase.mergeHiLo(data_[1], data_[2]);
            }

            public UInt16 getNoOfRegisters()
            {
                return ModbusBase.mergeHiLo(data_[3], data_[4]);
            }

            public byte getByteCount()
            {
                return data_[5];
            }

            /// <summary>
            /// First value byte, right after the six header bytes; with 2 registers and byte count
            /// 4, the values fill bytes 6–9.
            /// </summary>
            public int getDataIndex()
            {
                return 6;
            }

            public void setRegisterAddress(UInt16 address)
            {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

            public void setNoOfRegisters(UInt16 noOfRegisters)
            {
                data_[3] = ModbusBase.msb(noOfRegisters);
                data_[4] = ModbusBase.lsb(noOfRegisters);
            }

            public void setByteCount(byte byteCount)
            {
                data_[5] = byteCount;
            }
        }

        /// <summary>
        /// This request carries only the function code, so the base class covers it.
        /// </summary>
        public class IndicationFetchCommEventCounter : IndicationUniversel
        {
            public IndicationFetchCommEventCounter(byte[] data) : base(data)
            { }
        }

        /// <summary>
        /// Request layout: byte 0 function code, 1–2 register address, 3–4 the value to write.
        /// </summary>
        public class IndicationPresetSingleRegister : IndicationUniversel
        {
            public IndicationPresetSingleRegister(byte[] data) : base(data) { }

            public UInt16 getRegisterAddress()
            {
                return ModbusBase.mergeHiLo(data_[1], data_[2]);
            }

            public UInt16 getPresetData()
            {
                return ModbusBase.mergeHiLo(data_[3], data_[4]);
            }

            /// <summary>
            /// Points at the same two bytes getPresetData merges, so a caller can copy the raw
            /// value bytes instead of the word.
            /// </summary>
            public int getDataIndex()
            {
                return 3;
            }

            public void setRegisterAddress(UInt16 address)
            {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

            public void setPresetData(UInt16 data)
            {
                data_[3] = ModbusBase.msb(data);
                data_[4] = ModbusBase.lsb(data);
            }
        }

        /// <summary>
        /// Request layout: byte 0 function code, 1–2 first register address, 3–4 number of
        /// registers to read; no data part follows.
        /// </summary>
        public class IndicationReadHoldingRegisters : IndicationUniversel
        {
            public IndicationReadHoldingRegisters(byte[] data) : base(data) { }

            public UInt16 getRegisterAddress()
            {
                return ModbusBase.mergeHiLo(data_[1], data_[2]);
            }

            public UInt16 getNoOfRegisters()
            {
                return ModbusBase.mergeHiLo(data_[3], data_[4]);
            }

            public void setRegisterAddress(UInt16 address)
            {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

            public void setNoOfRegisters(UInt16 noOfRegisters)
            {
                data_[3] = ModbusBase.msb(noOfRegisters);
                data_[4] = ModbusBase.lsb(noOfRegisters);
            }
        }

        /// <summary>
        /// Combined request: read address at 1–2, read count at 3–4, write address at 5–6, write
        /// count at 7–8, write byte count at 9 and write values from byte 10.
        /// </summary>
        public class IndicationReadWriteHoldingRegisters : IndicationUniversel
        {
            public IndicationReadWriteHoldingRegisters(byte[] data) : base(data) { }

            public UInt16 getReadRegisterAddress()
            {
                return ModbusBase.mergeHiLo(data_[1], data_[2]);
            }

            public UInt16 getNoOfReadRegisters()
            {
                return ModbusBase.mergeHiLo(data_[3], data_[4]);
            }

            public UInt16 getWriteRegisterAddress() {
                return ModbusBase.mergeHiLo(data_[5], data_[6]);
            }

            public UInt16 getNoOfWriteRegisters()
            {
                return ModbusBase.mergeHiLo(data_[7], data_[8]);
            }

            public byte getWriteByteCount() {
                return data_[9];
            }

            public int getWriteDataIndex() {
                return 10;
            }

            public void setReadRegisterAddress(UInt16 address) {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

            public void setNoOfReadRegisters(UInt16 noOfRegisters) {
                data_[3] = ModbusBase.msb(noOfRegisters);
                data_[4] = ModbusBase.lsb(noOfRegisters);
            }

            public void setWriteRegisterAddress(UInt16 address) {
                data_[5] = ModbusBase.msb(address);
                data_[6] = ModbusBase.lsb(address);
            }

            public void setNoOfWriteRegisters(UInt16 noOfRegisters) {
                data_[7] = ModbusBase.msb(noOfRegisters);
                data_[8] = ModbusBase.lsb(noOfRegisters);
            }

            public void setWriteByteCount(byte byteCount) {
                data_[9] = byteCount;
            }
        }
        /// <summary>
        /// Request layout: byte 1 MEI type, byte 2 access type, byte 3 object id.
        /// </summary>
        public class IndicationReadDeviceIdentification : IndicationUniversel
        {
            public IndicationReadDeviceIdentification(byte[] data) : base(data) { }


            public byte getMei()
            {
                return data_[1];
            }

            public byte getDeviceIdCode()
            {
                return data_[2];
            }

            public byte getObjectId()
            {
                return data_[3];
            }

            public void setMei(byte mei)
            {
                data_[1] = mei;
            }

            /// <summary>
            /// Takes an AccessType, while getDeviceIdCode returns the raw byte, so comparing the
            /// two needs a cast.
            /// </summary>
            public void setDeviceIdCode(AccessType code)
            {
                data_[2] = (byte)code;
            }

            public void setObjectId(byte id)
            {
                data_[3] = id;
            }
        }
        /// <summary>
        /// Base of the reply views, mirroring IndicationUniversel: byte 0 is the function code and
        /// subclasses write fields from byte 1.
        /// </summary>
        public class ResponseUniversel
        {
            protected byte[] data_;

            public ResponseUniversel(byte[] data)
            {
                data_ = data;
            }

            public void setFunctionCode(FunctionCode code)
            {
                data_[0] = (byte)code;
            }

            public FunctionCode getFunctionCode()
            {
                return (FunctionCode)data_[0];
            }
        }

        /// <summary>
        /// The reply echoes the start address at 1–2 and the count at 3–4, the same offsets as the
        /// request, with no byte count or data after them.
        /// </summary>
        public class ResponsePresetMultipleRegisters : ResponseUniversel
        {
	        public ResponsePresetMultipleRegisters(byte[] data) : base(data) {}

            public void setRegisterAddress(UInt16 address)
            {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

            public void setNoOfRegisters(UInt16 noOfRegisters)
            {
                data_[3] = ModbusBase.msb(noOfRegisters);
                data_[4] = ModbusBase.lsb(noOfRegisters);
            }


        }

        /// <summary>
        /// Reply layout: status word at bytes 1–2 and event count at 3–4.
        /// </summary>
        public class ResponseFetchCommEventCounter : ResponseUniversel
        {
	        public ResponseFetchCommEventCounter(byte[] data) : base (data) {}

            public void setStatus(UInt16 status)
            {
                data_[1] = ModbusBase.msb(status);
                data_[2] = ModbusBase.lsb(status);
            }

            public void setEventCount(UInt16 eventCount)
            {
                data_[3] = ModbusBase.msb(eventCount);
                data_[4] = ModbusBase.lsb(eventCount);
            }

            public UInt16 getStatus()
            {
                return ModbusBase.mergeHiLo(data_[1], data_[2]);
            }

            public UInt16 getEventCount()
            {
                return ModbusBase.mergeHiLo(data_[3], data_[4]);
            }

            /// <summary>
            /// Returns 1, where the status word begins, so copying four bytes from here gives
            /// status high, status low, count high, count low.
            /// </summary>
            public int getDataIndex()
            {
                return 1;
            }
        }

        /// <summary>
        /// The reply echoes the address at 1–2 and the written value at 3–4, the same layout as the
        /// request.
        /// </summary>
        public class ResponsePresetSingleRegister : ResponseUniversel
        {
	        public ResponsePresetSingleRegister(byte[] data) : base(data) {}

	        public void setRegisterAddress(UInt16 address)
            {
                data_[1] = ModbusBase.msb(address);
                data_[2] = ModbusBase.lsb(address);
            }

        public void setPresetData(UInt16 presetData)
            {
                data_[3] = ModbusBase.msb(presetData);
                data_[4] = ModbusBase.lsb(presetData);
            }
        }

        /// <summary>
        /// Reply layout: byte 1 holds the byte count, two per register, and the register values
        /// start at byte 2.
        /// </summary>
        public class ResponseReadHoldingRegisters : ResponseUniversel
        {
	        public ResponseReadHoldingRegisters(byte[] data) : base(data) {}

	        public void setByteCount(byte noOfBytes)
            {
                data_[1] = noOfBytes;
            }

	        public int getDataIndex()
            {
		        return 2;
	        }
        }

        /// <summary>
        /// Same layout as ResponseReadHoldingRegisters: read byte count at 1 and read values from
        /// byte 2.
        /// </summary>
        public class ResponseReadWriteHoldingRegisters : ResponseUniversel
        {
            public ResponseReadWriteHoldingRegisters(byte[] data) : base(data) { }

            public void setReadByteCount(byte noOfBytes)
            {
                data_[1] = noOfBytes;
            }

            public int getReadDataIndex()
            {
                return 2;
            }
        }
        /// <summary>
        /// Reply layout: MEI at 1, access type at 2, conformity level at 3, more-follows flag at 4,
        /// next object id at 5, object count at 6, then from byte 7 each object as id, length and
        /// its bytes.
        /// </summary>
        public class ResponseReadDeviceIdentification : ResponseUniversel
        {
            public ResponseReadDeviceIdentification(byte[] data) : base (data) { }

            public void setMei(byte mei)
            {
                 data_[1] = mei;
            }

            public void setDeviceIdCode(byte code)
            {
                 data_[2] = code;
            }

            public void setConformityLevel(byte level)
            {
                data_[3] = level;
            }

            public  void setMoreFollows(bool yes)
            {
                // Writes 0xFF for true; getMoreFollows treats any non-zero byte as true.
                data_[4] = (byte)((yes) ? 0xFF : 0x00);
            }

            public void setNextObjectId(byte id)
            {
                data_[5] = id;
            }

            public void setNumberOfObjects(byte number)
            {
                data_[6] = number;
            }


            /// <summary>
            /// position is an offset into the object list counted from byte 7, not an array index,
            /// and the return value is the offset for the next object. Example: position 0, id 1,
            /// length 5 writes the id at 7, the length at 8, the text at 9–13 and returns 7, so the
            /// next object starts at byte 14. setNumberOfObjects must match the number of objects
            /// written for getObjects to read them back.
            /// </summary>
            public byte setObject(byte position, byte id, byte length, byte[] data)
            {
                data_[7 + position] = id;
                data_[8 + position] = length;
                for (int i = 0; i < length; i++) {
                    data_[9 + position + i] = data[i];
                }
                return (byte)(position + 2 + length);
            }

            public byte getMei()
            {
                return data_[1];
            }

            public AccessType getDeviceIdCode()
            {
                return (AccessType)data_[2];
            }

            public ConformityLevel getConformityLevel()
            {
                return (ConformityLevel)data_[3];
            }

            public bool getMoreFollows()
            {
                if (data_[4] != 0)
                    return true;
                else
                    return false;
            }

            public byte getNextObjectId()
            {
                return data_[5];
            }

            public byte getNumberOfObjects()
            {
                return data_[6];
            }

            /// <summary>
            /// Decodes the list setObject writes: from byte 7, for each of the byte-6 count it
            /// reads an id, a length and that many bytes, each turned into the char of the same
            /// code value, so 0x41 gives 'A'. It returns null instead of a partial table when a
            /// read runs past the array or an id repeats, since Dictionary.Add throws on a
            /// duplicate key.
            /// </summary>
            public Dictionary<int, String> getObjects()
            {
                Dictionary<int, String> objectTable = new Dictionary<int, string>();
                try
                {
                    int index = 7;
                    for (int i = 0; i < getNumberOfObjects(); i++)
                    {
                        String str = "";
                        byte objectId = data_[index++];
                        byte length = data_[index++];
                        for (int j = 0; j < length; j++)
                        {
                            str = str + (char)data_[index++];
                        }
                        objectTable.Add(objectId, str);
                    }
                }
                catch
                {
                    objectTable = null;
                }
                return objectTable;
            }
        }

        public class ResponseException : ResponseUniversel
        {
	        public ResponseException(byte[] data) : base(data) {}

	        /// <summary>
	        /// Sets the top bit of the function code already in byte 0 and puts the code in byte 1,
	        /// so setFunctionCode must come first: a read's 0x03 becomes 0x83, and a later
	        /// setFunctionCode would clear that bit.
	        /// </summary>
	        public void setExceptionCode(ExceptCode code)
            {
                data_[0] |= 0x80;
                data_[1] = (byte)code;
            }
        }
    }
}
