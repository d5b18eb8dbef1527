using System;
using System.Text;
using LoRaDataCollector;
using Microsoft.Win32;

namespace LoRaDataCollectorService
{
    // The service's helpers: registry, LoRa node ids (the layout of 005 CGlobal.vb) and image fragment names.
    public static class Utility
    {
        // An int value of HKLM\Software\Cypress; -1 when it is missing.
        public static int GetRegistryValue(string name)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Cypress"))
            {
                object value = key == null ? null : key.GetValue(name);
                return value == null ? -1 : Convert.ToInt32(value);
            }
        }

        // The six-part name "a/b/c/d/e/f" of a device id: bits 16-23 are Byte0, bits 8-15 Byte2.
        public static string GetLoRaNodeID_NewScheme(int deviceID)
        {
            int byte0 = (deviceID >> 16) & 0xFF;
            int byte2 = (deviceID >> 8) & 0xFF;
            StringBuilder result = new StringBuilder();
            result.Append(byte2 & 0x7).Append('/');
            result.Append(((byte2 >> 6) & 0x1) + 1).Append('/');
            result.Append(((byte0 & 0x3F) << 8) + (deviceID & 0xFF)).Append('/');
            result.Append((byte2 >> 7) & 0x1).Append('/');
            result.Append((byte2 >> 3) & 0x7).Append('/');
            result.Append((byte0 >> 6) & 0x3);
            return result.ToString();
        }

        // The inverse of GetLoRaNodeID_NewScheme from its six parts "part0/.../part5", taken from the top bits down with
        // the node number (part2) last: part5, part3, part1 (shown as 1 or 2), part4, part0, part2; each masked to its field.
        public static int GetLoRaDBNodeID_NewScheme(string part5, string part3, string part1, string part4, string part0, string part2)
        {
            long node = long.Parse(part2);
            long byte0 = ((long.Parse(part5) << 6) & 0xC0) | ((node >> 8) & 0x3F);
            long byte1 = ((long.Parse(part3) << 7) & 0x80) | (((long.Parse(part1) - 1) << 6) & 0x40)
                | ((long.Parse(part4) << 3) & 0x38) | (long.Parse(part0) & 0x7);
            return (int)((byte0 << 16) | (byte1 << 8) | (node & 0xFF));
        }

        // The name DirectoryMonitorService (001) parses:
        // nodeID_imageType_imageNumber_fragmentNumber_rasterLength_battery_rssi_imageTotalBytes_timestamp
        public static string GetFragmentImageFileName(ImageReportMessage message)
        {
            return string.Format("{0}_{1:00}_{2}_{3:D2}_{4}_{5}_{6}_{7}_{8}", message.NodeID, message.ImageType,
                message.ImageNumber, message.FragmentNumber, message.RasterLength, message.Battery, message.RSSI,
                message.TotalImageLength, message.TimeStamp.Ticks);
        }
    }
}
