/*
 * Models one typed text variable: a type, a length held within a per-type range, and, for
 * Float32Bit only, a digit count after the decimal point. The setters re-clamp each other:
 * changing Type re-applies Length and PostLength, and changing Length re-applies PostLength.
 * GetDefaultView and GetEditView render the variable at its current length. Static helpers turn a
 * variable index into a marker character and back, and map types to display names for storage.
 */
using System;
using System.Collections.Generic;

namespace TextLink_V3.Model
{
    [Serializable]
    public class MVariable
    {
        // Bestimmte Kodierungszeichen mit Platzhalter
        private const char varChar = '①';
        public enum VarType
        {
            String, Boolean, Signed8Bit, Signed16Bit, Signed32Bit, Unsigned8Bit, Unsigned16Bit, Unsigned32Bit, Float32Bit, TimeofDay, BitString
        }
        private static Dictionary<VarType, string> TypeDict = new Dictionary<VarType, string>()
            {
                {VarType.String, "String"},
                {VarType.Boolean, "Boolean"},
                {VarType.Signed8Bit, "Signed 8 Bit"},
                {VarType.Signed16Bit, "Signed 16 Bit"},
                {VarType.Signed32Bit, "Signed 32 Bit"},
                {VarType.Unsigned8Bit, "Unsigned 8 Bit"},
                {VarType.Unsigned16Bit, "Unsigned 16 Bit"},
                {VarType.Unsigned32Bit, "Unsigned 32 Bit"},
                {VarType.Float32Bit, "Float 32 Bit"},
                {VarType.TimeofDay, "Time of Day"},
                {VarType.BitString, "Bit-String"},
            };
        /// <summary>
        /// Both arrays are indexed by the VarType ordinal, so their order must follow the enum
        /// declaration; Float32Bit (ordinal 8), for example, allows lengths 3 to 12.
        /// </summary>
        private static int[] _minLength = {1, 1, 2, 2, 2, 1, 1, 1, 3, 8, 1};
        private static int[] _maxLength = {4, 1, 4, 6, 11, 3, 5, 10, 12, 8, 8};
        private VarType _type;
        private int _length;
        private int _postLenght;
        private bool _used;
        /// <summary>
        /// _type already starts as String, so the Type setter skips re-clamping here, and Length =
        /// 4 is clamped against the String range of 1 to 4.
        /// </summary>
        public MVariable()
        {
            Type = VarType.String;
            Length = 4;
            PostLength = 0;
        }
        public MVariable(VarType type, int length, int postLength, bool used)
        {
            Type = type;
            Length = length;
            PostLength = postLength;
            Used = used;
        }
        /// <summary>
        /// For String the Type setter changes nothing and _length stays 0; for any other type it
        /// clamps 0 up to MinLength, so Float32Bit gives Length 3 and PostLength 1.
        /// </summary>
        public MVariable(VarType type)
        {
            Type = type;
        }
        public bool Used
        {
            get { return _used; }
            set { _used = value; }
        }
        public bool NotUsed
        {
            get { return !_used; }
        }
        public VarType Type
        {
            get { return _type; }
            set
            {
                // Length must be re-applied before PostLength, because MaxPostLength depends on
                // the clamped Length.
                if (value != _type)
                {
                    _type = value;
                    Length = Length;
                    PostLength = PostLength;
                }
            }
        }
        public int Length
        {
            get { return _length; }
            set
            {
                if (value < MinLength)
                    _length = MinLength;
                else if (value > MaxLength)
                    _length = MaxLength;
                else
                    _length = value;
                // A shorter Length can lower MaxPostLength, so the stored post length is clamped
                // again.
                PostLength = PostLength;
            }
        }
        public int MinLength
        {
            get
            {
                return _minLength[(int)_type];
            }
        }
        public int MaxLength
        {
            get
            {
                return _maxLength[(int)_type];
            }
        }
        public int PostLength
        {
            get
            {
                if (!PostLengthUsed) return 0;
                return _postLenght;
            }
            set
            {
                // For non-float types the minimum and maximum are both 0, so any value is stored
                // as 0.
                if(value < MinPostLength)
                    _postLenght = MinPostLength;
                else if (value > MaxPostLength)
                    _postLenght = MaxPostLength;
                else
                    _postLenght = value;
            }
        }
        public int MinPostLength
        {
            get
            {
                if (!PostLengthUsed) return 0;
                return 1;
            }
        }
        public int MaxPostLength
        {
            get
            {
                if (!PostLengthUsed) return 0;
                // Two places are reserved for at least one leading digit and the decimal point;
                // Length 6 allows up to 4 digits after the point.
                return Length - 2;
            }
        }
        public bool PostLengthUsed
        {
            get { return Type == VarType.Float32Bit; }
        }
        public string GetDefaultView()
        {
            string result = "";
            switch (_type)
            {
                case VarType.String: result = result.PadRight(_length, '_'); break;
                case VarType.Boolean: result = "0"; break;
                case VarType.Signed8Bit:
                case VarType.Signed16Bit:
                case VarType.Signed32Bit:
                    // The sign takes the first position, so Length 4 renders as "-000".
                    result = "-";
                    result = result.PadRight(_length, '0');
                    break;
                case VarType.Unsigned8Bit:
                case VarType.Unsigned16Bit:
                case VarType.Unsigned32Bit: result = result.PadRight(_length, '0'); break;
                case VarType.Float32Bit:
                    // With Length 6 and PostLength 2 this pads to "000", adds ".", then pads to
                    // "000.00".
                    result = result.PadRight(_length - _postLenght - 1, '0');  // -1 für Komma
                    result = result + ".";
                    result = result.PadRight(_length, '0');
                    break;
                // TimeofDay has a fixed length of 8 in both length tables, matching this fixed
                // text.
                case VarType.TimeofDay: result = "00:00:00"; break;
                case VarType.BitString: result = result.PadRight(_length, '0'); break;
            }
            return result;
        }
        public string GetEditView(int number)
        {
            string result = "";
            // Every position is filled with the marker character of this variable's index, so the
            // text can later be traced back to the variable with GetIndexForChar.
            char ch = GetCharForIndex(number);
            switch (_type)
            {
                case VarType.String: result = result.PadRight(_length, ch); break;
                case VarType.Boolean: result = ch.ToString(); break;
                case VarType.Signed8Bit:
                case VarType.Signed16Bit:
                case VarType.Signed32Bit:
                    result = ch.ToString();
                    result = result.PadRight(_length, ch);
                    break;
                case VarType.Unsigned8Bit:
                case VarType.Unsigned16Bit:
                case VarType.Unsigned32Bit: result = result.PadRight(_length, ch); break;
                case VarType.Float32Bit: result = result.PadRight(_length, ch); break;
                case VarType.TimeofDay: result = result.PadRight(_length, ch); break;
                case VarType.BitString: result = result.PadRight(_length, ch); break;
            }
            return result;
        }
        public override string ToString()
        {
            return TypeDict[Type];
        }
        // Kodierung / DeKodierung für Variablenmarkierungen
        public static char GetCharForIndex(int index)
        {
            // Index 0 yields '①' itself, and later indexes follow in code-point order.
            return (char) (varChar + index);
        }
        public static int GetIndexForChar(char c)
        {
            // This reverses GetCharForIndex without a range check; call IsVarChar first.
            return c - varChar;
        }
        public static bool IsVarChar(char c)
        {
            // Only markers from '①' through '⑧' are accepted, so only indexes 0 to 7 round-trip.
            return c >= varChar && c <= '⑧';
        }
        // Konvertierung für die Datenhaltung
        public static VarType String2Type(string value)
        {
            VarType result = VarType.String;
            // A name that is not in the dictionary falls back to VarType.String.
            if (TypeDict.ContainsValue(value))
            {
                foreach (var pair in TypeDict)
                {
                    if (EqualityComparer<string>.Default.Equals(pair.Value, value))
                    {
                        result = pair.Key;
                        break;
                    }
                }
            }
            return result;
        }
        public static string ToString(VarType type)
        {
            // An enum value with no dictionary entry makes the indexer throw KeyNotFoundException.
            return TypeDict[type];
        }
        public static Dictionary<VarType, string> GetTypeDict()
        {
            // This returns the shared static dictionary itself, so changes made by a caller affect
            // every lookup.
            return TypeDict;
        }
    }
}
