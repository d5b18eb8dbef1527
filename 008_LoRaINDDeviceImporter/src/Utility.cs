using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace LoRa_IND_DeviceImporter
{
    public static class Utility
    {
        // "0A1B..." : two upper-case hex digits per byte, as CSVDeviceConfig.GetAppKey writes its key.
        public static string ByteToHex(byte[] bytes)
        {
            var sb = new StringBuilder(bytes.Length * 2);
            foreach (byte b in bytes)
                sb.Append(b.ToString("X2"));
            return sb.ToString();
        }

        // The settings' AES scheme (the same as PelvaRen's gateway check): Base64 of IV + AES-128-CBC cipher text.
        public static string Descrypt_AES(string strToDecrypt)
        {
            byte[] key = Convert.FromBase64String("AESKEYPLACEHOLDERAESKEY0");
            byte[] newKey = new byte[16];
            Array.Copy(key, 0, newKey, 0, newKey.Length);
            byte[] cipherTextCombined = Convert.FromBase64String(strToDecrypt);

            using (Aes aesAlg = Aes.Create())
            {
                aesAlg.Key = newKey;
                byte[] IV = new byte[aesAlg.BlockSize / 8];
                byte[] cipherText = new byte[cipherTextCombined.Length - IV.Length];
                Array.Copy(cipherTextCombined, IV, IV.Length);
                Array.Copy(cipherTextCombined, IV.Length, cipherText, 0, cipherText.Length);
                aesAlg.IV = IV;
                aesAlg.Mode = CipherMode.CBC;
                ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);
                using (var msDecrypt = new MemoryStream(cipherText))
                using (var csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read))
                using (var srDecrypt = new StreamReader(csDecrypt))
                    return srDecrypt.ReadToEnd();
            }
        }
    }
}
