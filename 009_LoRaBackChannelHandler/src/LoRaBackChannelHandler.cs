/*
 * Builds a 12-byte downlink for a device from the row the stored procedure returns for that device
 * and a reference time: the reading becomes five BCD digits with a decimal position, followed by a
 * unit code and then the device's 8-byte EUI. GetLoRaBackChannelData drives the work. GetReading
 * fills its locals from the query, and GetFormattedData truncates or extends the digits to the
 * stored precision and gets the unit code from GetUnitIndexFromString. HexToByte turns the EUI
 * text into bytes. Each query opens its own data context, and nothing carries over between calls.
 */
using System;
using System.Linq.Expressions;
using System.Data.Linq;
using System.Data.Linq.Mapping;


namespace LoRaBackChannelHandler
{
    public class LoRaBackChannelHandler
    {
        /// <summary>
        /// Bytes 0 to 3 of the packet hold three bytes of packed digits and decimal position,
        /// followed by one byte of unit index.
        /// </summary>
        public const int LORA_BCD_DATA_BYTE = 4;
        public int LORA_BCD_UDP_BYTE = 8; // 8 BYTES FOR HEXADECIMAL DEV_EUI

        /// <summary>
        /// The position of a unit in this array is the code sent in byte 3, so entries must not
        /// move; index 25, "(BLANK)", is the fallback for empty or unknown units.
        /// </summary>
        public static string[] UNIT_STRING_ARRAY = new string[]
                                        {"PSI", "InH2O", "DEG F", "InHg", "VOLTS" 
                                        ,"mVOLTS", "uVOLTS", "AMPS", "mAMPS", "uAMPS" 
                                        ,"DEG C", "bar", "kPa", "mmHg", "kg/cm", "C","F" 
                                        ,"MPa", "ftSW", "mbar", "cmH2O", "mmH2O", "ftH2O" 
                                        ,"mBar", "H2O", "(BLANK)", "Inch", "GPM", "PSId"
                                        ,"Custom"};
        

        /// <summary>
        /// Copies every returned row into the ref arguments, so if there are several rows the last
        /// one wins. If there are no rows, the arguments keep their incoming values and the method
        /// returns false.
        /// </summary>
        public bool GetReading(int deviceID, DateTime refTime, ref float reading,
                                ref string gatewayIP, ref string unitStr, ref string DEV_EUI,
                                ref int precision)
        {
            bool recordSet = false;

            BackChannelDataContext bcdb = new BackChannelDataContext();
            ISingleResult<sp_GetBackChannelDataResult> rec =
            bcdb.sp_GetBackChannelData(deviceID, refTime);
            foreach (sp_GetBackChannelDataResult r in rec)
            {
                reading = r.Reading;
                gatewayIP = r.IPAddress;
                unitStr = r.Units;
                DEV_EUI = r.DEV_EUI;
                precision = (int)r.Precision;
                recordSet = true;
            }

            return recordSet;
        }

