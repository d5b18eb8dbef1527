/*
 * Holds one node's settings as two sets of fields: raw text for the device, band, port, group,
 * node, mode, sub-channel and sub-ID, and typed values for sampling, gauge range, alarm limits and
 * device details. Each property reads and writes its own field with no checks or conversion, so
 * NodeIDStr and NodeID, and DeviceIDStr and DeviceID, are never kept in step here, and whoever
 * fills one must set the other. frmLoRaDeviceUpdater's columns bind by name to NodeID,
 * Description, SampleRateSec, Units, MinValue, MaxValue, LCL and UCL, so renaming those properties
 * breaks that binding.
 */
namespace LoRa_IND_DeviceImporter
{
    public class NodeSetting
    {
        /// <summary>
        /// Raw text forms, which the constructor sets to empty rather than null.
        /// </summary>
        private string m_DeviceIDStr;
        private string m_FreqSubBandStr;
        private string m_PortNumberStr;
        private string m_GroupIDStr;
        private string m_NodeIDStr;
        private string m_ModeStr;
        private string m_SubChannelStr;
        private string m_SubIDStr;

        /// <summary>
        /// Typed values. With the defaults, the alarm limits LCL and UCL sit exactly on the gauge
        /// ends MinValue and MaxValue.
        /// </summary>
        private int m_NodeID;
        private string m_Description;
        private float m_SampleRateSec;
        private string m_Units;
        private float m_MinValue;
        private float m_MaxValue;
        private float m_LCL;
        private float m_UCL;
        private bool m_SMSAlarm;

        /// <summary>
        /// Both trip flags start false, and nothing in this class sets them from LCL, UCL or a
        /// reading.
        /// </summary>
        private bool m_LCL_Tripped;
        private bool m_UCL_Tripped;
        private int m_Excursion_Limit;
        /// <summary>
        /// A long, while NodeID is an int; DeviceIDStr is not parsed into this field.
        /// </summary>
        private long m_DeviceID;
        private int m_Precision;

        private string m_NodeDetail;
        private string m_NodeConfigDetail;
        private string m_DeviceType;
        private string m_DeviceDetail;
        /// <summary>
        /// Defaults to 1, the same as CSVDeviceConfig's node count per device.
        /// </summary>
        private int m_NumOfNodesPerDevice;
        private string m_GW_IPAddress;
        private string m_DEV_EUI;

        public NodeSetting()
        {

            m_DeviceIDStr = string.Empty;
            m_FreqSubBandStr = string.Empty;
            m_PortNumberStr = string.Empty;
            m_GroupIDStr = string.Empty;
            m_NodeIDStr = string.Empty;
            m_ModeStr = string.Empty;
            m_SubChannelStr = string.Empty;
            m_SubIDStr = string.Empty;

            // The 300-second default below differs from CSVDeviceConfig's 900, so the two types
            // start with different sample rates.
            m_NodeID = 0;
            m_Description = string.Empty;
            m_SampleRateSec = 300;	// 5 min
            m_Units = "PSI";			// PSI, Inch
            m_MinValue = 0;			// Min Gauge
            m_MaxValue = 100;			// Max Gauge
            m_LCL = 0;					// LCL is Low Control Limit, or Minimum Alarm Trigger
            m_UCL = 100;				// UCL is Upper Control Limit, or Maximum Alarm Trigger
            m_SMSAlarm = false;		// Send SMS alarm msg if set to true

            m_LCL_Tripped = false;
            m_UCL_Tripped = false;
            m_Excursion_Limit = 0;
            m_DeviceID = 0;
            m_Precision = -1;
            m_NodeDetail = string.Empty;
            m_NodeConfigDetail = string.Empty;
            m_DeviceType = string.Empty;
            m_DeviceDetail = string.Empty;
            m_NumOfNodesPerDevice = 1;
            m_GW_IPAddress = "192.168.2.1";
            // "" here is the same value as the string.Empty used for the other text fields.
            m_DEV_EUI = "";
        }

