/*
 * Carries one device record shaped for JSON through Newtonsoft.Json: the six network-facing
 * properties get explicit lowercase keys through JsonProperty, while ELVONEXDeviceID, Description
 * and ExtraInfo have no attribute and serialize under their own property names. Every property is
 * a plain get/set over its field.
 */
using Newtonsoft.Json;

namespace LoRa_IND_DeviceImporter
{
    public class DeviceInfo
    {
        private string m_DevEUI;

        private string m_JoinEUI;

        private string m_AppKey;

        private string m_Class;

        private string m_DeviceProfile;

        private string m_NetworkProfile;

        private string m_ELVONEXDeviceID;

        private string m_Description;

        private string m_ExtraInfo;

        /// <summary>
        /// A new record is class A with fixed device and network profile IDs; the other strings
        /// start empty rather than null, so unset values serialize as "".
        /// </summary>
        public DeviceInfo()
        {
            m_DevEUI = string.Empty;
            m_JoinEUI = string.Empty;
            m_AppKey = string.Empty;
            m_Class = "A";
            m_DeviceProfile = "LW102-OTA-US915";
            m_NetworkProfile = "DEFAULT-CLASS-A";
            m_ELVONEXDeviceID = string.Empty;
            m_Description = string.Empty;
            m_ExtraInfo = string.Empty;
        }

        [JsonProperty("deveui")]
        public string DevEUI
        {
            get { return m_DevEUI; }
            set { m_DevEUI = value; }
        }

        /// <summary>
        /// The JoinEUI value is written under the appeui key; changing the attribute changes the
        /// JSON key that readers of the output see.
        /// </summary>
        [JsonProperty("appeui")]
        public string JoinEUI
        {
            get { return m_JoinEUI; }
            set { m_JoinEUI = value; }
        }

        /// <summary>
        /// Stored exactly as assigned; nothing here derives it from DevEUI the way
        /// CSVDeviceConfig.AppKey does.
        /// </summary>
        [JsonProperty("appkey")]
        public string AppKey
        {
            get { return m_AppKey; }
            set { m_AppKey = value; }
        }

        [JsonProperty("class")]
        public string Class
        {
            get { return m_Class; }
            set { m_Class = value; }
        }

        [JsonProperty("device_profile_id")]
        public string DeviceProfile
        {
            get { return m_DeviceProfile; }
            set { m_DeviceProfile = value; }
        }

        [JsonProperty("network_profile_id")]
        public string NetworkProfile
        {
            get { return m_NetworkProfile; }
            set { m_NetworkProfile = value; }
        }

        /// <summary>
        /// This property has no JsonProperty attribute, so Newtonsoft writes it under the name
        /// ELVONEXDeviceID.
        /// </summary>
        public string ELVONEXDeviceID
        {
            get { return m_ELVONEXDeviceID; }
            set { m_ELVONEXDeviceID = value; }
        }

        public string Description
        {
            get { return m_Description; }
            set { m_Description = value; }
        }

        public string ExtraInfo
        {
            get { return m_ExtraInfo; }
            set { m_ExtraInfo = value; }
        }
    }


}
