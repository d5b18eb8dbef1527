using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;
using PelvaRen.Models;

namespace PelvaRen.Dtos
{
    public class TALVITRANodeSettingDto
    {
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }

        [StringLength(100)]
        public string Description { get; set; }

        public float SampleRateSec { get; set; }

        [Required]
        [StringLength(50)]
        public string Units { get; set; }

        public float MinValue { get; set; } 

        public float MaxValue { get; set; }


        private float _LCL = 0;
        public float LCL
        {
            set
            {
                _LCL = value;
            }

            get
            {
                return ((string.Compare(Units, "F", true) == 0) || (string.Compare(Units, "°F", true) == 0)) ? 
                    (float) Math.Round(_LCL * 1.8 + 32, 1) : _LCL;
            }
        }

        private float _UCL = 0;
        public float UCL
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

        public bool SMSAlarm { get; set; } = false;

        public bool LCL_Tripped { get; set; } = false;

        public bool UCL_Tripped { get; set; } = false;

        public int? Excursion_Limit { get; set; }

        public long? DeviceID { get; set; }
    }

    public class TALVITRANodeDataDto
    {
        [Key]
        [Column(Order = 1), DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }

        [Key]
        [Column(Order = 0)]
        public DateTime TimeStamp { get; set; }

        public float? Reading { get; set; }  // null =  don't know  
    }

    public class TALVITRANodeStatusDto
    {
        [Key]
        [Column(Order = 0), DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }

        [Key]
        [Column(Order = 1)]
        public DateTime TimeStamp { get; set; }

        public int? BatteryStatus { get; set; }
        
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
        public int Error {
            get
            {
                return (int)errors[0];
            }
            set
            { }
        }
    }

}