        /// <summary>
        /// Produces five decimal digits and a decimalPosition, which is the number of digits before
        /// the point, with 0 meaning there is no point. The digits are then shifted so that the
        /// number of fraction digits equals precision. The digits are cut from the text form of the
        /// reading, so extra digits are truncated, not rounded. For example, 12.5 with precision 2
        /// gives 0,1,2,5,0 at position 3, which reads 012.50.
        /// </summary>
        public void GetFormattedData(float reading, string unitStr, int precision, ref byte digit_1,
                                        ref byte digit_2, ref byte digit_3, ref byte digit_4,
                                        ref byte digit_5, ref byte decimalPosition, ref byte unitIndex)
        {
            // These hold up to four further fraction digits after digit_5 and are pulled in when
            // rescaling shifts the digits left; they stay 0 when the text has no such digits.
            byte digit_5a = 0, digit_5b = 0, digit_5c = 0, digit_5d = 0;

            // convert the float to a string
            string readingStr = reading.ToString("#######.#######", System.Globalization.CultureInfo.InvariantCulture);
            // - obtain the string length
            int len = readingStr.Length;
            // - find where the decimal point is located
            int decimalPosn = readingStr.IndexOf('.');

            // pad the value with zeros if the value portion is less than 5 digits
            if (len <= 5 && decimalPosn >= 0)
            {
                // The format gives no leading zeros, so a short value that has a point is
                // left-padded to six characters; this puts five digits and the point at indexes 0
                // to 5, so "12.5" becomes "0012.5" with the point at 4. len keeps the unpadded
                // length, which makes the fraction-digit step below skip padded values, and they
                // have nothing past index 5 anyway.
                readingStr = readingStr.PadLeft(6, '0');
                decimalPosn = readingStr.IndexOf('.');
            }

            // save the decimal position
            if (decimalPosn >= 0 && decimalPosn < 225)
                decimalPosition = (byte)decimalPosn;
            else
                decimalPosition = 0;

            if (decimalPosition > 10 || decimalPosition < 0)
            {
                decimalPosition = 0;
            }

            // then extract each character
            if (decimalPosition == 0)
            {
                // With no point in the text (a whole number, or 0, which formats as an empty
                // string), the text is padded to at least five characters and the last five are
                // taken, so 123 gives 0,0,1,2,3.
                readingStr = readingStr.PadLeft(5, '0');
                len = readingStr.Length;
                // Each character picked must be a digit, because byte.Parse throws FormatException
                // otherwise, for example on the '-' of a negative reading.
                digit_1 = byte.Parse(readingStr.Substring(len-5, 1));
                digit_2 = byte.Parse(readingStr.Substring(len-4, 1));
                digit_3 = byte.Parse(readingStr.Substring(len-3, 1));
                digit_4 = byte.Parse(readingStr.Substring(len-2, 1));
                digit_5 = byte.Parse(readingStr.Substring(len-1, 1));
            }
            else if (decimalPosition == 1)
            {
                // With the point at index 1, the five digits sit at 0 and 2 to 5, skipping the
                // point; the branches for positions 2 to 4 likewise skip whichever index holds the
                // point.
                digit_1 = byte.Parse(readingStr.Substring(0, 1));
                digit_2 = byte.Parse(readingStr.Substring(2, 1));
                digit_3 = byte.Parse(readingStr.Substring(3, 1));
                digit_4 = byte.Parse(readingStr.Substring(4, 1));
                digit_5 = byte.Parse(readingStr.Substring(5, 1));
            }
            else if (decimalPosition == 2)
            {
                digit_1 = byte.Parse(readingStr.Substring(0, 1));
                digit_2 = byte.Parse(readingStr.Substring(1, 1));
                digit_3 = byte.Parse(readingStr.Substring(3, 1));
                digit_4 = byte.Parse(readingStr.Substring(4, 1));
                digit_5 = byte.Parse(readingStr.Substring(5, 1));
            }
            else if (decimalPosition == 3)
            {
                digit_1 = byte.Parse(readingStr.Substring(0, 1));
                digit_2 = byte.Parse(readingStr.Substring(1, 1));
                digit_3 = byte.Parse(readingStr.Substring(2, 1));
                digit_4 = byte.Parse(readingStr.Substring(4, 1));
                digit_5 = byte.Parse(readingStr.Substring(5, 1));
            }
            else if (decimalPosition == 4)
            {
                digit_1 = byte.Parse(readingStr.Substring(0, 1));
                digit_2 = byte.Parse(readingStr.Substring(1, 1));
                digit_3 = byte.Parse(readingStr.Substring(2, 1));
                digit_4 = byte.Parse(readingStr.Substring(3, 1));
                digit_5 = byte.Parse(readingStr.Substring(5, 1));
            }
            else
            {
                // set the position at which decimal position points
                byte pos5 = (byte)(decimalPosition - (byte)5);
                byte pos4 = (byte)(decimalPosition - (byte)4);
                byte pos3 = (byte)(decimalPosition - (byte)3);
                byte pos2 = (byte)(decimalPosition - (byte)2);
                byte pos1 = (byte)(decimalPosition - (byte)1);

                // With the point at 5 to 10, the five characters just before it are taken, which
                // are the last five integer digits, so "123456.7" yields 2,3,4,5,6.
                digit_1 = byte.Parse(readingStr.Substring(pos5, 1));
                digit_2 = byte.Parse(readingStr.Substring(pos4, 1));
                digit_3 = byte.Parse(readingStr.Substring(pos3, 1));
                digit_4 = byte.Parse(readingStr.Substring(pos2, 1));
                digit_5 = byte.Parse(readingStr.Substring(pos1, 1));
            }

            // set the alternate value
            if (decimalPosition > 0 && len > 6)
            {
                // With the point at 1 to 4, the primary digits fill indexes 0 to 5, so the next
                // fraction digits are at 6 to 9; the text "1.234567" gives 5a to 5d = 6,7,0,0.
                if (decimalPosition < 5)
                {
                    digit_5a = byte.Parse(readingStr.Substring(6, 1));
                    if (len > 7) digit_5b = byte.Parse(readingStr.Substring(7, 1));
                    if (len > 8) digit_5c = byte.Parse(readingStr.Substring(8, 1));
                    if (len > 9) digit_5d = byte.Parse(readingStr.Substring(9, 1));
                }
                else
                {
                    // any decimal pos greater than 4 takes the alternate digits after the decimal point
                    if (decimalPosition+1 < len)
                        digit_5a = byte.Parse(readingStr.Substring(decimalPosition+1, 1));
                    // When the point is at 5 or more, fraction digits start at decimalPosition+1,
                    // and each one is read only if it lies inside the string.
                    if (len > 7 && (decimalPosition+2) < len)
                        digit_5b = byte.Parse(readingStr.Substring(decimalPosition+2, 1));
                    if (len > 8 && (decimalPosition+3) < len)
                        digit_5c = byte.Parse(readingStr.Substring(decimalPosition+3, 1));
                    if (len > 9 && (decimalPosition+4) < len)
                        digit_5d = byte.Parse(readingStr.Substring(decimalPosition+4, 1));
                }

            }

            // set the ms nibble to indicate the resolution
            if (precision > 5)
                precision = 4;
            // Shifts the digits so that exactly precision fraction digits remain, which leaves
            // decimalPosition at 5 − precision. If the point is left of that position, the digits
            // move right with leading zeros and the tail fraction is dropped. If it is right of
            // it, the digits move left and 5a to 5d fill in. The position that already matches has
            // no branch. Precisions above 5 become 4, while exactly 5 and negative values (the -1
            // from a NULL column) skip this step.
            if (precision >= 0 && precision < 5)
            {
                // Precision 0 keeps only the integer digits, right-aligned: 12.5, held as
                // 0,0,1,2,5 at position 4, becomes 0,0,0,1,2 at position 0.
                if (precision == 0)
                {
                    if (decimalPosition == 1)
                    {
                        digit_5 = digit_1;
                        digit_4 = 0;
                        digit_3 = 0;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 2)
                    {
                        digit_5 = digit_2;
                        digit_4 = digit_1;
                        digit_3 = 0;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 3)
                    {
                        digit_5 = digit_3;
                        digit_4 = digit_2;
                        digit_3 = digit_1;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 4)
                    {
                        digit_5 = digit_4;
                        digit_4 = digit_3;
                        digit_3 = digit_2;
                        digit_2 = digit_1;
                        digit_1 = 0;
                    }
                    decimalPosition = 0;
                }
                else if (precision == 1)
                {
                    if (decimalPosition == 0)
                    {
                        // A whole number shifts left once and takes digit_5a, which is 0 here
                        // because no fraction digits were read, so 123 becomes 0,1,2,3,0 at
                        // position 4, i.e. 0123.0.
                        digit_1 = digit_2;
                        digit_2 = digit_3;
                        digit_3 = digit_4;
                        digit_4 = digit_5;
                        digit_5 = digit_5a;
                    }
                    else if (decimalPosition == 1)
                    {
                        digit_5 = digit_2;
                        digit_4 = digit_1;
                        digit_3 = 0;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 2)
                    {
                        digit_5 = digit_3;
                        digit_4 = digit_2;
                        digit_3 = digit_1;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 3)
                    {
                        digit_5 = digit_4;
                        digit_4 = digit_3;
                        digit_3 = digit_2;
                        digit_2 = digit_1;
                        digit_1 = 0;
                    }
                    else if (decimalPosition >= 5)
                    {
                        // The last five integer digits shift left and the first fraction digit
                        // comes in, so "123456.7" gives 3,4,5,6,7 at position 4, i.e. 3456.7.
                        digit_1 = digit_2;
                        digit_2 = digit_3;
                        digit_3 = digit_4;
                        digit_4 = digit_5;
                        digit_5 = digit_5a;

                    }

                    decimalPosition = (byte)(5 - precision);
                }
                else if (precision == 2)
                {
                    if (decimalPosition == 0)
                    {
                        digit_1 = digit_3;
                        digit_2 = digit_4;
                        digit_3 = digit_5;
                        digit_4 = digit_5a;
                        digit_5 = digit_5b;
                    }
                    else if (decimalPosition == 1)
                    {
                        digit_5 = digit_3;
                        digit_4 = digit_2;
                        digit_3 = digit_1;
                        digit_2 = 0;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 2)
                    {
                        // The text "12.345", held as 1,2,3,4,5 at position 2, becomes 0,1,2,3,4 at
                        // position 3, i.e. 012.34, and the 5 is dropped.
                        digit_5 = digit_4;
                        digit_4 = digit_3;
                        digit_3 = digit_2;
                        digit_2 = digit_1;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 4)
                    {
                        digit_1 = digit_2;
                        digit_2 = digit_3;
                        digit_3 = digit_4;
                        digit_4 = digit_5;
                        digit_5 = digit_5a;

                    }
                    else if (decimalPosition >= 5)
                    {
                        digit_1 = digit_3;
                        digit_2 = digit_4;
                        digit_3 = digit_5;
                        digit_4 = digit_5a;
                        digit_5 = digit_5b;
                    }
                    decimalPosition = (byte)(5 - precision);
                }
                else if (precision == 3)
                {
                    if (decimalPosition == 0)
                    {
                        // Only five digits fit, so integer digits beyond 5 − precision are lost
                        // from the left: 123 with precision 3 becomes 2,3,0,0,0 at position 2.
                        digit_1 = digit_4;
                        digit_2 = digit_5;
                        digit_3 = digit_5a;
                        digit_4 = digit_5b;
                        digit_5 = digit_5c;
                    }
                    else if (decimalPosition == 1)
                    {
                        digit_5 = digit_4;
                        digit_4 = digit_3;
                        digit_3 = digit_2;
                        digit_2 = digit_1;
                        digit_1 = 0;
                    }
                    else if (decimalPosition == 3)
                    {
                        digit_1 = digit_2;
                        digit_2 = digit_3;
                        digit_3 = digit_4;
                        digit_4 = digit_5;
                        digit_5 = digit_5a;

                    }
                    else if (decimalPosition == 4)
                    {
                        digit_1 = digit_3;
                        digit_2 = digit_4;
                        digit_3 = digit_5;
                        digit_4 = digit_5a;
                        digit_5 = digit_5b;

                    }
                    else if (decimalPosition >= 5)
                    {
                        digit_1 = digit_4;
                        digit_2 = digit_5;
                        digit_3 = digit_5a;
                        digit_4 = digit_5b;
                        digit_5 = digit_5c;
                    }

                    decimalPosition = (byte)(5 - precision);
                }
                else if (precision == 4)
                {
                    if (decimalPosition == 0)
                    {
                        // Only the units digit survives ahead of four fraction digits, so 7
                        // becomes 7,0,0,0,0 at position 1, i.e. 7.0000.
                        digit_1 = digit_5;
                        digit_2 = digit_5a;
                        digit_3 = digit_5b;
                        digit_4 = digit_5c;
                        digit_5 = digit_5d;
                    }
                    else if (decimalPosition == 2)
                    {
                        digit_1 = digit_2;
                        digit_2 = digit_3;
                        digit_3 = digit_4;
                        digit_4 = digit_5;
                        digit_5 = digit_5a;
                    }
                    else if (decimalPosition == 3)
                    {
                        digit_1 = digit_3;
                        digit_2 = digit_4;
                        digit_3 = digit_5;
                        digit_4 = digit_5a;
                        digit_5 = digit_5b;
                    }
                    else if (decimalPosition == 4)
                    {
                        digit_1 = digit_4;
                        digit_2 = digit_5;
                        digit_3 = digit_5a;
                        digit_4 = digit_5b;
                        digit_5 = digit_5c;

                    }
                    else if (decimalPosition >= 5)
                    {
                        digit_1 = digit_5;
                        digit_2 = digit_5a;
                        digit_3 = digit_5b;
                        digit_4 = digit_5c;
                        digit_5 = digit_5d;

                    }
                    decimalPosition = (byte)(5 - precision);
                }
            }

            // A value above 4 is left only when the precision step was skipped with the point at 5
            // or more, and it becomes 0, so those five integer digits are sent as a whole number.
            if (decimalPosition > 4)
            {
                decimalPosition = 0;
            }

            // Get Unit Code
            unitIndex = (byte)GetUnitIndexFromString(unitStr);

        }

