/*
 * Decodes UAT frames, given as hex text, into readable field values, using field layouts stored in
 * a SQL Server Compact database. A frame is parsed into bytes and its length and first byte choose
 * a mask id. getColumnReader then returns that mask's shown fields in startBit order,
 * util_xtractBigint cuts each field's bits out of the frame, and decodeAdsbField sends the value
 * to a formatter chosen by coding id. decodeFrameIntoString joins the results into one string,
 * while decodeFrameIntoReport writes them into a row of a table built by getReportTable.
 * UatDecoderConn must hold an open connection before any of these run, and AGstate carries the A/G
 * bit from one field to later velocity fields, across calls as well.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlServerCe;

namespace UATdecoding
{
    public class CUatDecoder
    {

#region public methods
        /// <summary>
        /// Returns "Unknown" for a zero code. Otherwise it subtracts one from the masked code and
        /// scales by field width: 9 bits gives 0.8 steps from 800.0, 11 bits gives steps of 32 from
        /// 0, and 10 bits or any other width uses 12 bits in steps of 25 from -1000. For example, a
        /// 12-bit code of 41 gives 40 * 25 - 1000 = "0".
        /// </summary>
        public string decodeAlt(uint altCode, uint maxBits)
        {
            string retVal;

            if (altCode == 0)
                retVal = "Unknown";
            else
            {
                double val;
                switch (maxBits)
                {
                    case 9:
                        val = ((altCode & 0x1ff) - 1) * 0.8 + 800.0;
                        retVal = val.ToString("F1");
                        break;
                    case 11:
                        val = ((altCode & 0x7ff) - 1) * 32.0;
                        retVal = val.ToString("F0");
                        break;
                    case 10:
                    default:
                        val = ((altCode & 0xfff) - 1) *25.0 - 1000.0;
                        retVal = val.ToString("F0");
                        break;
                }
            }
            return retVal;
        }

        /// <summary>
        /// Looks up the low four bits in a 16-entry table, so any input maps to an entry; code 0
        /// gives "No Data".
        /// </summary>
        public string decodeAVsize(uint AVsizeCode)
        {
            string[] AVsizeStrings = new string[16] { "No Data", "15/ 23", "25/ 28.5", "25/ 34", "35/ 33",
                "35/ 38", "45/ 39.5", "45/ 45", "55/ 45", "55/ 52", "65/ 59.5", "65/ 67", "75/ 72.5",
                "75/ 80", "85/ 80", "85/ 90v"};
            string retVal = AVsizeStrings[AVsizeCode & 0xf];
            return retVal;
        }

        /// <summary>
        /// Writes the value as base-40 digits, most significant first, with no leading zeros.
        /// Digits 0-9 become '0'-'9', 10-35 become 'A'-'Z', 36 becomes a space, and anything else
        /// becomes character code 37. A zero input yields "0".
        /// </summary>
        public string util_decodeBase40(ulong Base40code)
        {
            string retVal;
            ulong divisor, tempVal;
            ulong tempBase40code = Base40code;

            // This is 40 to the 11th power; the first digit is taken at this place value.
            divisor = 419430400000000000;
            tempVal = Base40code / divisor;
            // Skips leading zero digits. Each pass takes the digit at the current place, keeps the
            // remainder and moves the divisor down one place, so when a nonzero digit is found the
            // divisor already points at the next place.
            while ((tempVal == 0) && (divisor != 0))
            {
                tempVal = tempBase40code / divisor;
                tempBase40code %= divisor;
                divisor /= 40;
            }
            if (tempVal == 36)
                tempVal = 32;
            else if (tempVal < 10)
                tempVal += 48;
            else if (tempVal < 36)
                tempVal += 55;
            else
                tempVal = 37;
            retVal = new string(Convert.ToChar(tempVal), 1);
            // For 1601 = 1*1600 + 0*40 + 1, the skip loop stops at the 1600 place with digit 1,
            // and this loop then adds '0' and '1', giving "101".
            while (divisor != 0)
            {
                tempVal = tempBase40code / divisor;
                if (tempVal == 36)
                    tempVal = 32;
                else if (tempVal < 10)
                    tempVal += 48;
                else if (tempVal < 36)
                    tempVal += 55;
                else
                    tempVal = 37;
                tempBase40code %= divisor;
                retVal += Convert.ToChar(tempVal);
                divisor /= 40;
            }
            return retVal;
        }

        /// <summary>
        /// Treats the low 48 bits as three 16-bit groups, from bits 47-32 down to bits 15-0, and
        /// decodes each group as base 40. The first group keeps its last two characters after zero
        /// padding, the middle one is left-padded to at least three, and the last keeps its last
        /// three characters. The top 16 bits are ignored.
        /// </summary>
        public string decodeCallSign_FpId(ulong Base40code)
        {
            string retVal, subStr;

            // On a little-endian host GetBytes yields the least significant byte first, so the
            // reversal puts the bytes in big-endian order; each two-byte slice is reversed back
            // before ToUInt16.
            byte[] data = BitConverter.GetBytes(Base40code);
            Array.Reverse(data);
            byte[] data1 = new byte[2];
            Array.Copy(data, 2, data1, 0, 2);
            Array.Reverse(data1);
            ushort chars = BitConverter.ToUInt16(data1, 0);
            // Base-40 output drops leading zeros, so "00" is prefixed and the last two characters
            // are kept; a group of 5 becomes "05".
            retVal = "00" + util_decodeBase40(chars);

            retVal = retVal.Substring(retVal.Length - 2);
            Array.Copy(data, 4, data1, 0, 2);
            Array.Reverse(data1);
            chars = BitConverter.ToUInt16(data1, 0);
            subStr = util_decodeBase40(chars);
            subStr = subStr.PadLeft(3, '0');
            retVal = retVal + subStr;
            Array.Copy(data, 6, data1, 0, 2);
            Array.Reverse(data1);
            chars = BitConverter.ToUInt16(data1, 0);
            subStr = "00" + util_decodeBase40(chars);
            retVal = retVal + subStr.Substring(subStr.Length - 3);

            return retVal;
        }

        /// <summary>
        /// Finds the most significant nonzero base-40 digit among the five places from 40^4 (the
        /// 2560000 divisor) down and uses it as the index into the 40-entry table; a zero code
        /// stays at index 0. For 11683 = 7*1600 + 12*40 + 3, the loop stops at the 1600 place and
        /// returns "Rotorcraft".
        /// </summary>
        public string decodeEmitterCategory(ulong Base40code)
        {
            string[] emitterCategories = new string[40] { "No aircraft type information",
                "Light (ICAO) < 15500 lbs","Small - 15500 to 75000 lbs","Large - 75000 to 300000 lbs",
           "High Vortex Large","Heavy (ICAO) > 300000 lbs","Highly Maneuverable","Rotorcraft",
           "Unassigned (Cat=8)","Glider/sailplane","Lighter than air","Parachustit/sky diver",
           "Ultra light/hang glider/paraglider","Unassigned (Cat=13)","Unmanned aerial vehicle",
           "Space/transatmospheric vehicle","Unassigned (Cat=16)","Surface/Emergency Vehicle",
           "Surface/Service Vehicle","Point Obstacle","Cluster Obstacle",
           "Line Obstacle","Reserved (Cat=22)","Reserved (Cat=23)",
           "Reserved (Cat=24)","Reserved (Cat=25)","Reserved (Cat=26)",
           "Reserved (Cat=27)","Reserved (Cat=28)","Reserved (Cat=29)",
           "Reserved (Cat=30)","Reserved (Cat=31)","Reserved (Cat=32)",
           "Reserved (Cat=33)","Reserved (Cat=34)","Reserved (Cat=35)",
           "Reserved (Cat=36)","Reserved (Cat=37)","Reserved (Cat=38)",
           "Reserved (Cat=39)"};
            string retVal;
            ulong divisor, tempVal;

            divisor = 2560000;
            tempVal = Base40code / divisor;
            while ((tempVal==0) && (divisor != 0))
            {
                tempVal = Base40code / divisor;
                Base40code %= divisor;
                divisor /= 40;
            }
            retVal = emitterCategories[tempVal];
            return retVal;
        }

        /// <summary>
        /// Bit 0x20 picks the axis. With it clear, a zero in the low five bits means no lateral
        /// data; otherwise the metres shown are (code / 2) &amp; 6, so 0x0A gives "Lateral 04 m".
        /// With it set, 0 and 1 in the low five bits are special, and any other n gives (n - 1) *
        /// 2, so 0x25 gives "Longitudinal 08 m".
        /// </summary>
        public string decodeGPSantOffset(uint GPSantOffset)
        {
            string retVal;

            if((GPSantOffset & 0x20) == 0)
            {
                if((GPSantOffset & 0x1f) == 0)
                    retVal = "No lateral data";
                else
                    retVal = "Lateral " + ((GPSantOffset / 2) & 0x6).ToString("D2") + " m";
            }
            else
            {
                GPSantOffset &= 0x1f;
                if (GPSantOffset == 0)
                    retVal = "No longitudinal data";
                else if (GPSantOffset == 1)
                    retVal = "Offset applied by sensor";
                else
                    retVal = "Longitudinal " + ((GPSantOffset-1)*2).ToString("D2") + " m";
            }
            return retVal;
        }

        /// <summary>
        /// Indexes the 16-entry table without masking, so the code must be 0 to 15 or the lookup
        /// throws IndexOutOfRangeException.
        /// </summary>
        public string decodeHNIC(uint HNICcode)
        {
            string[] hnicStrings = new string[16] { "Unknown", "Rc < 20 NM",
           "Rc < 8 NM", "Rc < 4 NM",
          "Rc < 2 NM",  "Rc < 1 NM",
           "Rc < 0.6 NM",  "Rc < 0.2 NM",
          "Rc < 0.1 NM","Rc < 75 m",
          "Rc < 25 m",  "Rc < 7.5 m",
          "Reserved (NIC=12)","Reserved (NIC=13)","Reserved (NIC=14)",
          "Reserved (NIC=15)"};
            string retVal = hnicStrings[HNICcode];
            return retVal;
        }

        /// <summary>
        /// Scales the code by 180 / 2^23 degrees, so 0x400000 gives 90.000000. Results above 180
        /// wrap by -360, so 0xC00000 gives -90.000000, while 0x800000 stays at 180.000000.
        /// </summary>
        public string decodeLatLng(uint latLngCode, uint maxBits)
        {
            double retVal;  

            if (maxBits < 24 && ((latLngCode & 0x400000) != 0))  // fewer than 24 bits and sign bit set
                latLngCode |= 0x800000;
            retVal = (latLngCode * 180.0) / 8388608.0; // Read latitude/longitude
            if (retVal > 180.0)
                retVal -= 360.0;
            return retVal.ToString("F6");
        }

        /// <summary>
        /// Like decodeHNIC, this indexes 16 entries unmasked, so the code must be 0 to 15.
        /// </summary>
        public string decodeNACp(uint NACpCode)
        {
            string[] nacpStrings = new string[16] { "Unknown", "EPU >= 10 NM",
           "EPU < 10 NM", "EPU < 4 NM",
          "EPU < 2 NM",  "EPU < 1 NM",
           "EPU < 0.5 NM",  "EPU < 0.3 NM",
          "EPU < 0.1 NM","EPU < 30 m",
          "EPU < 10 m",  "EPU < 3 m",
          "Reserved (NACp=12)","Reserved (NACp=13)","Reserved (NACp=14)",
          "Reserved (NACp=15)"};
            string retVal = nacpStrings[NACpCode];
            return retVal;
        }

        /// <summary>
        /// Masks to three bits, so only the first eight of the nine entries can be returned.
        /// </summary>
        public string decodeNACv(uint NACvCode)
        {
            string[] nacvStrings = new string[9] { "Unknown", "< 10 m/s", 
           "< 3 m/s", "< 1 m/s",
          "< 0.3 m/s","Reserved (NACv=5)",
           "Reserved (NACv=6)",  "Reserved (NACv=7)",
          "Reserved (NACv=5)"};
            string retVal = nacvStrings[NACvCode & 0x7];
            return retVal;
        }

        /// <summary>
        /// The low eight bits are a magnitude in steps of 180/255 degrees, and bit 8 makes it
        /// negative: 0x17F gives 127 * 180 / 255, shown as "-89.65".
        /// </summary>
        public string decodeTargetHeading(uint headingCode)
        {
            double turnBackVal = ((headingCode & 0xff) * 180.0) / 255.0;
            if((headingCode & 0x100) == 0x100)
                turnBackVal = -turnBackVal;
            string retVal = turnBackVal.ToString("F2");
            return retVal;
        }

        /// <summary>
        /// Uses the low nine bits in steps of 360/512 degrees, so 128 gives "90.00" and results
        /// stay below 360.
        /// </summary>
        public string decodeTrackHeading(uint headingCode)
        {
            double turnBackVal = ((headingCode & 0x1ff) * 360.0) / 512.0;
            string retVal = turnBackVal.ToString("F2");
            return retVal;
        }

        public string decodeTrackHeadingType(uint THCode)
        {
            string[] THstrings = new string[4] { "No Data", "True Track", "Magnetic Heading", "True Heading" };
            string retVal = THstrings[THCode & 3];
            return retVal;
        }

        /// <summary>
        /// The low three bits pick one of eight count ranges.
        /// </summary>
        public string decodeUplinkFeedback(uint fbCode)
        {
            string[] fbstrings = new string[8] { "0", "1 to 13", "14 to 21", "22 to 25",
                                                 "26 to 28", "29 to 30", "31", "32"};
            string retVal = fbstrings[fbCode & 7];
            return retVal;
        }

        /// <summary>
        /// A zero code is "Unknown". For AGstate 0 or 1, the magnitude is the code masked with
        /// 0x3fe, which also clears bit 0, times 1 or 4, and bit 0x400 makes it negative: 0x40A
        /// with AGstate 1 gives 10 * 4, shown as "-40". An AGstate of 2 or more, as the VSsurf
        /// coding passes, returns the masked magnitude with no sign or scale.
        /// </summary>
        public string decodeVel(uint velCode, uint AGstate)
        {
            string retVal;
            double computedVal, multiplier;
            if(velCode == 0)
                retVal = "Unknown";
            else 
            {
                if(AGstate < 2)
                {
                    multiplier = (AGstate == 0) ? 1.0 : 4.0;

                    computedVal = (velCode & 0x3fe) * multiplier;
                    if ((velCode & 0x400) == 0x400)
                    computedVal = -computedVal;
                    retVal = computedVal.ToString("F0");
                }
                else
                if (velCode == 0)
                retVal = "Unknown";
                else
                retVal = (velCode & 0x3fe).ToString("F0");
           }
            return retVal;
        }

        /// <summary>
        /// Bits 1-8 (mask 0x1fe) are multiplied by 64, and bit 0x200 is the sign: 0x204 gives 4 *
        /// 64, shown as "-256". A zero code gives "Not Available".
        /// </summary>
        public string decodeVrate(uint vRateCode)
        {
            string retVal;
            double computedVal;
            if (vRateCode == 0)
                retVal = "Not Available";
            else
            {
                computedVal = (vRateCode & 0x1fe) * 64.0;
                if ((vRateCode & 0x200) == 0x200)
                    computedVal = -computedVal;
                retVal = computedVal.ToString("F0");
            }
            return retVal;
        }

        /// <summary>
        /// Each byte becomes two uppercase hex digits, high nibble first; an empty array gives an
        /// empty string.
        /// </summary>
        public string util_binary2HEX(byte[] b)
        {
            string s = "";
            uint temp, buffSize=(uint)b.Length;
            char[] hexDigits = "0123456789ABCDEF".ToCharArray();

            for(uint i=0; i<buffSize; i++)
            {
                temp = b[i];
                s += hexDigits[temp / 16];
                s += hexDigits[temp % 16];
            }

            return s;
        }
#endregion
        
#region private methods

        /// <summary>
        /// Reads the first six bytes as a big-endian 48-bit tick count at 40,000,000 ticks per
        /// second. It formats this as hours (mod 24), minutes, seconds and nanoseconds, each
        /// space-padded; 1 hour, 2 minutes, 3 seconds and 4 ticks gives " 1: 2: 3:      100".
        /// </summary>
        private string util_tStamp2Str(byte[] tStamp)
        {
            string retVal;
            byte[] rcvdTime = new byte[8];
            // Placing the six bytes at offsets 2-7 and then reversing leaves them in reverse order
            // at 0-5 with zero upper bytes, so on a little-endian host ToUInt64 reads them
            // big-endian.
            Array.Copy(tStamp, 0, rcvdTime, 2, 6);
            Array.Reverse(rcvdTime);
            ulong lv = BitConverter.ToUInt64(rcvdTime, 0);
            retVal = (lv / 144000000000 % 24).ToString().PadLeft(2);
            retVal += ":";
            retVal += (lv % 144000000000 / 2400000000).ToString().PadLeft(2);
            retVal += ":";
            retVal += (lv % 2400000000 / 40000000).ToString().PadLeft(2);
            retVal += ":";
            retVal += (lv % 40000000 * 25).ToString().PadLeft(9);

            return retVal;
        }

        // assume successive data bits in data stream

        private ulong util_xtractBigint(byte[] rcvdData, uint startbit, uint maxbits)
        {
            ulong retVal, divisor;
            uint startByte = startbit / 8;
            // startbit is zero-based and counted from the most significant bit of the first byte.
            // numBytes is how many bytes the field touches, that is (maxbits + startbit % 8) / 8
            // rounded up; for startbit 4 and maxbits 10 that is 14 bits, so two bytes.
            uint numBytes = (maxbits + (startbit % 8)) % 8 == 0 ? (maxbits + (startbit % 8)) / 8 : (maxbits + (startbit % 8)) / 8 + 1;
            byte[] tmpData = new byte[9];
            // The covering bytes are placed right-aligned in a 9-byte buffer so that, after
            // reversal, the little-endian ToUInt64 reads the low 8 of them as a big-endian number.
            Array.Copy(rcvdData, startByte, tmpData, 9 - numBytes, numBytes);
            Array.Reverse(tmpData);
            retVal = BitConverter.ToUInt64(tmpData, 0);

            // lowBits counts the bits after the field's end in its last byte. In the example, (8 -
            // 14 % 8) % 8 = 2, so the value b0<<8 | b1 is shifted right by 2 and then masked to 10
            // bits.
            uint lowBits = (8 - ((startbit + maxbits) % 8)) % 8;
            divisor = 1ul << (byte)lowBits;
            retVal /= divisor;
            // A ninth covering byte (58 to 64 bits off a byte boundary) holds the field's top bits.
            if (numBytes == 9)
                retVal |= (ulong)tmpData[8] << (byte)(64 - lowBits);
            // Keeps only maxbits low bits; a 64-bit field keeps them all.
            divisor = maxbits >= 64 ? ulong.MaxValue : (1ul << (byte)maxbits) - 1;
            retVal &= divisor;

            return retVal;
        }
#endregion

        /// <summary>
        /// Must be assigned an open connection to the database holding UAT_rptColumns and
        /// UAT_EngRprtTbl before any table or frame method runs, since readers are executed on it
        /// directly.
        /// </summary>
        public SqlCeConnection UatDecoderConn;

        /// <summary>
        /// Builds an empty report table with five fixed columns, then one column per header row
        /// marked show = 1, in reader order. Frame rows later fill this table by column name.
        /// </summary>
        public DataTable getReportTable()
        {
            DataTable rptTbl = new DataTable();
            string cmdStr = ("Select header from UAT_rptColumns where show = 1");
            SqlCeCommand decodeCmd = new SqlCeCommand(cmdStr, UatDecoderConn);
            SqlCeDataReader decodeDataReader = decodeCmd.ExecuteReader(CommandBehavior.SequentialAccess);
            rptTbl.Columns.Add("MaskName", typeof(string));
            rptTbl.Columns.Add("Address", typeof(string));
            rptTbl.Columns.Add("Ant/Gen", typeof(string));
            rptTbl.Columns.Add("Data", typeof(string));
            rptTbl.Columns.Add("TimeStamp", typeof(string));
            while (decodeDataReader.Read())
            {
                string temp = decodeDataReader.GetString(0);
                // Address is skipped because it is already a fixed column; any other header equal
                // to an existing column name makes Columns.Add throw.
                if(temp != "Address")
                    rptTbl.Columns.Add(temp, typeof(string));
            }
            decodeDataReader.Close();
            return rptTbl;
        }

        /// <summary>
        /// Returns an open reader over one mask's shown fields, joined with their report columns
        /// and ordered by startBit; callers must close it. Callers read ordinals 1 name, 3
        /// startBit, 4 maxBits, 5 codingId and 6 Format, and under SequentialAccess these must be
        /// read in rising order.
        /// </summary>
        private SqlCeDataReader getColumnReader(uint maskId)
        {
            string cmdStr;
            SqlCeCommand decodeCmd;
            SqlCeDataReader decodeDataReader;
            try
            {
                 cmdStr = ("SELECT pk, name, MaskId, startBit, maxBits, codingId, Format, "
                    + "UAT_EngRprtTbl.ColumnNum, Header, Show FROM UAT_EngRprtTbl INNER JOIN UAT_rptColumns "
                    + "ON UAT_EngRprtTbl.ColumnNum = UAT_rptColumns.ColumnNum where maskId = "
                     + maskId.ToString() + " and show != 0 order by startBit");
                 decodeCmd = new SqlCeCommand(cmdStr, UatDecoderConn);
                    decodeDataReader = decodeCmd.ExecuteReader(CommandBehavior.SequentialAccess);
            }
            catch
            {
                // Any failure building or running the query sounds a beep, and the exception is
                // then rethrown unchanged.
                Console.Beep();
                throw;
            }
            return decodeDataReader;
        }

        /// <summary>
        /// Holds the last A/G bit seen. Being an instance field, it carries over between fields,
        /// frames and calls until another A/G field replaces it.
        /// </summary>
        private uint AGstate = 0;

        private string decodeAdsbField(string name, uint startbit, uint maxbits, uint codingId, string Format, ulong val)
        {
            string retVal = "";

            // The A/G state is taken from the low bit of any field whose name starts with "A/G".
            // Fields come in startBit order, so it is kept for the velocity fields that follow.
            if(name.StartsWith("A/G"))
                AGstate = (uint)(val & 1);
            switch(codingId)
            {
                case 100:       // Alt
                    retVal = decodeAlt((uint)val, maxbits);
                    break;
                case 101:       // AVsize
                    retVal = decodeAVsize((uint)val);
                    break;
                case 102:       // Call Sign
                    retVal = decodeCallSign_FpId(val);
                    break;
                case 103:       // Emitter Category
                    retVal = decodeEmitterCategory((uint)val);
                    break;
                case 104:       // GPS Antenna Offset
                    retVal = decodeGPSantOffset((uint)val);
                    break;
                case 105:       // HNIC
                    retVal = decodeHNIC((uint)val);
                    break;
                case 106:       // Lat & Lng
                    retVal = decodeLatLng((uint)val, maxbits);
                    break;
                case 107:       // NACp
                    retVal = decodeNACp((uint)val);
                    break;
                case 108:       // NACv
                    retVal = decodeNACv((uint)val);
                    break;
                case 109:       // Target Heading
                    retVal = decodeTargetHeading((uint)val);
                   break;
                case 110:       // Uplink Feedback
                    retVal = decodeUplinkFeedback((uint)val);
                    break;
                case 111:       // Vel (Airborne or surface)
                    retVal = decodeVel((uint)val, AGstate);
                    break;
                case 112:       // VRate
                    retVal = decodeVrate((uint)val);
                    break;
                case 113:       // VSsurf
                    retVal = decodeVel((uint)val, 2);
                    break;
                case 114:       // THDG
                    retVal = decodeTrackHeading((uint)val);
                    break;
                case 115:       // THT
                    retVal = decodeTrackHeadingType((uint)val);
                    break;
                default:
                    // Hex output uses one digit per four bits, rounded up: a 10-bit field is
                    // formatted as "X3", so 0x2A prints as "02A".
                    if(Format == "H")
                        retVal = val.ToString("X" + ((maxbits+3) / 4).ToString());
                    else
                        retVal = val.ToString();
                    break;
            }
            return retVal;
        }

        /// <summary>
        /// Produces one "name = value, " piece for each shown field, in startBit order, so the
        /// result ends with a separator. Fields over 48 bits are not decoded and print as "binary
        /// content".
        /// </summary>
        public string decodeFrameIntoString(string UatFrameHex)
        {
            string retVal = "";

            // Two hex characters make each byte; an odd final character is ignored, and a non-hex
            // pair makes byte.Parse throw.
            int hexCount = UatFrameHex.Length / 2;
            byte[] intvShortFrame = new byte[hexCount];

            // Convert text frame into array of bytes

            int count = 0;
            while(count < hexCount)
            {
                intvShortFrame[count] = byte.Parse(UatFrameHex.Substring(2 * count, 2),
                    System.Globalization.NumberStyles.HexNumber);
                count++;
            }

            int uatMask;
            // Frames under 200 bytes use mask 431 plus the top five bits of byte 0, so a first
            // byte of 0x08 gives 432; longer frames use 430.
            if (intvShortFrame.Length < 200)
                uatMask = 431 + intvShortFrame[0] / 8;
            else
                uatMask = 430;
            // Masks below 442 move up by 32 when the top two bits of byte 12 are binary 10, so 432
            // becomes 464; because byte 12 is read here, a short frame needs at least 13 bytes.
            if (uatMask < 442 && ((intvShortFrame[12] & 0xc0) == 0x80))
                uatMask += 32;     

            // Obtain data table 

            SqlCeDataReader decodeDataReader = getColumnReader((uint)uatMask);
            // decodeAdsbField updates AGstate as each field is read, so a velocity field that
            // starts after the A/G field uses this frame's bit.
            while (decodeDataReader.Read())
            {
                string name = decodeDataReader.GetString(1);
                uint startbit = (uint)decodeDataReader.GetInt32(3);
                uint maxbits = (uint)decodeDataReader.GetInt32(4);
                uint codingId = (uint)decodeDataReader.GetInt32(5);
                string Format = decodeDataReader.GetString(6);
                string tmpRetVal;
                if (maxbits > 48)
                    tmpRetVal = "binary content";
                else
                {

                    // Start bits in the table are one-based, hence the minus one for the
                    // zero-based extractor.
                    ulong val =
                        util_xtractBigint(intvShortFrame, startbit - 1, maxbits);
                    tmpRetVal = decodeAdsbField(name, startbit, maxbits, codingId, Format, val);
                }
                retVal = retVal + name + " = " + tmpRetVal + ", ";
            }
            decodeDataReader.Close();
            return retVal;
        }
        /// <summary>
        /// Adds one row to rptTbl, which should come from getReportTable. The four fixed values are
        /// stored by column name, then each shown field of the chosen mask is decoded and stored
        /// under the column matching its name; columns with no matching field get no value from
        /// this frame.
        /// </summary>
        public void decodeFrameIntoReport(string tStampStr, string MaskName, string Ant, string UatFrameHex, ref DataTable rptTbl)
        {
            int col;
            ulong val;
            string[] data;

            int hexCount = UatFrameHex.Length / 2;
            byte[] intvShortFrame = new byte[hexCount];

            // Convert text frame into array of bytes

            int count = 0;
            while (count < hexCount)
            {
                intvShortFrame[count] = byte.Parse(UatFrameHex.Substring(2 * count, 2),
                    System.Globalization.NumberStyles.HexNumber);
                count++;
            }

            // The array is sized to the table's columns so values can be placed by column index in
            // any order.
            data = new string[rptTbl.Columns.Count];
            col = rptTbl.Columns.IndexOf("TimeStamp");
            data[col] = tStampStr;
            col = rptTbl.Columns.IndexOf("MaskName");
            data[col] = MaskName;
            col = rptTbl.Columns.IndexOf("Ant/Gen");
            data[col] = Ant;
            col = rptTbl.Columns.IndexOf("Data");
            data[col] = UatFrameHex;
            int uatMask;
            // Short frames follow different rules here. If byte 0's top five bits are zero and the
            // frame is over 30 bytes, the mask is 497; if they are nonzero and the frame is under
            // 48 bytes, it is 496. Only other short frames use 431 plus those bits, with the
            // byte-12 adjustment.
            if(intvShortFrame.Length < 200)
            {
                uint dLen = (uint)intvShortFrame[0] / 8;
                if (dLen == 0 && intvShortFrame.Length > 30)
                    uatMask = 497;
                else if (dLen > 0 && intvShortFrame.Length < 48)
                    uatMask = 496;
                else
                {
                    uatMask = 431 + intvShortFrame[0] / 8;
                    if (uatMask < 442 && ((intvShortFrame[12] & 0xc0) == 0x80))
                        uatMask += 32;
                }
            }
            else
                uatMask = 430;
 SqlCeDataReader decodeDataReader = getColumnReader((uint)uatMask);
            while (decodeDataReader.Read())
            {
                string name = decodeDataReader.GetString(1);
                uint startbit = (uint)decodeDataReader.GetInt32(3);
                uint maxbits = (uint)decodeDataReader.GetInt32(4);
                uint codingId = (uint)decodeDataReader.GetInt32(5);
                string Format = decodeDataReader.GetString(6);
                string tmpRetVal;
                // Fields wider than 64 bits do not fit the extractor's ulong. Narrower fields, up
                // to 64 bits, are fully decoded, unlike the 48-bit cutoff in
                // decodeFrameIntoString.
                if (maxbits > 64)
                {
                    // The hex dump copies the whole bytes that cover the field; start bits are
                    // one-based here as in the decoded path.
                    uint startByte = (startbit - 1) / 8;
                    uint numBytes = (maxbits + ((startbit - 1) % 8)) % 8 == 0 ? (maxbits + ((startbit - 1) % 8)) / 8 : (maxbits + ((startbit - 1) % 8)) / 8 + 1;
                    byte[] temp = new byte[numBytes];
                    Array.Copy(intvShortFrame, startByte, temp, 0, numBytes);
                    tmpRetVal = util_binary2HEX(temp);
 
                }
                else
                {

                    val = util_xtractBigint(intvShortFrame, startbit - 1, maxbits);
                    tmpRetVal = decodeAdsbField(name, startbit, maxbits, codingId, Format, val);
                }
                // IndexOf returns -1 for a name with no column, so each shown field name must
                // match a column of rptTbl, or the store below throws.
                col = rptTbl.Columns.IndexOf(name);
                data[col] = tmpRetVal;
            }
            // The string array is passed as the row's value array, with one entry per column in
            // column order.
            rptTbl.Rows.Add(data);
            decodeDataReader.Close();
        }
       
    }
}
