/*
 * Holds one device's settings for import and derives three export strings from them on every read
 * instead of storing them. AppKey is hashed from the current DeviceEUI, ELVONEXDeviceID is the hex
 * form of the four-byte LoRaDeviceID, and ExtraInfo packs the type and gauge settings into one
 * colon-separated string. Because these are computed, changing DeviceEUI, BASE_TYPE or the gauge
 * values after construction changes what they return. JoinEUI has no setter, so it keeps its
 * constructor value.
 */
namespace LoRa_IND_DeviceImporter
{
    public class CSVDeviceConfig
    {
        /// <summary>
        /// Length of the LoRa device ID in bytes; GetAppKey also uses it as the number of EUI bytes
        /// it hashes.
        /// </summary>
        private const int DEVICE_ID_SIZE = 4;
        private byte[] m_LoRaDeviceID;
        private int sampleRate;
        private int minGaugeValue;
        private int maxGaugeValue;
        private byte channelSubset;
        private byte portNumber;
        private int nodeID;
        private byte mode;
        private byte subChannel;
        private byte subID;
        private string deviceEUI = string.Empty;
        private string joinEUI = string.Empty;
        private string appKey = string.Empty;
        private string elvonexDeviceID = string.Empty;
        private string nodeDescription = string.Empty;
        private string extraInfo = string.Empty;
        private int numNodesPerDevice = 1;
        private DEVICE_BASE_TYPE_900 m_BASE_TYPE;

        /// <summary>
        /// Defaults are a zeroed four-byte ID, a sample rate of 900, a gauge range of 0 to 100,
        /// node 1001 and the STANDALONE type, so a fresh object's ExtraInfo reads
        /// "STANDALONE:900:0:100".
        /// </summary>
        public CSVDeviceConfig()
        {
            m_LoRaDeviceID = new byte[DEVICE_ID_SIZE];
            sampleRate = 900;
            minGaugeValue = 0;
            maxGaugeValue = 100;
            nodeID = 1001;
            joinEUI = "YOUR_JOIN_EUI";
            m_BASE_TYPE = DEVICE_BASE_TYPE_900.STANDALONE;
        }

        /// <summary>
        /// Returns the array itself, not a copy, so callers fill in the ID bytes in place.
        /// </summary>
        public byte[] LoRaDeviceID
        {
            get { return m_LoRaDeviceID; }
        }

        public int SampleRate
        {
            get { return sampleRate; }
            set { sampleRate = value; }
        }

        public int MinGaugeValue
        {
            get { return minGaugeValue; }
            set { minGaugeValue = value; }
        }

        public int MaxGaugeValue
        {
            get { return maxGaugeValue; }
            set { maxGaugeValue = value; }
        }

        public int NumNodesPerDevice
        {
            get { return numNodesPerDevice; }
            set { numNodesPerDevice = value; }
        }

        /// <summary>
        /// Backed by the channelSubset field.
        /// </summary>
        public byte FreqSubBand
        {
            get { return channelSubset; }
            set { channelSubset = value; }
        }

        public byte PortNumber
        {
            get { return portNumber; }
            set { portNumber = value; }
        }

        public int NodeID
        {
            get { return nodeID; }
            set { nodeID = value; }
        }
        public byte Mode
        {
            get { return mode; }
            set { mode = value; }
        }

        public byte SubChannel
        {
            get { return subChannel; }
            set { subChannel = value; }
        }

        public byte SubID
        {
            get { return subID; }
            set { subID = value; }
        }

        public string DeviceEUI
        {
            get { return deviceEUI; }
            set { deviceEUI = value; }
        }

        public string JoinEUI
        {
            get { return joinEUI; }
        }

        /// <summary>
        /// Recomputed from DeviceEUI on every read; it is empty unless DeviceEUI is exactly 16
        /// characters long.
        /// </summary>
        public string AppKey
        {
            get { return GetAppKey(deviceEUI); }
        }

        public string ELVONEXDeviceID
        {
            get { return Utility.ByteToHex(LoRaDeviceID); }
        }

        public string NodeDescription
        {
            get { return nodeDescription;  }
            set { nodeDescription = value; }
        }

        /// <summary>
        /// MODBUS adds NumNodesPerDevice as a fifth field, giving "MODBUS:900:0:100:1" with the
        /// defaults; every other type yields four fields.
        /// </summary>
        public string ExtraInfo
        {
            get 
            {
                if (BASE_TYPE == DEVICE_BASE_TYPE_900.MODBUS)
                    return BASE_TYPE.ToString() + ":" + SampleRate.ToString() + ":" + MinGaugeValue.ToString() + ":" + MaxGaugeValue.ToString() + ":" + NumNodesPerDevice.ToString();
                else
                    return BASE_TYPE.ToString() + ":" + SampleRate.ToString() + ":" + MinGaugeValue.ToString() + ":" + MaxGaugeValue.ToString();

            }
        }

        public DEVICE_BASE_TYPE_900 BASE_TYPE
        {
            get { return m_BASE_TYPE; }
            set { m_BASE_TYPE = value; }
        }

        /// <summary>
        /// Reads the last 8 of 16 hex characters as four bytes and runs a 16-step hash over them,
        /// emitting the low byte of each step as two uppercase hex digits, so the result is either
        /// 32 characters or empty. Null, blank or wrong-length input returns empty, and a non-hex
        /// character in positions 8 to 15 makes byte.Parse throw.
        /// </summary>
        private string GetAppKey(string strDevEUI)
        {
            string strResult = string.Empty;

            if (!string.IsNullOrWhiteSpace(strDevEUI) && strDevEUI.Length == 16)
            {
                byte[] hex = new byte[DEVICE_ID_SIZE];
                hex[0] = byte.Parse(strDevEUI.Substring(8, 2), System.Globalization.NumberStyles.HexNumber);
                hex[1] = byte.Parse(strDevEUI.Substring(10, 2), System.Globalization.NumberStyles.HexNumber);
                hex[2] = byte.Parse(strDevEUI.Substring(12, 2), System.Globalization.NumberStyles.HexNumber);
                hex[3] = byte.Parse(strDevEUI.Substring(14, 2), System.Globalization.NumberStyles.HexNumber);

                // The XOR key is the byte sum reduced to 0 to 255; for example, bytes 01 02 03 04
                // give 10.
                int iSum = hex[0] + hex[1] + hex[2] + hex[3];
                iSum %= 256;
                int iHash = 5381;
                byte b;
                for (int i = 0; i < 16; ++i)
                {
                    // Each step triples the hash, adds the next byte in the order 1, 2, 3, 0, XORs
                    // the sum and keeps 16 bits, which keeps the multiply far from overflow. For
                    // 01020304 the first step gives 5381*3+2 = 16145 (0x3F11), and XOR with 10
                    // gives 0x3F1B, so the output begins "1B".
                    iHash = (((iHash * 2) + iHash + hex[(i + 1) % 4]) ^ iSum) % (256 * 256);
                    b = (byte)(iHash % 256);
                    strResult += b.ToString("X2");
                }
            }
            
            return strResult;
        }

        /// <summary>
        /// Returns 1 for HUMIDITY and 0 for every other base type.
        /// </summary>
        public int GetBaseType()
        {
            if (this.BASE_TYPE == DEVICE_BASE_TYPE_900.HUMIDITY)
                return 1;
            else
                return 0;

        }
    }
}