        /// <summary>
        /// Returns the index of the first entry that matches while ignoring case, or 25 for null,
        /// blank or unknown text; because case is ignored, "mBar" resolves to 19, the earlier
        /// "mbar".
        /// </summary>
        public int GetUnitIndexFromString(string unitStr)
        {
            int retValue = 25;

            // This is the 'blank' value
            if (String.IsNullOrWhiteSpace(unitStr))
            {
                return retValue;
            }
            else
            {
                // Search the unit list and compare strings (ignore case)
                for (int i = 0; i < UNIT_STRING_ARRAY.Length; i++)
                {
                    // The third argument makes the comparison ignore case, using the current
                    // culture's rules.
                    if (String.Compare(UNIT_STRING_ARRAY[i], unitStr, true) == 0)
                    {
                        // We've found a match
                        return i;
                    }
                }
            }
            return retValue;
        }

        /// <summary>
        /// Returns null when the query finds no row, and otherwise always returns 12 bytes, even
        /// when the EUI is missing or malformed. In that case bytes 4 to 11 stay zero and an error
        /// is logged. gatewayIP is filled from the row. bNodeEUIExists is only ever set to true, so
        /// the caller must start it at false.
        /// </summary>
        public byte[] GetLoRaBackChannelData(int deviceID, DateTime refTime, ref string gatewayIP,ref bool bNodeEUIExists)
        {
            float reading = 0f;
            string unitStr = String.Empty;
            string DEV_EUI = String.Empty;
            int precision = 0;

            // the lookup sproc will store all values that include EUI                              
            bool readingAvailable = GetReading(deviceID, refTime, ref reading, ref gatewayIP, ref unitStr,
                                                ref DEV_EUI, ref precision);

            byte[] loraBCD_UDP_Data = null;
            if (readingAvailable)
            {
                // The packet is 12 bytes: 4 of packed reading and unit, then 8 of EUI.
                loraBCD_UDP_Data = new byte[LORA_BCD_DATA_BYTE + LORA_BCD_UDP_BYTE];
                // Get the BCD data
                byte digit_1 = 0, digit_2 = 0, digit_3 = 0, digit_4 = 0, digit_5 = 0, decimalPosition = 0, unitIndex = 0;

                // The digits come back as 0 to 9 and decimalPosition as 0 to 4, so each fits in
                // one nibble.
                GetFormattedData(reading, unitStr, precision, ref digit_1, ref digit_2, ref digit_3, ref digit_4,
                                    ref digit_5, ref decimalPosition, ref unitIndex);

                // Separate each byte into two BCD nibbles
                loraBCD_UDP_Data[0] = (byte)(digit_1 << 4 | digit_2);
                // Digits are packed high nibble first, and the low nibble of byte 2 holds the
                // decimal position, so 0,0,1,2,5 at position 4 packs as 0x00, 0x12, 0x54.
                loraBCD_UDP_Data[1] = (byte)(digit_3 << 4 | digit_4);
                loraBCD_UDP_Data[2] = (byte)(digit_5 << 4 | decimalPosition);
                // The unit index, 0 to 29, takes the whole byte.
                loraBCD_UDP_Data[3] = (byte)(unitIndex);

                // Copy the hexadecimal EUI format!!              
                loraBCD_UDP_Data[4] = 0x00;
                // These bytes start at zero, so a missing or bad EUI is sent as eight zero bytes.
                loraBCD_UDP_Data[5] = 0x00;
                loraBCD_UDP_Data[6] = 0x00;
                loraBCD_UDP_Data[7] = 0x00;
                loraBCD_UDP_Data[8] = 0x00;
                loraBCD_UDP_Data[9] = 0x00;
                loraBCD_UDP_Data[10] = 0x00;
                loraBCD_UDP_Data[11] = 0x00;

                if (!String.IsNullOrWhiteSpace(DEV_EUI))
                {
                    // 16 hex characters give 8 bytes; any other trimmed length fails the check
                    // below.
                    byte[] DEV_EUI_8Bytes = HexToByte(DEV_EUI.Trim());
                    if (DEV_EUI_8Bytes != null && DEV_EUI_8Bytes.Length == 8)
                    {
                        bNodeEUIExists = true;
                        loraBCD_UDP_Data[4] = DEV_EUI_8Bytes[0];
                        loraBCD_UDP_Data[5] = DEV_EUI_8Bytes[1];
                        loraBCD_UDP_Data[6] = DEV_EUI_8Bytes[2];
                        loraBCD_UDP_Data[7] = DEV_EUI_8Bytes[3];
                        loraBCD_UDP_Data[8] = DEV_EUI_8Bytes[4];
                        loraBCD_UDP_Data[9] = DEV_EUI_8Bytes[5];
                        loraBCD_UDP_Data[10] = DEV_EUI_8Bytes[6];
                        loraBCD_UDP_Data[11] = DEV_EUI_8Bytes[7];
                    }
                    else
                    {
                        Log.Error(string.Format("Node DEV_EUI Not Correctly Set for the Node {0} in Gateway {1}", deviceID, gatewayIP));
                    }
                }
                else
                {
                    Log.Error(string.Format("Node DEV_EUI Not Set for the Node {0} in Gateway {1}", deviceID, gatewayIP));
                }

            }
            return loraBCD_UDP_Data;
        }

        /// <summary>
        /// Turns each pair of hex characters into a byte, high nibble first, and ignores an odd
        /// final character because the halved length rounds down. Each character is mapped by its
        /// offset from 'A'. Digits come out negative, and the sign-derived &amp; 7 lifts them back,
        /// so '0' is −17+10+7 = 0 and 'B' is 1+10 = 11. Lower-case letters give values above 15,
        /// and their extra bits are masked off for the low nibble and cut by the byte cast for the
        /// high one. The result is meaningful only for 0–9, A–F and a–f.
        /// </summary>
        public static byte[] HexToByte(string s)
        {
            byte[] b = new byte[s.Length / 2];
            for (int i = 0; i < b.Length; i++)
            {
                int x = s[i * 2] - 65;
                x = x + 10 + ((x >> 31) & 7);
                int y = s[i * 2 + 1] - 65;
                y = y + 10 + ((y >> 31) & 7) & 0xf;
                b[i] = (byte)(y | (x << 4));
            }
            return b;
        }
    }
}
