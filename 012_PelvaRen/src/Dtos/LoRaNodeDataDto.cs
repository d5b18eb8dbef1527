using System;

namespace PelvaRen.Dtos
{
    public class TALVITRALoRaNodeDataDto
    {
        public DateTime TimeStamp { get; set; }
        public int NodeID { get; set; }
        public float? Reading { get; set; }
        public byte? Sequence { get; set; }
    }

    public class TALVITRALoRaNodeDataExtendedDto : TALVITRALoRaNodeDataDto
    {
        public string DetailInfo { get; set; }
    }

    public class TALVITRALoRaNodeHTDataDto : TALVITRALoRaNodeDataDto
    {
        public string Units { get; set; }
    }

    public class TALVITRALoRaNodeDataHealthCheckDto : TALVITRALoRaNodeDataExtendedDto
    {
        public DateTime TimeStampEx { get; set; }
        public double? Reading_Double { get; set; }
        public int? BatteryStatus { get; set; }
        public string Above_UCL { get; set; }
        public string Below_LCL { get; set; }
        public short? RSSI { get; set; }
        public byte[] Errors { get; set; }
        public string NodeName { get; set; }
        public int? Health { get; set; }
        public int LoRaNodeID { get; set; }
    }

    public class TALVITRALoRaGBCDataHealthCheckDto
    {
        public string Gateway_IPs { get; set; }
        public byte Gateway_Ping_OK { get; set; }
        public byte Gateway_Software_OK { get; set; }
        public byte Services_GBC_OK { get; set; }
        public byte Connection_PI_OK { get; set; }
    }

    public class DiagnosticsDto
    {
        public byte? SequenceMax { get; set; }
    }
}
