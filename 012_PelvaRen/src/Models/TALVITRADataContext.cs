using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Data.Entity;
using System.Data.Entity.ModelConfiguration.Conventions;

namespace PelvaRen.Models
{
    // The TALVITRAData tables and views the controllers read. The schema is the project's own (db/): no initialiser.
    public class TALVITRADataContext : DbContext
    {
        static TALVITRADataContext()
        {
            Database.SetInitializer<TALVITRADataContext>(null);
        }

        public TALVITRADataContext() : base("name=TALVITRADataContext")
        {
        }

        public DbSet<Readings_EngValue> Readings_EngValue { get; set; }
        public DbSet<Diagnostic> Diagnostic { get; set; }
        public DbSet<Node_Status_and_Health> Node_Status_and_Health { get; set; }
        public DbSet<NodeSetting> NodeSettings { get; set; }
        public DbSet<Node> Nodes { get; set; }
        public DbSet<Health_Report> Health_Report { get; set; }
        public DbSet<Intsvalid> Intsvalid { get; set; }

        protected override void OnModelCreating(DbModelBuilder modelBuilder)
        {
            modelBuilder.Conventions.Remove<PluralizingTableNameConvention>();
            modelBuilder.HasDefaultSchema("dbo");
        }
    }

    public class Readings_EngValue
    {
        [Key, Column(Order = 1)]
        public DateTime Timestamp { get; set; }
        [Key, Column(Order = 0), DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }
        public float? Reading { get; set; }
        public string Units { get; set; }
        [Column("Above UCL")]
        public string Above_UCL { get; set; }
        [Column("Below LCL")]
        public string Below_LCL { get; set; }
        public string Description { get; set; }
        public string NodeDetail { get; set; }
        public int Part_ID { get; set; }
        public int? Intsid { get; set; }
    }

    public class Diagnostic
    {
        [Key, Column(Order = 0), DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }
        [Key, Column(Order = 1)]
        public DateTime Timestamp { get; set; }
        public byte? Sequence { get; set; }
        public short? RSSI0 { get; set; }
    }

    public class Node_Status_and_Health
    {
        [Key, Column(Order = 0), DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }
        [Key, Column(Order = 1)]
        public DateTime TimeStamp { get; set; }
        public int? BatteryStatus { get; set; }
        public byte[] Errors { get; set; }
    }

    [Table("NodeSettings")]
    public class NodeSetting
    {
        [Key, DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }
        public string Description { get; set; }
        public float SampleRateSec { get; set; }
        public string Units { get; set; }
        public float MinValue { get; set; }
        public float MaxValue { get; set; }
        public float LCL { get; set; }
        public float UCL { get; set; }
        public bool SMSAlarm { get; set; }
        public bool LCL_Tripped { get; set; }
        public bool UCL_Tripped { get; set; }
        public int? Excursion_Limit { get; set; }
        public long? DeviceID { get; set; }
        public int? Precision { get; set; }
        public string NodeDetail { get; set; }
        public string DeviceType { get; set; }
    }

    [Table("Nodes")]
    public class Node
    {
        [Key, DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int Node_ID { get; set; }
        public int Part_ID { get; set; }
        public int? Parent_ID { get; set; }
        public string NodeDetail { get; set; }
        public string NodeID_Hex { get; set; }
        public short? SampleInterval { get; set; }
    }

    public class Health_Report
    {
        [Key, DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int NodeID { get; set; }
        public int? Status { get; set; }
    }

    public class Intsvalid
    {
        [Key, DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int Intsid { get; set; }
        public int ServiceMode { get; set; }
        public int IntVal1 { get; set; }
    }
}
