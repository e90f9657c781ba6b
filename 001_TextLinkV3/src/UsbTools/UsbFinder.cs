using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;

namespace UsbTools {
    /// <summary>
    /// A help class for finding USB devices.
    /// </summary>
    public class UsbFinder {
        /// <summary>
        /// Get comm port number for the device that matches the VID and PID numbers.
        /// </summary>
        /// <param name="vid"></param>
        /// <param name="pid"></param>
        /// <returns></returns>
        public static string getComPortNumber(int vid, int pid) {
            string returnValue = "";

            // the first with a port: the filter also admits a TI125 entry without one
            List<UsbDevice> usbDevices = getMyUSBDevices(vid, pid).FindAll(d => d.Name.Contains("COM"));
            if (usbDevices.Count > 0) {
                int index = usbDevices[0].Name.IndexOf("COM");
                int length = usbDevices[0].Name.IndexOf(')') - index;
                returnValue = usbDevices[0].Name.Substring(index, length);
            }

            return returnValue;
        }

        private static List<UsbDevice> getMyUSBDevices(int vid, int pid) {
            ManagementObjectCollection collection;
            using (ManagementObjectSearcher search = new ManagementObjectSearcher("Select * From Win32_PnPEntity where Status = 'OK'")) {
                collection = search.Get();
            }

            List<UsbDevice> lstAllDevices = new List<UsbDevice>();

            foreach (var device in collection) {
                lstAllDevices.Add(new UsbDevice((string)device.GetPropertyValue("DeviceID"),
                                                (string)device.GetPropertyValue("Description"),
                                                (string)device.GetPropertyValue("Name")));
            }

            collection.Dispose();

            return lstAllDevices
                //Filtering ports by their names.
                .Where(d => {
                    if (d.DeviceId.Contains("VID_") && d.DeviceId.Contains("PID_")) {
                        if (d.PID.Equals(pid))
                            if (d.VID.Equals(vid))
                                return d.Name.Contains("COM") || d.Name.Contains("TI125");
                    }

                    return false;
                })
                .ToList();
        }
    }
}
