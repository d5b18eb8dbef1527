using System;

namespace DirectoryMonitorService
{
    // One odometer reading, as handed to dbo.sp_InsertTALVITRADataExtended_ENG.
    public class TALVITRA_Odemeter_Report
    {
        public int NodeID { get; set; }
        public float Reading { get; set; }
        public byte ErrorCode { get; set; }
        public byte RXPercent { get; set; }
        public byte Sequence { get; set; }
        public short RSSI { get; set; }
        public byte Battery { get; set; }
        public DateTime TimeStamp { get; set; } = DateTime.Now;
        public string UnitStr { get; set; }
    }
}
