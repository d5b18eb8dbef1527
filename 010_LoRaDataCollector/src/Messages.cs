using System;
using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;
using System.Threading;

namespace LoRaDataCollector
{
    // The message model the collector (DataCollector, MessageParser) and the service (011) work with.

    public enum MessageFormat : byte
    {
        Unknown = 0,
        TALVITRAReport,
        TALVITRAReportExtended,
        SmallErrorPacket,
        MediumErrorPacket,
        LargeErrorPacket,
        WTRReport,
        WTRReportExtended,
        TALVITRAGroup,
        Generic,
        TALVITRAReport_Humidity,
        TALVITRAReportExtended_Humidity,
        MediumErrorPacket_Humidity,
        Odometer_Image_Start,
        Odometer_Image_Continue,
        Modbus_Transformer_Integer_Data,
        Modbus_Transformer_Float_Data,
        ServerAck,
        // The names the service (011) uses for the same formats.
        IMAGE_FRAGMENT_REQUEST = Odometer_Image_Start,
        MODBUS_TRANSFORMER_DATA_INT = Modbus_Transformer_Integer_Data,
        MODBUS_TRANSFORMER_DATA_FLOAT = Modbus_Transformer_Float_Data,
    }

    public enum RequestType : byte
    {
        NotUsed = 0,
        Acknowledged = 1,
        Response = 2,
    }

    public enum AcknowledgementType : byte
    {
        Success = 0,
        Failure = 1,
    }

