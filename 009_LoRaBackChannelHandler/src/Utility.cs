/*
 * Byte helpers that copy a marshalable struct's unmanaged layout into an array and print bytes as
 * hex text.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace LoRaBackChannelHandler
{
    public class Utility
    {
        // The bytes of a struct as it lies in memory (the packets' header and acknowledgement).
        public static byte[] RawSerialize(object value)
        {
            // This is the unmanaged size, which can differ from the managed one.
            int size = Marshal.SizeOf(value);
            byte[] bytes = new byte[size];
            IntPtr buffer = Marshal.AllocHGlobal(size);
            try
            {
                Marshal.StructureToPtr(value, buffer, false);
                Marshal.Copy(buffer, bytes, 0, size);
            }
            finally
            {
                // Freeing the buffer in finally means it is not leaked when StructureToPtr throws.
                Marshal.FreeHGlobal(buffer);
            }
            return bytes;
        }

        // Upper-case hex, two digits a byte (the inverse of LoRaBackChannelHandler.HexToByte).
        public static string ByteToHex(byte[] bytes)
        {
            // The capacity is two characters per byte.
            StringBuilder hex = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
                hex.Append(b.ToString("X2"));
            return hex.ToString();
        }
    }
}
