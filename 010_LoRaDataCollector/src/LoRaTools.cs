using System;
using LoRaDataCollector;

namespace LoRaTools
{
    // Byte 1 of an ENG (0x03) packet: device type (bits 5-7), device model (bits 2-4), report type (bits 0-1).
    public enum DeviceType
    {
        TALVITRA = 0,
        WTR = 1,
        Humidity = 2,
        ODO = 3,
        Modbus_Converter = 4,
    }

    public enum ReportType
    {
        Data = 0,
        Health = 1,
        Error = 2,
        OdometerImageStart = 4,
        OdometerImageContinue = 5,
    }

    // The packet helpers of MessageParser.
    public static class Utility
    {
        public static MessageFormat GetMessageFormat(CommandType commandType)
        {
            switch (commandType)
            {
                case CommandType.SingleTALVITRAReporting: return MessageFormat.TALVITRAReport;
                case CommandType.ErrorSmall: return MessageFormat.SmallErrorPacket;
                case CommandType.SingleTALVITRAReportingExtended: return MessageFormat.TALVITRAReportExtended;
                case CommandType.ErrorMedium: return MessageFormat.MediumErrorPacket;
                case CommandType.GroupReporting: return MessageFormat.TALVITRAGroup;
                case CommandType.GenericReporting: return MessageFormat.Generic;
                case CommandType.WTRReporting: return MessageFormat.WTRReport;
                case CommandType.WTRReportingExtended: return MessageFormat.WTRReportExtended;
                case CommandType.ErrorLarge: return MessageFormat.LargeErrorPacket;
                case CommandType.SingleTALVITRAReporting_Humidity: return MessageFormat.TALVITRAReport_Humidity;
                case CommandType.SingleTALVITRAReportingExtended_Humidity: return MessageFormat.TALVITRAReportExtended_Humidity;
                case CommandType.ErrorMedium_Humidity: return MessageFormat.MediumErrorPacket_Humidity;
                default: return MessageFormat.Unknown;
            }
        }

        public static MessageFormat GetMessageFormatENG(DeviceType deviceType, int deviceModel, ReportType reportType)
        {
            switch (deviceType)
            {
                case DeviceType.TALVITRA:
                    return reportType == ReportType.Data ? MessageFormat.TALVITRAReport
                        : reportType == ReportType.Health ? MessageFormat.TALVITRAReportExtended
                        : reportType == ReportType.Error ? MessageFormat.MediumErrorPacket : MessageFormat.Unknown;
                case DeviceType.WTR:
                    return reportType == ReportType.Data ? MessageFormat.WTRReport
                        : reportType == ReportType.Health ? MessageFormat.WTRReportExtended : MessageFormat.Unknown;
                case DeviceType.Humidity:
                    return reportType == ReportType.Data ? MessageFormat.TALVITRAReport_Humidity : MessageFormat.Unknown;
                case DeviceType.ODO:
                    return reportType == ReportType.OdometerImageStart ? MessageFormat.Odometer_Image_Start
                        : reportType == ReportType.OdometerImageContinue ? MessageFormat.Odometer_Image_Continue : MessageFormat.Unknown;
                case DeviceType.Modbus_Converter:
                    if (reportType != ReportType.Data)
                        return MessageFormat.Unknown;
                    return deviceModel == 0 ? MessageFormat.Modbus_Transformer_Integer_Data : MessageFormat.Modbus_Transformer_Float_Data;
                default:
                    return MessageFormat.Unknown;
            }
        }

        // Four bytes, most significant first, as an IEEE 754 single.
        public static float GetIEEE754Float(byte[] bytes)
        {
            byte[] value = (byte[])bytes.Clone();
            if (BitConverter.IsLittleEndian)
                Array.Reverse(value);
            return BitConverter.ToSingle(value, 0);
        }
    }
}
