using Newtonsoft.Json;
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Linq;
using System.Runtime.Serialization;
using PelvaRen.Models;

namespace PelvaRen.Dtos
{
    public class TALVITRALoRaNodeSettingDto
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.None)]
        [IgnoreDataMember]
        public int NodeID { get; set; }

        [StringLength(100)]
        public virtual string Description { get; set; }

        public virtual float SampleRateSec { get; set; }

        [StringLength(50)]
        public virtual string Units { get; set; }

        public virtual float MinValue { get; set; }

        public virtual float MaxValue { get; set; }

        public virtual int LoRa_NodeID
        {
            get
            {
                return Utility.GetLoRaNodeID(NodeID, LoRaType.UNKNOWN);
            }
        }
 
        public virtual int LoRa_GroupID
        {
            get
            {
                return Utility.GetLoRaGroupID(NodeID, LoRaType.UNKNOWN);
            }
        }

        public virtual string LoRa_DeviceAddress
        {
            get
            {
                return Utility.GetLoRaDeviceAddressStr(NodeID, LoRaType.UNKNOWN);
            }
        }

        private float _LCL = 0;
        public virtual float LCL
        {
            set
            {
                _LCL = value;
            }

            get
            {
                return ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                    (float)Math.Round(_LCL * 1.8 + 32, 1) : _LCL;

            }
        }

        private float _UCL = 0;
        public virtual float UCL
        {
            set
            {
                _UCL = value;
            }
            get
            {
                return ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                    (float)Math.Round(_UCL * 1.8 + 32) : _UCL;
            }
        }

        public virtual bool SMSAlarm { get; set; } = false;

        public virtual bool LCL_Tripped { get; set; } = false;

        public virtual bool UCL_Tripped { get; set; } = false;

        public virtual int? Excursion_Limit { get; set; }

        [IgnoreDataMember]
        public long? DeviceID { get; set; }
    }


    public class TALVITRALoRaNodeSettingHealthCheckDto : TALVITRALoRaNodeSettingDto
    {
        public override int LoRa_NodeID
        {
            get
            {
                return Utility.GetLoRaNodeID(NodeID, Mode);
            }
        }

        [IgnoreDataMember]
        public override int LoRa_GroupID
        {
            get
            {
                return Utility.GetLoRaGroupID(NodeID, Mode);
            }
        }

        public int LoRa_SubID
        {
            get
            {
                return Utility.GetLoRaSubID(NodeID, Mode);
            }
        }

        public override string LoRa_DeviceAddress
        {
            get
            {
                return (!String.IsNullOrEmpty(DetailInfo) && DetailInfo.Contains("sample string")) ? "1/2/2/0/1/0" : Utility.GetLoRaDeviceAddressStr(NodeID, Mode);
            }
        }
        [StringLength(50)]
        public string DetailInfo { get; set; }
        [IgnoreDataMember]
        public LoRaType Mode
        {
            get
            {
                if (DetailInfo.Contains("Mode_Standalone"))
                    return LoRaType.STANDALONE;
                else
                    if (DetailInfo.Contains("Mode_Valve"))
                    return LoRaType.VALVE_CONFIG;
                else return LoRaType.UNKNOWN;
            }
        }

        [StringLength(100)]
        public override string Description { get; set; }

        public override float SampleRateSec { get; set; }

        [StringLength(50)]
        public override string Units { get; set; }

        [StringLength(50)]
        public string DeviceType { get; set; }

        [StringLength(20)]
        public string IPAddress { get; set; }

        public override float MinValue { get; set; }

        public override float MaxValue { get; set; }

        private float _LCL = 0;

        [IgnoreDataMember]
        public override float LCL
        {
            set
            {
                _LCL = value;
            }

            get
            {
                return (DetailInfo.Contains("ENG")) ?
                                    _LCL :
                                    ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                                        (float)Math.Round(_LCL * 1.8 + 32, 1) : _LCL;
            }
        }

        private float _UCL = 0;

        [IgnoreDataMember]
        public override float UCL
        {

            set
            {
                _UCL = value;
            }
            get
            {
                return (DetailInfo.Contains("ENG")) ?
                                   _UCL :
                                   ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                                    (float)Math.Round(_UCL * 1.8 + 32) : _UCL;
            }
        }

        public string LCLs => (DetailInfo.Contains("Humidity")) ?
                    ((_LCL == 0f) ? "0/0" : ((_LCL > 0f && _LCL <= 100f) ? _LCL.ToString() + "/100" :
                    (((int)_LCL & 0xFF).ToString() + "/" +
                        Math.Round((((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                        ((decimal)32 + ((decimal)18 / 10) * ((decimal)(((int)_LCL >> 8) < 32768 ? (((int)_LCL >> 8)) : (((int)_LCL >> 8) - 65536)) / 10))
                        : ((((int)_LCL >> 8) < 32768) ? (decimal)((int)_LCL >> 8) : (decimal)((int)_LCL >> 8) - 65536) / 10), 0).ToString()))
                        )
                    : LCL.ToString();

        public string UCLs => (DetailInfo.Contains("Humidity")) ?
                    ((_UCL == 0f) ? "0/0" : ((_UCL > 0f && _UCL <= 100f) ? _UCL.ToString() + "/100" :
                    (((int)_UCL & 0xFF).ToString() + "/" +
                       Math.Round((((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                        ((decimal)32 + ((decimal)18 / 10) * ((decimal)(((int)_UCL >> 8) < 32768 ? (((int)_UCL >> 8)) : (((int)_UCL >> 8) - 65536)) / 10))
                        : ((((int)_UCL >> 8) < 32768) ? (decimal)((int)_UCL >> 8) : (decimal)((int)_UCL >> 8) - 65536) / 10), 0).ToString()))
                        )
                    : UCL.ToString();


        [IgnoreDataMember]
        public override bool SMSAlarm { get; set; } = false;
        [IgnoreDataMember]
        public override bool LCL_Tripped { get; set; } = false;
        [IgnoreDataMember]
        public override bool UCL_Tripped { get; set; } = false;
        [IgnoreDataMember]
        public override int? Excursion_Limit { get; set; }
        [IgnoreDataMember]
        public string Excursion_Limits => (DetailInfo.Contains("Humidity")) ?
                   ((Excursion_Limit.HasValue) ?
                   (((int)Excursion_Limit & 0XFFFF).ToString() + "/" + (((int)Excursion_Limit >> 16) & 0XFFFF).ToString())
                   : "")
                   : ((Excursion_Limit.HasValue) ? Excursion_Limit.Value.ToString() : "");

        public int? Precision { get; set; }
    }

    public class TALVITRALoRaNodeSettingExtendedDto : TALVITRALoRaNodeSettingDto
    {
        public override int LoRa_NodeID
        {
            get
            {
                return Utility.GetLoRaNodeID(NodeID, Mode);
            }
        }

        [IgnoreDataMember]
        public override int LoRa_GroupID
        {
            get
            {
                return Utility.GetLoRaGroupID(NodeID, Mode);
            }
        }

        public int LoRa_SubID
        {
            get
            {
                return Utility.GetLoRaSubID(NodeID, Mode);
            }
        }

        public override string LoRa_DeviceAddress
        {
            get
            {
                return (!String.IsNullOrEmpty(DetailInfo) && DetailInfo.Contains("sample string")) ? "1/2/2/0/1/0" : Utility.GetLoRaDeviceAddressStr(NodeID, Mode);
            }
        }
        [StringLength(50)]
        [IgnoreDataMember]
        public string DetailInfo { get; set; }
        [IgnoreDataMember]
        public LoRaType Mode
        {
            get
            {
                if (DetailInfo.Contains("Mode_Standalone"))
                    return LoRaType.STANDALONE;
                else
                    if (DetailInfo.Contains("Mode_Valve"))
                    return LoRaType.VALVE_CONFIG;
                else return LoRaType.UNKNOWN;
            }
        }
        [StringLength(100)]
        public override string Description { get; set; }

        public override float SampleRateSec { get; set; }

        [StringLength(50)]
        public override string Units { get; set; }

        public override float MinValue { get; set; }

        public override float MaxValue { get; set; }

        private float _LCL = 0;

        [IgnoreDataMember]
        public override float LCL
        {
            set
            {
                _LCL = value;
            }

            get
            {
                return ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                    (float)Math.Round(_LCL * 1.8 + 32, 1) : _LCL;

            }
        }

        private float _UCL = 0;

        [IgnoreDataMember]
        public override float UCL
        {

            set
            {
                _UCL = value;
            }
            get
            {
                return ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                    (float)Math.Round(_UCL * 1.8 + 32) : _UCL;
            }
        }

        public string LCLs => (DetailInfo.Contains("Humidity")) ? 
                    ((_LCL == 0f) ? "0/0" : ((_LCL > 0f && _LCL <= 100f) ? _LCL.ToString()+"/100" :
                    (((int)_LCL & 0xFF).ToString() + "/" +
                        Math.Round((((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ? 
                        ((decimal)32 + ((decimal)18/10 )* ((decimal)(((int)_LCL >> 8) < 32768 ? (((int)_LCL >> 8)) : (((int)_LCL >> 8) - 65536)) / 10) )
                        : ((((int)_LCL >> 8) < 32768) ? (decimal)((int) _LCL >> 8) : (decimal)((int)_LCL >> 8) - 65536)/10),0).ToString() ))
                        )
                    : LCL.ToString();

        public string UCLs => (DetailInfo.Contains("Humidity")) ?
                    ((_UCL == 0f) ? "0/0" : ((_UCL > 0f && _UCL <= 100f) ? _UCL.ToString() + "/100" : 
                    (((int)_UCL & 0xFF).ToString() + "/" + 
                       Math.Round((((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ?
                        ((decimal)32 + ((decimal)18 / 10) * ((decimal)(((int)_UCL >> 8) < 32768 ? (((int)_UCL >> 8)) : (((int)_UCL >> 8) - 65536)) / 10))
                        : ((((int)_UCL >> 8) < 32768) ? (decimal)((int)_UCL >> 8) : (decimal)((int)_UCL >> 8) - 65536) / 10), 0).ToString()))
                        )
                    : UCL.ToString();


        public override bool SMSAlarm { get; set; } = false;

        public override bool LCL_Tripped { get; set; } = false;

        public override bool UCL_Tripped { get; set; } = false;

        [IgnoreDataMember]
        public override int? Excursion_Limit { get; set; }
        public string Excursion_Limits => (DetailInfo.Contains("Humidity"))?
                    ((Excursion_Limit.HasValue) ?
                    (((int)Excursion_Limit & 0XFFFF).ToString() + "/" +  (((int)Excursion_Limit>>16) & 0XFFFF).ToString())
                    : "")
                    : ((Excursion_Limit.HasValue) ? Excursion_Limit.Value.ToString() : "") ;
    }

    public class TALVITRALoRaNodeStatusDto
    {
        [Key]
        [Column(Order = 0)]
        public DateTime TimeStamp { get; set; }

        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.None)]
        [IgnoreDataMember]
        public int NodeID { get; set; }

        [Column(Order = 1)]
        public virtual int LoRa_NodeID
        {
            get
            {
                return Utility.GetLoRaNodeID(NodeID, LoRaType.UNKNOWN);
            }
        }
        [Column(Order = 2)]
        public virtual int LoRa_GroupID
        {
            get
            {
                return Utility.GetLoRaGroupID(NodeID, LoRaType.UNKNOWN);
            }
        }

        public int? BatteryStatus { get; set; }

        public short? Status { get; set; }

        [MaxLength(8)]
        [IgnoreDataMember]
        public byte[] Errors
        {
            set
            {
                errors = value;
            }
        }
        private byte[] errors;
        public int Error
        {
            get
            {
                return errors == null ? 0 : (int)errors[0];
            }
            set
            { }
        }
    }

    public class TALVITRALoRaNodeStatusExtendedDto : TALVITRALoRaNodeStatusDto
    {
        public override int LoRa_NodeID
        {
            get
            {
                return Utility.GetLoRaNodeID(NodeID, Mode);
            }
        }

        [IgnoreDataMember]
        public override int LoRa_GroupID
        {
            get
            {
                return Utility.GetLoRaGroupID(NodeID, Mode);
            }
        }

        public int LoRa_SubID
        {
            get
            {
                return Utility.GetLoRaSubID(NodeID, Mode);
            }
        }

        [StringLength(50)]
        [IgnoreDataMember]
        public string DetailInfo { get; set; }
        [IgnoreDataMember]
        public LoRaType Mode
        {
            get
            {
                if (DetailInfo.Contains("Mode_Standalone"))
                    return LoRaType.STANDALONE;
                else
                    if (DetailInfo.Contains("Mode_Valve"))
                    return LoRaType.VALVE_CONFIG;
                else return LoRaType.UNKNOWN;
            }
        }

    }
}