    // Byte 1 of a legacy packet: the command ids MessageParser.Parse switches on.
    public enum CommandType : byte
    {
        SingleTALVITRAReporting = 0x12,
        ErrorSmall = 0x13,
        SingleTALVITRAReportingExtended = 0x14,
        ErrorMedium = 0x15,
        GroupReporting = 0x16,
        GenericReporting = 0x17,
        WTRReporting = 0x18,
        WTRReportingExtended = 0x19,
        ErrorLarge = 0x1A,
        SingleTALVITRAReporting_Humidity = 0x22,
        SingleTALVITRAReportingExtended_Humidity = 0x24,
        ErrorMedium_Humidity = 0x25,
        OdometerImageReportingStart = 0x30,
        OdometerImageReportingContinue = 0x31,
        ModbusTransformerData = 0x32,
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct LORA_TALVITRA_HEADER
    {
        public RequestType xsrvc;
        public MessageFormat msg_format;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct LORA_TALVITRA_ACK_STRUCT
    {
        public MessageFormat Format;
        public AcknowledgementType Reason;
    }

    public class BaseMessage
    {
        public LORA_TALVITRA_HEADER Header;
        public int NodeID { get; set; }
        public byte Sequence { get; set; }
        public byte RXPercent { get; set; }
        public short RSSI { get; set; }
        public int Reading { get; set; }
        public IPEndPoint Source { get; set; }
        public MessageFormat MessageFormat { get; set; }
        public int Version { get; set; }
        public RequestType RequestType { get; set; }
        public DateTime TimeStamp { get; set; } = DateTime.Now;
        public string RawMessage { get; set; }
        public int FieldCount { get; set; }
        public CommandType CommandType { get; set; }
        public int RPTFlag { get; set; }
    }

    public class ReportMessage : BaseMessage
    {
        public float EngReading { get; set; }
        public byte Units { get; set; }
        // The unit name of the index Units, as LoRaBackChannelHandler encodes it back.
        public string UnitStr
        {
            get
            {
                string[] units = LoRaBackChannelHandler.LoRaBackChannelHandler.UNIT_STRING_ARRAY;
                return Units < units.Length ? units[Units] : null;
            }
        }
    }

    public class ExtendedReportMessage : ReportMessage
    {
        public byte Battery { get; set; }
        public byte Temperature { get; set; }
        public byte Error1 { get; set; }
        public byte Error2 { get; set; }
        public byte Error3 { get; set; }
    }

    public class WTRReportMessage : ReportMessage
    {
        public int NumOfChannels { get; set; }
        public int Second_NodeID { get; set; }
        public int Third_NodeID { get; set; }
        public int Fourth_NodeID { get; set; }
        public int Second_Reading { get; set; }
        public float Second_EngReading { get; set; }
        public float Third_EngReading { get; set; }
        public float Fourth_EngReading { get; set; }
        public byte Battery { get; set; }
    }

    public class ExtendedWTRReportMessage : WTRReportMessage
    {
        public byte Temperature { get; set; }
        public byte Error1 { get; set; }
        public byte Error2 { get; set; }
        public byte Error3 { get; set; }
    }

    public class ImageReportMessage : BaseMessage
    {
        public byte ImageType { get; set; }
        public byte FragmentNumber { get; set; }
        public List<byte> Fragments { get; } = new List<byte>();
        public byte[] PayloadOnly { get; set; }
        public int ReceivedImageSize { get; set; }
        public int TotalImageLength { get; set; }
        public long DeviceAddress { get; set; }
        public byte Battery { get; set; }
        public int RasterLength { get; set; }
        public int ImageNumber { get; set; }
    }

    public class ModbusTransformerDataMessage : BaseMessage
    {
        public int NumOfRegisters { get; set; }
        public int[] EngReadingIntArray { get; set; }
        public float[] EngReadingFloatArray { get; set; }
        public byte Battery { get; set; }
    }

    public class GroupMessage : BaseMessage
    {
        public int GroupNodeID { get; set; }
    }

    public class GenericMessage : BaseMessage
    {
        public string GenericStringData { get; set; }
        public int GenricIntData { get; set; }
    }

    public class AcknowledgeMessage : BaseMessage
    {
        public MessageFormat AcknowldegeMessageType { get; set; }
    }

    // A message sent that waits for the node's ServerAck of its format and sequence number.
    public class PendingAcknowledgement
    {
        private readonly ManualResetEvent m_Acknowledged = new ManualResetEvent(false);

        public PendingAcknowledgement(MessageFormat messageFormat, short sequenceNumber)
        {
            MessageFormat = messageFormat;
            SequenceNumber = sequenceNumber;
        }

        public MessageFormat MessageFormat { get; }
        public short SequenceNumber { get; }

        public void Set()
        {
            m_Acknowledged.Set();
        }
    }

    // Packets seen per node; the sequence numbers tell how many were sent.
    public class NodeStatistcs
    {
        private byte m_CurrentSequence;
        private int m_ExpectedCount;

        public NodeStatistcs(int nodeID)
        {
        }

        public int PacketReceivedCount { get; set; }
        public byte LastSequenceSeen { get; set; }

        public byte CurrentSequence
        {
            get { return m_CurrentSequence; }
            set
            {
                m_ExpectedCount += m_ExpectedCount == 0 ? 1 : Math.Max(1, (int)(byte)(value - LastSequenceSeen));
                m_CurrentSequence = value;
            }
        }

        public byte ReceiveSuccessPercent
        {
            get { return (byte)Math.Min(100, PacketReceivedCount * 100 / Math.Max(1, m_ExpectedCount)); }
        }
    }

    public delegate void NullMessageReceivedHandler(BaseMessage message);
    public delegate void ReportMessageReceivedHandler(ReportMessage reportMessage);
    public delegate void WTRReportMessageReceivedHandler(WTRReportMessage wtrReportMessage);
    public delegate void ExtendedReportMessageReceivedHandler(ExtendedReportMessage extendedReportMessage);
    public delegate void ImageReportMessageReceivedHandler(ImageReportMessage imageReportMessage);
    public delegate void ExtendedWTRReportMessageReceivedHandler(ExtendedWTRReportMessage extendedWTRReportMessage);
    public delegate void ModbusTransformerDataMessageReceivedHandler(ModbusTransformerDataMessage modbusTransformerDataMessage);
    public delegate void GroupMessageReceivedHandler(GroupMessage groupMessage);
    public delegate void GenericMessageReceivedHandler(GenericMessage genericMessage);

    // The collector's and the service's log: 009's Log (log4net logger "LoRaDataCollector").
    public static class Log
    {
        public static void Debug(object message) { LoRaBackChannelHandler.Log.Debug(message); }
        public static void Info(object message) { LoRaBackChannelHandler.Log.Info(message); }
        public static void Error(object message) { LoRaBackChannelHandler.Log.Error(message); }
        public static void Fatal(object message) { LoRaBackChannelHandler.Log.Fatal(message); }
    }
}