        public string DeviceIDStr
        {
            get { return m_DeviceIDStr; }
            set { m_DeviceIDStr = value; }
        }

        public string FreqSubBandStr
        {
            get { return m_FreqSubBandStr; }
            set { m_FreqSubBandStr = value; }
        }

        public string PortNumberStr
        {
            get { return m_PortNumberStr; }
            set { m_PortNumberStr = value; }
        }
        public string GroupIDStr
        {
            get { return m_GroupIDStr; }
            set { m_GroupIDStr = value; }
        }
        public string NodeIDStr
        {
            get { return m_NodeIDStr; }
            set { m_NodeIDStr = value; }
        }

        public string ModeStr
        {
            get { return m_ModeStr; }
            set { m_ModeStr = value; }
        }

        public string SubChannelStr
        {
            get { return m_SubChannelStr; }
            set { m_SubChannelStr = value; }
        }

        public string SubIDStr
        {
            get { return m_SubIDStr; }
            set { m_SubIDStr = value; }
        }

        public int NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }

        public string Description
        {
            get { return m_Description; }
            set { m_Description = value; }
        }

        /// <summary>
        /// A float, so it can hold fractional seconds, whereas CSVDeviceConfig keeps its sample
        /// rate as a whole-number int.
        /// </summary>
        public float SampleRateSec
        {
            get { return m_SampleRateSec; }
            set { m_SampleRateSec = value; }
        }

        public string Units
        {
            get { return m_Units; }
            set { m_Units = value; }
        }

        public float MinValue
        {
            get { return m_MinValue; }
            set { m_MinValue = value; }
        }

        public float MaxValue
        {
            get { return m_MaxValue; }
            set { m_MaxValue = value; }
        }

        public float LCL
        {
            get { return m_LCL; }
            set { m_LCL = value; }
        }

        public float UCL
        {
            get { return m_UCL; }
            set { m_UCL = value; }
        }

        public bool SMSAlarm
        {
            get { return m_SMSAlarm; }
            set { m_SMSAlarm = value; }
        }

        public bool LCL_Tripped
        {
            get { return m_LCL_Tripped; }
            set { m_LCL_Tripped = value; }
        }
        public bool UCL_Tripped
        {
            get { return m_UCL_Tripped; }
            set { m_UCL_Tripped = value; }
        }

        public int Excursion_Limit
        {
            get { return m_Excursion_Limit; }
            set { m_Excursion_Limit = value; }
        }

        /// <summary>
        /// Any value of DeviceIDStr is stored here only if a caller converts and assigns it.
        /// </summary>
        public long DeviceID
        {
            get { return m_DeviceID; }
            set { m_DeviceID = value; }
        }

        public int Precision
        {
            get { return m_Precision; }
            set { m_Precision = value; }
        }

        public string NodeDetail
        {
            get { return m_NodeDetail; }
            set { m_NodeDetail = value; }
        }

        public string NodeConfigDetail
        {
            get { return m_NodeConfigDetail; }
            set { m_NodeConfigDetail = value; }
        }

        public string DeviceType
        {
            get { return m_DeviceType; }
            set { m_DeviceType = value; }
        }

        public string DeviceDetail
        {
            get { return m_DeviceDetail; }
            set { m_DeviceDetail = value; }
        }

        /// <summary>
        /// Plain storage; nothing here checks it against the number of nodes actually present.
        /// </summary>
        public int NumOfNodesPerDevice
        {
            get { return m_NumOfNodesPerDevice; }
            set { m_NumOfNodesPerDevice = value; }
        }

        public string GW_IPAddress
        {
            get { return m_GW_IPAddress; }
            set { m_GW_IPAddress = value; }
        }
        public string DEV_EUI
        {
            get { return m_DEV_EUI; }
            set { m_DEV_EUI = value; }
        }
    }
}
