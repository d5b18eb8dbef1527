/*
 * Turns raw LoRa uplink byte arrays into typed report messages. Four static entry points each read
 * a different wire layout: Parse picks it from a command byte at index 1, ParseENG from bit fields
 * packed into that byte, ParseODO from one bit of it, and ParseModbus from the packet length. Each
 * one then asks Utility for a MessageFormat and switches on it. Every branch checks the length it
 * needs, fills a message with node ID, readings, sequence, battery and a signed RSSI, and returns
 * null for input that is too short or a format it does not handle. Odometer image packets share
 * state across calls through Device_ImageInfo: a start packet must be parsed before its continue
 * packets, which copy its header data and add to its running byte count.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using LoRaTools;

namespace LoRaDataCollector
{
    /// <summary>
    /// Class MessageParser
    /// </summary>
    public class MessageParser
    {
        /// <summary>
        /// Start-packet state for each odometer image, keyed by the 32-bit DeviceAddress read from
        /// the last four bytes of the packet. ParseODO writes an entry for every start packet,
        /// replacing any earlier one for that address. Continue packets read the entry and update
        /// its fragment list and ReceivedImageSize. Nothing in this class removes an entry.
        /// </summary>
        static internal Dictionary<long, ImageReportMessage> Device_ImageInfo = new Dictionary<long, ImageReportMessage>();

        /// <summary>
        /// Bytes of a ParseENG WTR data packet that are not channel readings. What remains, divided
        /// by 4, gives the channel count: a 21-byte packet gives (21 - 13) / 4 = 2 channels.
        /// </summary>
        const int WTR_DATA_NON_RESULT_BYTES = 13;
        /// <summary>
        /// Same role for WTR health packets, which carry two more non-reading bytes, so a 23-byte
        /// packet gives (23 - 15) / 4 = 2 channels.
        /// </summary>
        const int WTR_HEALTH_NON_RESULT_BYTES = 15;
        /// <summary>
        /// Bytes of a Modbus packet that are not register data. ParseModbus also rejects any packet
        /// shorter than this.
        /// </summary>
        const int MODBUS_TRANSFORMER_DATA_NON_RESULT_BYTES = 8;

        const int MODBUS_FIRST_NODEID_IDX = 1;
        /// <summary>
        /// Index of the single byte that ParseModbus uses as the whole NodeID.
        /// </summary>
        const int MODBUS_SECOND_NODEID_IDX = 2;

        const int V3_SEQUENCE_IDX = 6;
        const int V3_THIRD_ID_IDX = 5;
        const int V3_SECOND_ID_IDX = 4;
        const int V3_FIRST_ID_IDX = 3;
        const int V3_FW_IDX = 2;
        const int V3_TYPE_IDX = 1;

        /// <summary>
        /// Byte positions in an odometer start packet. Index 1 is the header: its bit 4 selects
        /// start or continue and gives ImageType, and its low nibble is the fragment number.
        /// </summary>
        const int ODO_HDR_IDX = 1;
        const int ODO_FIRST_ID_IDX = 2;
        const int ODO_SECOND_ID_IDX = 3;
        const int ODO_THIRD_ID_IDX = 4;
        const int ODO_MSB_IMAGE_LENGTH_IDX = 5;
        const int ODO_LSB_IMAGE_LENGTH_IDX = 6;
        const int ODO_STATUS_IDX = 7;
        const int ODO_IMAGE_NUMBER_IDX = 8;
        const int ODO_RASTER_IDX = 9;
        const int ODO_START_PAY_SIZE_IDX = 10;
        /// <summary>
        /// In a continue packet the payload size sits at index 2, directly after the header, since
        /// the continue layout has none of the start packet's ID, length, status, image or raster
        /// bytes.
        /// </summary>
        const int ODO_CONTI_PAY_SIZE_IDX = 2;

        /// <summary>
        /// Offsets added to a base NodeID to form the IDs of extra channels on multi-channel WTR
        /// packets. For base 0x000123 the second channel gets 0x400123, the third 0x800123 and the
        /// fourth 0xC00123.
        /// </summary>
        const int SECOND_NODEID_INCREMENT = 0x400000;
        const int THIRD_NODEID_INCREMENT = 0x800000;
        const int FOURTH_NODEID_INCREMENT = 0xC00000;

        /// <summary>
        /// Decodes packets whose byte 1 is a CommandType. Utility maps that code to a
        /// MessageFormat, and the matching case reads fixed byte positions. Node IDs in this layout
        /// are three bytes, most significant first. Each case returns null when the packet is
        /// shorter than its highest index needs, and any format without a case also yields null.
        /// </summary>
        public static BaseMessage Parse(byte[] fields, string messageStr)
        {
            MessageFormat format = MessageFormat.Unknown;

            // Rejects anything too short to hold the command byte at index 1 plus one more byte.
            // Each case below then checks its own minimum.
            if (fields.Length < 3)
            {
                format = MessageFormat.Unknown;
                return null;
            }

            // The cast succeeds for any byte value, even one CommandType does not name. The format
            // that results decides whether any case handles it.
            var commandType = (CommandType)fields[1];

            format = Utility.GetMessageFormat(commandType);
            switch (format)
            {
                #region TALVITRA Reporting
                case MessageFormat.TALVITRAReport:
                    {
                        // The highest index read is 10, so 11 bytes is the minimum.
                        if (fields.Length < 11)
                        {
                            return null;
                        }
                        // Node ID from bytes 8..10, most significant first: 0x01, 0x02, 0x03 give
                        // 0x010203. Reading is a 16-bit big-endian value from bytes 3 and 4, so
                        // 0x01, 0xF4 give 500.
                        var report = new ReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = (fields[8] << 16) | (fields[9] << 8) | (fields[10]),
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = (fields[3] << 8) | fields[4],
                            Sequence = fields[5],
                            RPTFlag = 0,
                        };

                        // RSSI arrives as one two's-complement byte. Values above 0x7F are shifted
                        // down by 256, so 0xC8 (200) becomes -56 while 0x40 stays 64. Every branch
                        // below repeats this conversion.
                        report.RSSI = fields[6] > 0x7f ? (short)(fields[6] - 256) : fields[6];
                        Log.Info("TALVITRA CommandID = 0x12");
                        return report;
                    }
                case MessageFormat.TALVITRAReportExtended:
                    {
                        if (fields.Length < 13)
                        {
                            return null;
                        }
                        // The extended layout adds battery at 6 and temperature at 7, which pushes
                        // RSSI to 8 and the node ID to 10..12. The three error fields are set to
                        // zero below because this layout has no error bytes.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = (fields[10] << 16) | fields[11] << 8 | fields[12],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[3] << 8 | fields[4],
                            Sequence = fields[5],
                            Battery = fields[6],
                            Temperature = fields[7],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[8] > 0x7f ? (short)(fields[8] - 256) : fields[8];
                        extendedReport.Error1 = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("TALVITRA CommandID = 0x14");
                        return extendedReport;
                    }
                case MessageFormat.SmallErrorPacket:
                    {
                        if (fields.Length < 12)
                        {
                            return null;
                        }
                        // The small error packet has no reading, so Reading is 0. The sequence
                        // moves to byte 3 and an error code takes byte 4, ahead of battery,
                        // temperature and RSSI at 5..7.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[9] << 16 | fields[10] << 8 | fields[11],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = 0,
                            Sequence = fields[3],
                            Error1 = fields[4],
                            Battery = fields[5],
                            Temperature = fields[6],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[7] > 0x7f ? (short)(fields[7] - 256) : fields[7];
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("Small Error CommandID = 0x13");
                        return extendedReport;
                    }
                case MessageFormat.MediumErrorPacket:
                    {
                        if (fields.Length < 14)
                        {
                            return null;
                        }
                        // The medium error packet keeps sequence and error code at 3 and 4 and
                        // adds a 16-bit reading at 5..6. This places battery at 7, temperature at
                        // 8, RSSI at 9 and the node ID at 11..13.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[11] << 16 | fields[12] << 8 | fields[13],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[5] << 8 | fields[6],
                            Sequence = fields[3],
                            Error1 = fields[4],
                            Battery = fields[7],
                            Temperature = fields[8],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[9] > 0x7f ? (short)(fields[9] - 256) : fields[9];
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("Medium Error CommandID = 0x15");
                        return extendedReport;
                    }
                case MessageFormat.LargeErrorPacket:
                    {
                        if (fields.Length < 15)
                        {
                            return null;
                        }
                        // The large error packet adds two more error codes at 9 and 10, which go
                        // into Error2 and Error3 below. This moves RSSI to 11 and the node ID to
                        // 12..14, so 15 bytes are required.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[12] << 16 | fields[13] << 8 | fields[14],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[5] << 8 | fields[6],
                            Sequence = fields[3],
                            Error1 = fields[4],
                            Battery = fields[7],
                            Temperature = fields[8],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[11] > 0x7f ? (short)(fields[11] - 256) : fields[11];
                        extendedReport.Error2 = fields[9];
                        extendedReport.Error3 = fields[10];
                        Log.Info("Large Error CommandID = 0x1A");
                        return extendedReport;
                    }
                #endregion

                #region WTR Reporting
                case MessageFormat.WTRReport:
                    {
                        if (fields.Length < 13)
                        {
                            return null;
                        }
                        // Two-channel WTR layout: sequence at 3, two 16-bit big-endian readings at
                        // 4..5 and 6..7, RSSI at 8 and node ID at 10..12.
                        var report = new WTRReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = (fields[10] << 16) | (fields[11] << 8) | (fields[12]),
                        };
                        // The packet carries no ID for the second channel. It is derived by adding
                        // SECOND_NODEID_INCREMENT to the base ID.
                        report.Second_NodeID = report.NodeID + SECOND_NODEID_INCREMENT;
                        report.MessageFormat = format;
                        report.FieldCount = fields.Length;
                        report.NumOfChannels = 2;
                        report.RequestType = RequestType.NotUsed;
                        report.Reading = (fields[4] << 8) | fields[5];
                        report.Second_Reading = (fields[6] << 8) | fields[7];
                        report.Sequence = fields[3];
                        report.RPTFlag = 0;
                        report.RSSI = fields[8] > 0x7f ? (short)(fields[8] - 256) : fields[8];
                        Log.Info("WTR CommandID = 0x18");
                        return report;
                    }
                case MessageFormat.WTRReportExtended:
                    {
                        if (fields.Length < 15)
                        {
                            return null;
                        }
                        // Same as the two-channel WTR layout, with battery at 8 and temperature at
                        // 9 inserted. This shifts RSSI to 10 and the node ID to 12..14.
                        var extendedReport = new ExtendedWTRReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[12] << 16 | fields[13] << 8 | fields[14],
                        };
                        extendedReport.Second_NodeID = extendedReport.NodeID + SECOND_NODEID_INCREMENT;
                        extendedReport.MessageFormat = format;
                        extendedReport.FieldCount = fields.Length;
                        extendedReport.NumOfChannels = 2;
                        extendedReport.RequestType = RequestType.NotUsed;
                        extendedReport.Reading = fields[4] << 8 | fields[5];
                        extendedReport.Second_Reading = fields[6] << 8 | fields[7];
                        extendedReport.Sequence = fields[3];
                        extendedReport.Battery = fields[8];
                        extendedReport.Temperature = fields[9];
                        extendedReport.RPTFlag = 0;

                        extendedReport.RSSI = fields[10] > 0x7f ? (short)(fields[10] - 256) : fields[10];
                        extendedReport.Error1 = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("WTR CommandID = 0x19");
                        return extendedReport;
                    }
                #endregion

                #region Group Reporting
                case MessageFormat.TALVITRAGroup:
                    {
                        if (fields.Length < 9)
                        {
                            return null;
                        }
                        // Group packets carry a group ID at 3 and a sequence at 4, then the node
                        // ID at 6..8. No RSSI, battery or reading is set on this message.
                        var groupMsg = new GroupMessage
                        {
                            RawMessage = messageStr,
                            NodeID = (fields[6] << 16) | (fields[7] << 8) | (fields[8]),
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            GroupNodeID = fields[3],
                            Sequence = fields[4],
                        };
                        return groupMsg;
                    }
                #endregion

                #region Generic Reporting
                case MessageFormat.Generic:
                    {
                        if (fields.Length < 9)
                        {
                            return null;
                        }
                        // GenericStringData holds byte 3 as decimal text, so 0x2A becomes "42".
                        // GenricIntData keeps byte 4 as a number.
                        var genericMsg = new GenericMessage
                        {
                            RawMessage = messageStr,
                            NodeID = (fields[6] << 16) | (fields[7] << 8) | (fields[8]),
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            GenericStringData = fields[3].ToString(),
                            GenricIntData = fields[4]
                        };
                        return genericMsg;
                    }
                #endregion

                #region Humidity Reporting
                case MessageFormat.TALVITRAReport_Humidity:
                    {
                        if (fields.Length < 11)
                        {
                            return null;
                        }
                        // The humidity report reads a 24-bit big-endian reading from bytes 2..4:
                        // 0x01, 0x00, 0x64 give 65636. The remaining positions match the plain
                        // report.
                        var report = new ReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[8] << 16 | fields[9] << 8 | fields[10],
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[2] << 16 | fields[3] << 8 | fields[4],
                            Sequence = fields[5],
                            RPTFlag = 0,
                        };

                        report.RSSI = fields[6] > 0x7f ? (short)(fields[6] - 256) : fields[6];
                        Log.Info("TALVITRA HT CommandID = 0x22");
                        return report;
                    }
                case MessageFormat.TALVITRAReportExtended_Humidity:
                    {
                        if (fields.Length < 13)
                        {
                            return null;
                        }
                        // The extended humidity layout matches the extended report at 6..12, but
                        // its reading is the 24-bit value from 2..4.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[10] << 16 | fields[11] << 8 | fields[12],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[2] << 16 | fields[3] << 8 | fields[4],
                            Sequence = fields[5],
                            Battery = fields[6],
                            Temperature = fields[7],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[8] > 0x7f ? (short)(fields[8] - 256) : fields[8];
                        extendedReport.Error1 = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("TALVITRA HT CommandID = 0x24");
                        return extendedReport;
                    }
                case MessageFormat.MediumErrorPacket_Humidity:
                    {
                        if (fields.Length < 14)
                        {
                            return null;
                        }
                        // This reading takes its high byte from byte 2 and its lower two bytes
                        // from 5 and 6, passing over the sequence and error code at 3 and 4. For
                        // example, 0x00, 0x01, 0x2C give 300.
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            NodeID = fields[11] << 16 | fields[12] << 8 | fields[13],
                            CommandType = commandType,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Reading = fields[2] << 16 | fields[5] << 8 | fields[6],
                            Sequence = fields[3],
                            Error1 = fields[4],
                            Battery = fields[7],
                            Temperature = fields[8],
                            RPTFlag = 0,
                        };

                        extendedReport.RSSI = fields[9] > 0x7f ? (short)(fields[9] - 256) : fields[9];
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        Log.Info("Medium Error HT CommandID = 0x25");
                        return extendedReport;
                    }
                // Formats without a case, Unknown included, reach the null return below.
                default:
                    break;
                #endregion
            }
            return null;
        }

        /// <summary>
        /// Decodes the packed-header layout. Byte 1 holds device type, model and event type as bit
        /// fields, and Utility turns them into a MessageFormat. Node IDs are three bytes taken in
        /// the order 4, 5, 3. Most readings are 4-byte IEEE 754 floats. Each case checks the length
        /// only against its RSSI index, the highest one it reads. Messages are tagged Version 30,
        /// or 25 for humidity.
        /// </summary>
        public static BaseMessage ParseENG(byte[] fields, string messageStr)
        {
            MessageFormat format = MessageFormat.Unknown;

            // Eight bytes cover indexes 3..6. Every case reads these while building its message,
            // before its own length check.
            if (fields.Length < 8)
            {
                format = MessageFormat.Unknown;
                return null;
            }

            // Bits 7..5 give the device type, bits 4..2 the model and bits 1..0 the event. For
            // example, 0xA6 (1010 0110) gives type 5, model 1 and event 2.
            var deviceType = (DeviceType)((fields[1] >> 5) & 0x7);
            var deviceModel = (fields[1] >> 2) & 0x7;
            var eventType = (ReportType)(fields[1] & 0x3);

            format = Utility.GetMessageFormatENG(deviceType, deviceModel, eventType);
            switch (format)
            {
                #region TALVITRA Reporting
                case MessageFormat.TALVITRAReport:
                    {
                        // With bytes 3, 4, 5 = 0x01, 0x12, 0x34 the node ID is 0x123401. Byte 3 is
                        // the least significant, unlike the big-endian IDs in Parse.
                        var report = new ReportMessage
                        {
                            RawMessage = messageStr,
                            Version = 30,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.SingleTALVITRAReporting,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        // Data layout: a float reading at 7..10, units at 11 and RSSI at 12.
                        // Requiring more than 12 bytes covers every index read.
                        var readingIdx = 7;
                        var rssiIdx = 12;
                        var unitsIdx = 11;

                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        // The four bytes are copied in wire order, and Utility.GetIEEE754Float
                        // turns them into the float reading.
                        byte[] reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                        report.EngReading = Utility.GetIEEE754Float(reading);
                        report.Units = fields[unitsIdx];
                        report.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        report.RPTFlag = 0;

                        Log.Info("TALVITRA Packet = Data");
                        return report;
                    }
                case MessageFormat.TALVITRAReportExtended:
                    {
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            Version = 30,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.SingleTALVITRAReportingExtended,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        // The health layout adds battery at 12, between units and RSSI, so at
                        // least 14 bytes are needed.
                        var readingIdx = 7;
                        var rssiIdx = 13;
                        var unitsIdx = 11;
                        var batteryIdx = 12;

                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        byte[] reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                        extendedReport.EngReading = Utility.GetIEEE754Float(reading);
                        extendedReport.Units = fields[unitsIdx];
                        extendedReport.Battery = fields[batteryIdx];
                        extendedReport.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        extendedReport.RPTFlag = 0;
                        extendedReport.Error1 = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;

                        Log.Info("TALVITRA Packet = Health");
                        return extendedReport;
                    }
                case MessageFormat.MediumErrorPacket:
                    {
                        var extendedReport = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            Version = 30,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.ErrorMedium,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        // The error layout inserts an error code at 13 after battery, moving RSSI
                        // to 14. Only Error1 comes from the packet; the other two are zeroed.
                        var readingIdx = 7;
                        var rssiIdx = 14;
                        var unitsIdx = 11;
                        var batteryIdx = 12;
                        var errorIdx = 13;

                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        byte[] reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                        extendedReport.EngReading = Utility.GetIEEE754Float(reading);
                        extendedReport.Units = fields[unitsIdx];
                        extendedReport.Battery = fields[batteryIdx];
                        extendedReport.Error1 = fields[errorIdx];
                        extendedReport.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        extendedReport.RPTFlag = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;

                        Log.Info("Medium Error CommandID = 0x15");
                        return extendedReport;
                    }

                #endregion

                #region WTR Reporting
                case MessageFormat.WTRReport:
                    {
                        // The channel count is how many 4-byte readings fit after the 13 fixed
                        // bytes. The packet length alone therefore decides how many readings are
                        // decoded.
                        var report = new WTRReportMessage()
                        {
                            Version = 30,
                            RawMessage = messageStr,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.WTRReporting,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            NumOfChannels = (fields.Length - WTR_DATA_NON_RESULT_BYTES) / 4,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        var readingIdx = 7;
                        // Each channel past the first shifts units, battery and RSSI by 4 bytes.
                        // With 2 channels the offset is 4, giving units 15, battery 16 and RSSI
                        // 17, so a 21-byte packet passes the check. Counts outside 1..4 use offset
                        // 0 and fill no reading.
                        var channelOffset = (report.NumOfChannels >= 1 && report.NumOfChannels <= 4) ? (report.NumOfChannels - 1) * 4 : 0;
                        var rssiIdx = 13 + channelOffset;
                        var unitsIdx = 11 + channelOffset;
                        var batteryIdx = 12 + channelOffset;

                        // This also guards the reading bytes. For n channels the last reading byte
                        // is 6 + 4n, which always lies below rssiIdx = 9 + 4n.
                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        // Readings lie 4 bytes apart from index 7, one per channel, in channel
                        // order; the branch taken depends only on NumOfChannels.
                        byte[] reading = new byte[4];
                        if (report.NumOfChannels == 1)
                        {
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            report.EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (report.NumOfChannels == 2)
                        {
                            // The second channel's ID is derived from the base node ID, and its
                            // reading follows the first at bytes 11..14.
                            report.Second_NodeID = report.NodeID + SECOND_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            report.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            report.Second_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (report.NumOfChannels == 3)
                        {
                            // The third channel's ID adds THIRD_NODEID_INCREMENT to the base, and
                            // its reading comes from bytes 15..18.
                            report.Third_NodeID = report.NodeID + THIRD_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            report.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            report.Second_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 8], fields[readingIdx + 9], fields[readingIdx + 10], fields[readingIdx + 11] };
                            report.Third_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (report.NumOfChannels == 4)
                        {
                            // The fourth channel's ID adds FOURTH_NODEID_INCREMENT to the base,
                            // and its reading comes from bytes 19..22.
                            report.Fourth_NodeID = report.NodeID + FOURTH_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            report.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            report.Second_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 8], fields[readingIdx + 9], fields[readingIdx + 10], fields[readingIdx + 11] };
                            report.Third_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 12], fields[readingIdx + 13], fields[readingIdx + 14], fields[readingIdx + 15] };
                            report.Fourth_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        // Units, battery and RSSI come from the positions shifted past the
                        // readings.
                        report.Units = fields[unitsIdx];                        
                        report.Battery = fields[batteryIdx];
                        report.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        report.RPTFlag = 0;

                        Log.Info("WTR Packet = Data");
                        return report;
                    }
                case MessageFormat.WTRReportExtended:
                    {
                        // Health packets reserve 15 fixed bytes, so a 23-byte packet has 2
                        // channels. Apart from that, the index arithmetic below matches the data
                        // case.
                        var extendedReport = new ExtendedWTRReportMessage
                        {
                            Version = 30,
                            RawMessage = messageStr,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.WTRReportingExtended,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            NumOfChannels = (fields.Length - WTR_HEALTH_NON_RESULT_BYTES) / 4,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        var readingIdx = 7;
                        // As in the data case, the offset (channels − 1) × 4 moves units, battery
                        // and RSSI past the extra readings. With 2 channels they land at 15, 16
                        // and 17.
                        var channelOffset = (extendedReport.NumOfChannels >= 1 && extendedReport.NumOfChannels <= 4) ? (extendedReport.NumOfChannels - 1) * 4 : 0;
                        var rssiIdx = 13 + channelOffset;
                        var unitsIdx = 11 + channelOffset;
                        var batteryIdx = 12 + channelOffset;

                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        byte[] reading = new byte[4];
                        if (extendedReport.NumOfChannels == 1)
                        {
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            extendedReport.EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (extendedReport.NumOfChannels == 2)
                        {
                            extendedReport.Second_NodeID = extendedReport.NodeID + SECOND_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            extendedReport.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx+4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            extendedReport.Second_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (extendedReport.NumOfChannels == 3)
                        {
                            extendedReport.Third_NodeID = extendedReport.NodeID + THIRD_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            extendedReport.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            extendedReport.Second_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 8], fields[readingIdx + 9], fields[readingIdx + 10], fields[readingIdx + 11] };
                            extendedReport.Third_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        else if (extendedReport.NumOfChannels == 4)
                        {
                            extendedReport.Fourth_NodeID = extendedReport.NodeID + FOURTH_NODEID_INCREMENT;
                            reading = new byte[4] { fields[readingIdx], fields[readingIdx + 1], fields[readingIdx + 2], fields[readingIdx + 3] };
                            extendedReport.EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 4], fields[readingIdx + 5], fields[readingIdx + 6], fields[readingIdx + 7] };
                            extendedReport.Second_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 8], fields[readingIdx + 9], fields[readingIdx + 10], fields[readingIdx + 11] };
                            extendedReport.Third_EngReading = Utility.GetIEEE754Float(reading);

                            reading = new byte[4] { fields[readingIdx + 12], fields[readingIdx + 13], fields[readingIdx + 14], fields[readingIdx + 15] };
                            extendedReport.Fourth_EngReading = Utility.GetIEEE754Float(reading);
                        }
                        extendedReport.Units = fields[unitsIdx];
                        extendedReport.Battery = fields[batteryIdx];
                        extendedReport.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        // This layout has no error bytes, so all three error fields are cleared.
                        extendedReport.Error1 = 0;
                        extendedReport.Error2 = 0;
                        extendedReport.Error3 = 0;
                        extendedReport.RPTFlag = 0;

                        Log.Info("WTR Packet = Health");
                        return extendedReport;
                    }

                #endregion

                #region Humidity Reporting
                case MessageFormat.TALVITRAReport_Humidity:
                    {
                        // In this layout the humidity reading is a 24-bit big-endian integer at
                        // 7..9, stored in Reading rather than as a float. The message is tagged
                        // Version 25.
                        var report = new ExtendedReportMessage
                        {
                            RawMessage = messageStr,
                            Version = 25,
                            NodeID = fields[4] << 16 | fields[5] << 8 | fields[3],
                            CommandType = CommandType.SingleTALVITRAReporting,
                            MessageFormat = format,
                            FieldCount = fields.Length,
                            RequestType = RequestType.NotUsed,
                            Sequence = fields[6],
                        };

                        var readingIdx = 7;
                        // Units, battery and RSSI sit at 10, 11 and 12, directly after the 3-byte
                        // reading, so 13 bytes are needed.
                        var unitsIdx = 10;
                        var batteryIdx = 11;
                        var rssiIdx = 12;

                        if (fields.Length <= rssiIdx)
                        {
                            return null;
                        }

                        // For example, bytes 0x00, 0x03, 0xE8 give 1000.
                        report.Reading = fields[readingIdx] << 16 | fields[readingIdx + 1] << 8 | fields[readingIdx + 2];
                        report.Units = fields[unitsIdx];
                        report.Battery = fields[batteryIdx];
                        report.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                        report.RPTFlag = 0;
                        report.Error1 = 0;
                        report.Error2 = 0;
                        report.Error3 = 0;

                        Log.Info("TALVITRA HT CommandID = 0x22");
                        return report;
                    }

                #endregion

                default:
                    break;
            }
            return null;
        }

        /// <summary>
        /// Decodes odometer image packets, which arrive as one start packet followed by continue
        /// packets for the same DeviceAddress. Bit 4 of byte 1 picks the type. A start packet
        /// records its header in Device_ImageInfo. Each continue packet must find that record, take
        /// NodeID, Version, battery and image details from it, and add its payload length to the
        /// running total. Both types end with five trailer bytes: RSSI, then a 4-byte big-endian
        /// DeviceAddress, with the payload directly before them.
        /// </summary>
        public static BaseMessage ParseODO(byte[] fields, string messageStr)
        {
            MessageFormat format = MessageFormat.Unknown;
            if (fields.Length < 3)
            {
                format = MessageFormat.Unknown;
                return null;
            }

            var deviceType = DeviceType.ODO;
            // Bit 4 of the header is 0 for a start packet and 1 for a continue packet. The model
            // passed to Utility is always 0.
            var deviceModel = (fields[1] >> 4) & 0x1;
            var eventType = deviceModel == 0 ? ReportType.OdometerImageStart : ReportType.OdometerImageContinue;

            format = Utility.GetMessageFormatENG(deviceType, 0, eventType);
            switch (format)
            {
                #region ODO START Reporting
                case MessageFormat.Odometer_Image_Start:
                    {
                        // Byte 10 must exist, and the declared payload plus the 5 trailer bytes
                        // must fit in the packet. Otherwise the copy below would run outside the
                        // array.
                        if (fields.Length <= ODO_START_PAY_SIZE_IDX || fields[ODO_START_PAY_SIZE_IDX] + 5 > fields.Length)
                        {
                            Log.Error("TALVITRA Odometer Start Packet Length Does Not Match Payload Size.");
                            return null;
                        }
                        ImageReportMessage message = new ImageReportMessage();
                        message.RawMessage = messageStr;
                        message.CommandType = CommandType.OdometerImageReportingStart;
                        message.MessageFormat = format;
                        message.FieldCount = fields.Length;
                        message.RequestType = RequestType.NotUsed;
                        message.ImageType = (byte)((fields[ODO_HDR_IDX] >> 4) & 0x1);
                        // The low nibble of the header is the fragment number, so 0 to 15. It
                        // seeds the fragment list that continue packets check for duplicates.
                        message.FragmentNumber = (byte)(fields[ODO_HDR_IDX] & 0xF);
                        message.Fragments.Clear();
                        message.Fragments.Add(message.FragmentNumber);
                        message.PayloadOnly = new byte[fields[ODO_START_PAY_SIZE_IDX]];
                        // The payload is located from the end of the packet, not from a fixed
                        // offset. With 40 bytes and a size of 20, it is copied from indexes
                        // 15..34, RSSI is byte 35 and the address is bytes 36..39.
                        Array.Copy(fields, message.FieldCount - (fields[ODO_START_PAY_SIZE_IDX] + 5), message.PayloadOnly, 0, fields[ODO_START_PAY_SIZE_IDX]);
                        // The start payload's length begins the running byte count that continue
                        // packets add to.
                        message.ReceivedImageSize = message.PayloadOnly.Length;
                        var rssiStart = message.FieldCount - 5;
                        // Same two's-complement RSSI conversion as the other parsers, stored here
                        // as an sbyte.
                        message.RSSI = fields[rssiStart] > 0x7f ? (sbyte)(fields[rssiStart] - 256) : (sbyte)fields[rssiStart];
                        var baseIdx = message.FieldCount - 4;
                        message.DeviceAddress = (fields[baseIdx]<<24)|(fields[baseIdx+1]<<16)|(fields[baseIdx+2]<<8)|(fields[baseIdx+3]);
                        message.RPTFlag = 0;

                        // The status byte is used twice: its high nibble becomes the version, and
                        // the whole byte drives the battery percentage below.
                        message.Version = (byte)(fields[ODO_STATUS_IDX] >> 4);
                        // Byte order 3, 4, 2, as in ParseENG, with ODO_FIRST_ID_IDX as the least
                        // significant byte.
                        message.NodeID = (fields[ODO_SECOND_ID_IDX] << 16) | (fields[ODO_THIRD_ID_IDX] << 8) | (fields[ODO_FIRST_ID_IDX]);
                        // A 16-bit big-endian image length: 0x01, 0x2C give 300 bytes. Continue
                        // packets compare their running total against it.
                        message.TotalImageLength = fields[ODO_MSB_IMAGE_LENGTH_IDX]<<8|fields[ODO_LSB_IMAGE_LENGTH_IDX];

                        // Raw values 24..170 map linearly onto 0..100 percent; below 24 clamps to
                        // 0 and above 170 to 100. For example, 97 gives (97 − 24) × 100 / 146 = 50
                        // after integer division.
                        byte battery = fields[ODO_STATUS_IDX];
                        if (battery > (24 + 146))
                        {
                            message.Battery = 100;
                        }
                        else if (battery < 24)
                        {
                            message.Battery = 0;
                        }
                        else
                        {
                            int battery_voltage = ((battery - 24) * 100) / (146);
                            message.Battery = (byte)(battery_voltage);
                        }

                        message.RasterLength = fields[ODO_RASTER_IDX];
                        message.ImageNumber = fields[ODO_IMAGE_NUMBER_IDX];

                        // Stored by address, so a new start packet from the same device replaces
                        // the previous record, including its fragment list and byte count.
                        Device_ImageInfo[message.DeviceAddress] = message;
                        Log.Info("TALVITRA Odometer Packet = Start");
                        return message;
                    }
                #endregion

                #region ODO Continue Reporting
                case MessageFormat.Odometer_Image_Continue:
                    {
                        // Checks that the payload size at index 2 plus the 5 trailer bytes fits in
                        // the packet before any copy.
                        if (fields[ODO_CONTI_PAY_SIZE_IDX] + 5 > fields.Length)
                        {
                            Log.Error("TALVITRA Odometer Continue Packet Length Does Not Match Payload Size.");
                            return null;
                        }
                        ImageReportMessage message = new ImageReportMessage();
                        message.RawMessage = messageStr;
                        message.CommandType = CommandType.OdometerImageReportingContinue;
                        message.MessageFormat = format;
                        message.FieldCount = fields.Length;
                        message.RequestType = RequestType.NotUsed;
                        message.ImageType = (byte)((fields[ODO_HDR_IDX] >> 4) & 0x1);
                        message.FragmentNumber = (byte)(fields[ODO_HDR_IDX] & 0xF);
                        // The continue payload sits directly before the same 5-byte trailer as in
                        // the start packet.
                        message.PayloadOnly = new byte[fields[ODO_CONTI_PAY_SIZE_IDX]];
                        Array.Copy(fields, message.FieldCount - (fields[ODO_CONTI_PAY_SIZE_IDX] + 5), message.PayloadOnly, 0, fields[ODO_CONTI_PAY_SIZE_IDX]);
                        var rssiStart = message.FieldCount - 5;
                        message.RSSI = fields[rssiStart] > 0x7f ? (sbyte)(fields[rssiStart] - 256) : (sbyte)fields[rssiStart];
                        var baseIdx = message.FieldCount - 4;
                        message.DeviceAddress = (fields[baseIdx] << 24) | (fields[baseIdx + 1] << 16) | (fields[baseIdx + 2] << 8) | (fields[baseIdx + 3]);
                        message.RPTFlag = 0;

                        // Without a stored start record there is no node ID, version or total
                        // length to attach, so the packet is dropped.
                        if (!Device_ImageInfo.ContainsKey(message.DeviceAddress))
                        {
                            Log.Error("TALVITRA Odometer Continue Packet Arrived Before Start Packet.");
                            return null;
                        }

                        var startInfo = Device_ImageInfo[message.DeviceAddress];
                        if (startInfo == null)
                        {
                            Log.Error("TALVITRA Odometer Continue Packet Arrived But Info from Start Packet Not Available.");
                            return null;
                        }
                        // Header data comes from the start record; this packet contributes only
                        // its payload length. If the record holds 20 of 300 bytes and this payload
                        // is 30, ReceivedImageSize becomes 50.
                        message.Version = startInfo.Version;
                        message.NodeID = startInfo.NodeID;
                        message.TotalImageLength = startInfo.TotalImageLength;
                        message.ReceivedImageSize = startInfo.ReceivedImageSize + message.PayloadOnly.Length;
                        // A fragment number already in the record's list counts as a duplicate and
                        // is rejected without changing the running total.
                        if (startInfo.Fragments.Contains(message.FragmentNumber))
                        {
                            Log.Error("Duplicate of TALVITRA Odometer Continue Packet May Have Arrived -- Same fragment number.");
                            return null;
                        }
                        // Adding the fragment number to the shared record is what lets later
                        // repeats of it be caught.
                        startInfo.Fragments.Add(message.FragmentNumber);
                        // A total beyond the declared image length is rejected, and the stored
                        // count is left as it was.
                        if (message.ReceivedImageSize > message.TotalImageLength)
                        {
                            Log.Error("Duplicate of TALVITRA Odometer Continue Packet May Have Arrived -- Too much image data.");
                            return null;
                        }
                        // The stored count advances only after both checks pass, so the next
                        // continue packet adds to this total.
                        startInfo.ReceivedImageSize = message.ReceivedImageSize;
                        message.Battery = startInfo.Battery;
                        message.RasterLength = startInfo.RasterLength;
                        message.ImageNumber = startInfo.ImageNumber;
                        Log.Info("TALVITRA Odometer Packet = Continue");
                        return message;
                    }
                #endregion
                default:
                    break;
            }
            return null;
        }

        /// <summary>
        /// Decodes Modbus converter packets. The packet length picks the model, which Utility turns
        /// into an integer or a float register format. Register data starts at index 3 and fills
        /// everything except the 8 non-data bytes, as 2-byte integers or 4-byte floats. A packet
        /// whose registers are all zero yields null instead of a message.
        /// </summary>
        public static BaseMessage ParseModbus(byte[] fields, string messageStr)
        {
            MessageFormat format = MessageFormat.Unknown;

            if (fields.Length < 5)
            {
                format = MessageFormat.Unknown;
                return null;
            }

            var deviceType = DeviceType.Modbus_Converter;
            // Length alone separates the two layouts: a 41-byte packet is model 1 and a 40-byte
            // packet is model 0.
            var deviceModel = fields.Length > 40 ? 1 : 0;
            var eventType = ReportType.Data;

            format = Utility.GetMessageFormatENG(deviceType, deviceModel, eventType);
            switch (format)
            {
                #region Transformer Reporting
                case MessageFormat.Modbus_Transformer_Integer_Data:
                case MessageFormat.Modbus_Transformer_Float_Data:
                    {
                        if (fields.Length < MODBUS_TRANSFORMER_DATA_NON_RESULT_BYTES)
                        {
                            return null;
                        }
                        ModbusTransformerDataMessage message = new ModbusTransformerDataMessage();
                        message.Version = 30;
                        message.RawMessage = messageStr;
                        // The node ID is the single byte at index 2, so it ranges from 0 to 255.
                        message.NodeID = fields[MODBUS_SECOND_NODEID_IDX];

                        message.CommandType = CommandType.ModbusTransformerData;
                        message.MessageFormat = format;
                        message.FieldCount = fields.Length;
                        message.RequestType = RequestType.NotUsed;

                        var dataStartIdx = 3;
                        // Starts true and stays true only while every decoded register is zero.
                        var allRegZero = true;

                        if (message.MessageFormat == MessageFormat.Modbus_Transformer_Integer_Data)
                        {
                            // Integer registers are 16-bit big-endian pairs. A 20-byte packet
                            // holds (20 − 8) / 2 = 6 registers in bytes 3..14; the division drops
                            // an odd leftover byte.
                            message.NumOfRegisters = (fields.Length - MODBUS_TRANSFORMER_DATA_NON_RESULT_BYTES) / 2;
                            message.EngReadingIntArray = new int[message.NumOfRegisters];
                            for (int i = 0; i < message.NumOfRegisters; i++)
                            {
                                // For example, bytes 0x01, 0x00 give 256.
                                message.EngReadingIntArray[i] = (fields[dataStartIdx + (i * 2)] << 8) | (fields[dataStartIdx + (i * 2) + 1]);

                                if (message.EngReadingIntArray[i] != 0 && allRegZero)
                                {
                                    allRegZero = false;
                                }
                            }
                        }
                        else
                        {
                            // Float registers take 4 bytes each, so a 24-byte packet holds (24 −
                            // 8) / 4 = 4 registers in bytes 3..18.
                            message.NumOfRegisters = (fields.Length - MODBUS_TRANSFORMER_DATA_NON_RESULT_BYTES) / 4;
                            message.EngReadingFloatArray = new float[message.NumOfRegisters];
                            // One 4-byte buffer is refilled for each register just before its
                            // conversion.
                            byte[] reading = new byte[4];
                            for (int i = 0; i < message.NumOfRegisters; i++)
                            {
                                reading[0] = fields[dataStartIdx + (i * 4)];
                                reading[1] = fields[dataStartIdx + (i * 4) + 1];
                                reading[2] = fields[dataStartIdx + (i * 4) + 2];
                                reading[3] = fields[dataStartIdx + (i * 4) + 3];

                                message.EngReadingFloatArray[i] = Utility.GetIEEE754Float(reading);

                                if (message.EngReadingFloatArray[i] != 0.0 && allRegZero)
                                {
                                    allRegZero = false;
                                }
                            }
                        }
                        // A payload of only zeros, in either format, is logged and the caller gets
                        // null.
                        if (allRegZero)
                        {
                            Log.Info("Payload contains all zero data");
                            return null;
                        }
                        else
                        {
                            // Battery is always set to 100; no byte of the packet is read for it.
                            message.Battery = 100;

                            // RSSI is the fifth byte from the end. In the 20-byte integer example
                            // that is index 15, just past the register data.
                            var rssiIdx = fields.Length - 5;
                            message.RSSI = fields[rssiIdx] > 0x7f ? (short)(fields[rssiIdx] - 256) : fields[rssiIdx];
                            message.RPTFlag = 0;

                            Log.Info("Modbus Converter Packet = Data");
                            return message;
                        }
                    }
                #endregion
                default:
                    break;
            }
            return null;
        }
    }

    /// <summary>
    /// Class SocketPacket
    /// </summary>
    internal class SocketPacket
    {
        /// <summary>
        /// The m_ socket
        /// </summary>
        private System.Net.Sockets.Socket m_Socket;

        /// <summary>
        /// The m_ buffer
        /// </summary>
        private byte[] m_Buffer = new byte[1024];
        /// <summary>
        /// The m_ message
        /// </summary>
        private string m_MessageStr = string.Empty;

        /// <summary>
        /// Initializes a new instance of the <see cref="SocketPacket"/> class.
        /// </summary>
        /// <param name="socket">The socket.</param>
        internal SocketPacket(System.Net.Sockets.Socket socket)
        {
            // The socket is the only value set at construction; the buffer and message keep their
            // field defaults.
            this.m_Socket = socket;
        }
        /// <summary>
        /// Gets or sets the socket.
        /// </summary>
        /// <value>The socket.</value>
        internal System.Net.Sockets.Socket Socket
        {
            get
            {
                return m_Socket;
            }
            set
            {
                m_Socket = value;
            }
        }

        /// <summary>
        /// Gets or sets the buffer.
        /// </summary>
        /// <value>The buffer.</value>
        internal byte[] Buffer
        {
            get
            {
                // Returns the array itself, not a copy, so writes through it change the packet's
                // buffer.
                return m_Buffer;
            }
            set
            {
                // Setting this replaces the 1024-byte array allocated with the instance, so the
                // buffer can then have any size.
                m_Buffer = value;
            }
        }
        /// <summary>
        /// Gets or sets the message.
        /// </summary>
        /// <value>The message.</value>
        internal string Message
        {
            get
            {
                // Empty rather than null until a value is set.
                return m_MessageStr;
            }
            set
            {
                m_MessageStr = value;
            }
        }

    }
}
