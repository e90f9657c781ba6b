using System;
using System.Globalization;
using System.Text.RegularExpressions;

namespace UsbTools {
    /// <summary>
    /// A PnP device as WMI lists it; VID and PID are read from "VID_xxxx" and "PID_xxxx" in the device id.
    /// </summary>
    public class UsbDevice {
        public string DeviceId { get; private set; }
        public string Description { get; private set; }
        public string Name { get; private set; }
        public int VID { get; private set; }
        public int PID { get; private set; }

        public UsbDevice(string deviceId, string description, string name) {
            DeviceId = deviceId;
            Description = description;
            Name = name;
            VID = readHex("VID_");
            PID = readHex("PID_");
        }

        private int readHex(string key) {
            Match match = Regex.Match(DeviceId, key + "([0-9A-Fa-f]{4})");
            return match.Success ? int.Parse(match.Groups[1].Value, NumberStyles.HexNumber) : -1;
        }
    }
}
