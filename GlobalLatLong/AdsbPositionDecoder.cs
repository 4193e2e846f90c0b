/*
 * Turns a pair of ADS-B position messages, given as 28-digit hex strings, into decimal latitude
 * and longitude text, plus either an altitude or a surface movement and track value. Both public
 * methods parse the strings into 14-byte arrays and pull 17-bit latitude and longitude counts from
 * bytes 6 to 10. They sort these into even and odd using the flag bit of the first message, then
 * solve for zone indices from the two frames. The airborne path adds a 12-bit altitude, decoded
 * either linearly or through ConvertQBitZeroToAltitude. The surface path uses quarter-sized spans
 * and shifts the result toward the caller's own position. The class holds no fields, so calls are
 * independent.
 */
using System;
using System.Text;

namespace GlobalLatLong
{
    /// <summary>
    /// Global Latitude-Longitude decoding class
    /// </summary>
    public class AdsbPositionDecoder
    {
        /// <summary>
        /// Decodes airborne global 17-bit latitude, longitude, barometric altitude
        /// given a pair of global (odd and even) ADS-B messages via 1090MHz and
        /// returns a string array containing latitude, longitude, and barometric altitude.
        /// </summary>
        /// <param name="message1">Message without prepended '*' and appended ';'</param>
        /// <param name="message2">Message without prepended '*' and appended ';'</param>
        /// <returns>latitude, longitude, and barometric altitude</returns>
        public string[] DecodeAirborneLatLongAlt(string message1, string message2)
        {
            double[] latLong = new double[3];
            uint lat0, lon0, lat1, lon1;
            byte[] bytearray1;
            byte[] bytearray2;
            double DlatEven, DlatOdd;
            uint LAT_ZONE_NLAT;       // number of zones  
            int j;
            double rlatEven, rlatOdd;
            int m, mOdd;
            uint NL, NL_1, NL_2;
            int NL_low;
            double DlonEven, DlonOdd, rlonEven, rlonOdd;
            bool FlagIsOdd;
            ushort aaq;                       //  12-bit altitude code, Q bit at 0x10
            bool flagOK;
            string[] sRetValue;


            LAT_ZONE_NLAT = 15;        // number of latitude zones
            flagOK = false;
            sRetValue = new string[3];


            // convert hex ascii string into 14 byte bytearrays
            bytearray1 = ConvertHexStringtoByte(message1);
            bytearray2 = ConvertHexStringtoByte(message2);

            // Latitude zone heights: 360/60 = 6.0 degrees for even frames and 360/59 ≈ 6.1017 for
            // odd frames.
            DlatEven = (360.0 / (4 * LAT_ZONE_NLAT));
            DlatOdd = (360.0 / (4 * LAT_ZONE_NLAT - 1));

            // Only message1's 0x04 bit of byte 6 is read; message2 is taken to be the opposite
            // kind of frame.
            FlagIsOdd = (bytearray1[6] & 4) != 0;

            // parse raw values of BYTE1.[6,7,8], BYTE2.[6,7,8], and construct LAT_EVEN and LAT_ODD;
            // construct LON_EVEN and LON_ODD, considering the case when the first message received
            // is LAT_ODD 
            if (FlagIsOdd == false)
            {
                // Latitude is 17 bits: the low two bits of byte 6, all of byte 7 and the top seven
                // bits of byte 8. Longitude is the low bit of byte 8 followed by bytes 9 and 10.
                // Here message1 is even, so index 0 holds the even frame and index 1 the odd one.
                lat0 = (uint)((bytearray1[6] & 0x03) << 15 | bytearray1[7] << 7 | (bytearray1[8] & 0xfe) >> 1);
                lat1 = (uint)((bytearray2[6] & 0x03) << 15 | bytearray2[7] << 7 | (bytearray2[8] & 0xfe) >> 1);
                lon0 = (uint)((bytearray1[8] & 0x01) << 16 | bytearray1[9] << 8 | bytearray1[10]);
                lon1 = (uint)((bytearray2[8] & 0x01) << 16 | bytearray2[9] << 8 | bytearray2[10]);
            }
            else
            {
                // Same extraction with the roles swapped, so lat0/lon0 still come from the even
                // frame whichever order the messages arrive in.
                lat1 = (uint)((bytearray1[6] & 0x03) << 15 | bytearray1[7] << 7 | (bytearray1[8] & 0xfe) >> 1);
                lat0 = (uint)((bytearray2[6] & 0x03) << 15 | bytearray2[7] << 7 | (bytearray2[8] & 0xfe) >> 1);
                lon1 = (uint)((bytearray1[8] & 0x01) << 16 | bytearray1[9] << 8 | bytearray1[10]);
                lon0 = (uint)((bytearray2[8] & 0x01) << 16 | bytearray2[9] << 8 | bytearray2[10]);
            }

            // j is the latitude zone index, rounded to nearest. Example: lat0 = lat1 = 65536 (half
            // of 2^17) gives (59−60)·65536/131072 = −0.5; adding 0.5 and flooring gives 0.
            j = (int)(Math.Floor((59.0 * lat0 - 60.0 * lat1) / Math.Pow(2.0, 17) + 0.5));

            // C# % keeps the sign of j, so a negative j yields a negative latitude. Continuing the
            // example, 6.0 · (0 + 0.5) = 3.0 degrees.
            rlatEven = DlatEven * (j % 60 + lat0 / Math.Pow(2.0, 17));

            // A value at or beyond ±270 is moved by a full 360 degrees, so 300 becomes −60.
            if (rlatEven >= 270.0) 
                rlatEven -= 360.0;
            else if (rlatEven <= -270.0) 
                rlatEven += 360.0;

            // Odd-frame latitude from the same j with 59 zones; the example gives 6.1017 · 0.5 ≈
            // 3.051.
            rlatOdd = DlatOdd * (j % 59 + lat1 / Math.Pow(2.0, 17));

            if (rlatOdd >= 270.0) 
                rlatOdd -= 360.0;
            else if (rlatOdd <= -270.0) 
                rlatOdd += 360.0;

            // Number of longitude zones at the even latitude, truncated by the uint cast. Near 0
            // degrees the ratio is close to 60, and it shrinks toward the poles. NL_1 repeats this
            // for the odd latitude.
            NL =  (uint)(2.0 * Math.PI / Math.Acos(1 - (1 - Math.Cos(Math.PI / (2 * LAT_ZONE_NLAT))) / Math.Pow(Math.Cos(Math.PI * rlatEven / 180.0), 2.0)));

            NL_1 = (uint)(2.0 * Math.PI / Math.Acos(1 - (1 - Math.Cos(Math.PI / (2 * LAT_ZONE_NLAT))) / Math.Pow(Math.Cos(Math.PI * rlatOdd / 180.0), 2.0)));

            // Clamps to at least 1 so the longitude width division never divides by zero.
            NL_2 = ((int)NL) >= 1 ? NL : 1;

            // The odd frame uses one fewer zone. Casting to int first means NL_1 = 0, whose uint
            // subtraction wraps to 4294967295, reads as −1 and is clamped to 1.
            NL_low = ((int)(NL_1 - 1)) >= 1 ? (int)(NL_1 - 1) : 1;

            DlonEven = 360.0 / (NL_2);

            DlonOdd = 360.0 / (NL_low);

            // Longitude zone index. The uint products can wrap below zero, and the (int) cast
            // turns that back into a negative number before dividing. Example: NL = 60 and lon0 =
            // lon1 = 65536 give −65536, /131072 = −0.5, so m = 0.
            m = (int)(Math.Floor((int)(lon0 * (NL - 1) - lon1 * NL) / Math.Pow(2.0, 17) + 0.5));

            mOdd = (int)(Math.Floor((int)(lon0 * (NL_1 - 1) - lon1 * NL_1) / Math.Pow(2.0, 17) + 0.5));

            // int % uint is evaluated as long, keeping the sign of m. Example: 360/60 · (0 + 0.5)
            // = 3.0. Results are then wrapped into [−180, 180).
            rlonEven = DlonEven * (m % NL_2 + lon0 / Math.Pow(2.0, 17));
            if (rlonEven >= 180.0) 
                rlonEven -= 360.0;
            else if (rlonEven < -180.0) 
                rlonEven += 360.0;

            // The odd longitude pairs mOdd with the width 360/NL_low and the odd count lon1.
            rlonOdd = DlonOdd * (mOdd % NL_low + lon1 / Math.Pow(2.0, 17));
            if (rlonOdd >= 180.0) 
                rlonOdd -= 360.0;
            else if (rlonOdd < -180.0) 
                rlonOdd += 360.0;

            // The returned position belongs to whichever frame message1 carries.
            if (FlagIsOdd == true)
            {
                latLong[0] = rlatOdd;
                latLong[1] = rlonOdd;
            }
            else
            {
                latLong[0] = rlatEven;
                latLong[1] = rlonEven;
            }

            // Altitude always comes from message1: all of byte 5 and the high nibble of byte 6
            // form a 12-bit code, and its 0x10 bit selects the linear encoding.
            aaq = (ushort)(bytearray1[5] << 4 | (bytearray1[6] & 0xF0) >> 4);
            if ((aaq & 0x10) != 0)
                flagOK = true;

            if (flagOK == false)
            {
                latLong[2] = ConvertQBitZeroToAltitude(aaq);
            }
            else
            {
                // Drops the 0x10 bit and closes the gap to get an 11-bit count in 25-unit steps
                // from −1000. Example: code 0x0B1 gives 0x01 | 0x050 = 81, and 25·81 − 1000 =
                // 1025.
                aaq = (ushort)((aaq & 0x0F) | (aaq & 0xFE0) >> 1);
                latLong[2] = 25 * aaq - 1000;
            }

            // ToString with a format uses the current culture, so the decimal separator follows
            // the thread's settings.
            sRetValue[0] = latLong[0].ToString("0.000000");
            sRetValue[1] = latLong[1].ToString("0.000000");
            sRetValue[2] = latLong[2].ToString("0");
            return (sRetValue);

        }

        /// <summary>
        /// converts a 28-character (0~9,A~F) string into a 14-byte array
        /// for example "8D800F60EA4A4F9019965332809A" is converted into
        /// { 8D, 80, 0F, 60, EA, 4A, 4F, 90, 19, 96, 53, 32, 80, 9A }
        /// </summary>
        /// <param name="text">a 28-character string</param>
        /// <returns>a 14-byte array</returns>
        private byte[] ConvertHexStringtoByte(string text)
        {
            // Each character pair becomes one byte, high nibble first. For example, "8D" gives
            // (56−48)<<4 = 0x80, plus 68−65+10 = 13, which is 0x8D.
            byte[] retValue = new byte[14];
            byte[] cText = System.Text.Encoding.ASCII.GetBytes(text);
            for (int k = 0; k < 14; k++)
            {
                retValue[k] =0;
                // '0'..'9' map by subtracting 48, and any other character is treated as an
                // uppercase letter: its offset from 'A' (65), plus 10. A string shorter than 28
                // characters makes the cText index throw IndexOutOfRangeException, and characters
                // past 28 are ignored.
                if (cText[2 * k] >= 48 && cText[2 * k] <= 57)
                    retValue[k] = (byte)((cText[2 * k] - 48) << 4);
                else
                    retValue[k] = (byte)((cText[2 * k] - 65 + 10) << 4);

                if (cText[2 * k + 1] >= 48 && cText[2 * k + 1] <= 57)
                    retValue[k] += (byte)(cText[2 * k + 1] - 48);
                else
                    retValue[k] += (byte)(cText[2 * k + 1] - 65 + 10);
            }
            return retValue;
        }

        /// <summary>
        /// Decodes a 12-bit altitude code whose 0x10 bit is clear, returning −2000 for the c1
        /// patterns it rejects.
        /// </summary>
        private double ConvertQBitZeroToAltitude(ushort code)
        {
            ushort c1, t1, t2, parity;
            int i;
            ushort[] emu_f1 = { 0, 400 };
            ushort[] emu_f2 = { 200, 200 };
            ushort[] emu_f3 = { 100, 300 };
            ushort[] emu_f4 = { 400, 0 };
            ushort[] emu_f6 = { 300, 100 };

            double retValue = 0;

            // c1 packs code bits 0x800, 0x200 and 0x80 into a 3-bit value, with 0x80 as its low
            // bit.
            c1 = (ushort)((code & 0x800) >> 9 | (code & 0x200) >> 8 | (code & 0x80) >> 7);
            // t1 is eight more bits, reordered and then shifted right by 3. Bit 7 comes from 0x4,
            // bit 6 from 0x1, bit 5 from 0x400, bit 4 from 0x100, bits 3 and 2 from 0x40 and 0x20,
            // bit 1 from 0x8 and bit 0 from 0x2. The 0x10 bit is left out.
            t1 = (ushort)(((code & 0x400) >> 2 | (code & 0x100) >> 1 | (code & 0x40) | (code & 0x20) | (code & 0x8) << 1 | (code & 0x2) << 2 | (code & 0x4) << 8 | (code & 0x1) << 9) >> 3);
            t2 = (ushort)(t1 & 0x80);

            // Each lower bit of t2 is the XOR of the bit above it in t2 and the same bit of t1,
            // which turns the Gray-coded t1 into a plain binary count.
            for (i = 6; i >= 0; i--)
                t2 |= (ushort)(((t2 >> (i + 1) & 1) ^ (t1 >> i & 1)) << i);

            // parity ends as 0 or 1, the low bit of t1's set-bit count, and picks the column of
            // the emu_f tables.
            for (i = 0, parity = 0; i < 8; i++)
                if (((t1 >> i) & 1) == 1)
                    parity++;
            parity &= 1;
            // c1 values 0, 5 and 7, and any code with the 0x10 bit set, return −2000 at once. For
            // example, code 0 has c1 = 0.
            switch(c1)
            {
                case 0:
                case 5:
                case 7:
                    retValue = -2000;
                    return retValue;
                default:
                    if ((code & 0x10) != 0)
                    {
                        retValue = -2000;
                        return retValue;
                    }
                    break;
            }

            // Each remaining c1 picks an offset by parity: c1 = 1 gives 0 for parity 0 and 400 for
            // parity 1.
            switch(c1)
            {
                case 1:
                    retValue = emu_f1[parity];
                    break;
                case 2:
                    retValue = emu_f2[parity];
                    break;
                case 3:
                    retValue = emu_f3[parity];
                    break;
                case 4:
                    retValue = emu_f4[parity];
                    break;
                case 6:
                    retValue = emu_f6[parity];
                    break;
            }
            // Adds 500 per t2 step from a base of −1200. Example: code 0x82 has c1 = 1, t1 = 1, t2
            // = 1 and parity 1, so 400 + 500 − 1200 = −300.
            retValue = retValue + t2 * 500 - 1200;
            return retValue;
        }

        /// <summary>
        /// Decodes airborn global 17-bit latitude and longitude given current position lat long (own)
        /// a pair of global (odd and even) ADS-B messages via 1090MHz and
        /// returns a string array containing latitude, longitude, 
        /// movement message, and ground track.
        /// </summary>
        /// <param name="message1">Message without prepended '*' and appended ';'</param>
        /// <param name="message2">Message without prepended '*' and appended ';'</param>
        /// <returns>latitude, longitude, movement, ground track</returns>
        public string[] DecodeSurfaceLatLongAlt(string message1, string message2, double own_lat, double own_lng)
        {
            // Repeats the airborne pairing and zone-index steps with 90-degree spans, then uses
            // own_lat and own_lng to move the result into the caller's hemisphere and longitude
            // quadrant. The four strings returned are latitude, longitude, movement text and track
            // text.
            double[] latLong = new double[3];
            uint LAT_ZONE_NLAT, lat0, lon0, lat1, lon1;
            byte[] bytearray1;
            byte[] bytearray2;
            double DlatEven, DlatOdd, DlonEven, DlonOdd;
            int j;
            double rlatEven, rlatOdd, rlonEven, rlonOdd;
            int m, mOdd;
            uint NL, NL_1, NL_2;
            uint NL_low;
            bool FlagIsOdd;
            string[] sRetValue;
            ushort movement, track;
            double movementValue;

            LAT_ZONE_NLAT = 15;        // number of latitude zones
            sRetValue = new string[4];

            // pasre message into bytearrays
            bytearray1 = ConvertHexStringtoByte(message1);
            bytearray2 = ConvertHexStringtoByte(message2);

            // surface latitude zone sizes (90/60 and 90/59 degrees)
            DlatEven = 1.5;
            DlatOdd = 1.5254237288135593;

            FlagIsOdd = (bytearray1[6] & 4) != 0;

            // parse raw values of BYTE1.[6,7,8], BYTE2.[6,7,8], and construct LAT_EVEN and LAT_ODD;
            // construct LON_EVEN and LON_ODD, considering the case when the first message received
            // is LAT_ODD 
            if (FlagIsOdd == false)
            {
                lat0 = (uint)((bytearray1[6] & 0x03) << 15 | bytearray1[7] << 7 | (bytearray1[8] & 0xfe) >> 1);
                lat1 = (uint)((bytearray2[6] & 0x03) << 15 | bytearray2[7] << 7 | (bytearray2[8] & 0xfe) >> 1);
                lon0 = (uint)((bytearray1[8] & 0x01) << 16 | bytearray1[9] << 8 | bytearray1[10]);
                lon1 = (uint)((bytearray2[8] & 0x01) << 16 | bytearray2[9] << 8 | bytearray2[10]);
            }
            else
            {
                lat1 = (uint)((bytearray1[6] & 0x03) << 15 | bytearray1[7] << 7 | (bytearray1[8] & 0xfe) >> 1);
                lat0 = (uint)((bytearray2[6] & 0x03) << 15 | bytearray2[7] << 7 | (bytearray2[8] & 0xfe) >> 1);
                lon1 = (uint)((bytearray1[8] & 0x01) << 16 | bytearray1[9] << 8 | bytearray1[10]);
                lon0 = (uint)((bytearray2[8] & 0x01) << 16 | bytearray2[9] << 8 | bytearray2[10]);
            }

            j = (int)(Math.Floor((59.0 * lat0 - 60.0 * lat1) / Math.Pow(2.0, 17) + 0.5));

            // j % 60.0 is a double remainder with the sign of j. With lat0 = lat1 = 65536, j = 0
            // and rlatEven = 1.5 · 0.5 = 0.75.
            rlatEven = DlatEven * (j % 60.0 + lat0 / Math.Pow(2.0, 17));

            // Moves the latitude by 90 degrees into the caller's hemisphere: with own_lat = −20, a
            // value of 30 becomes −60. An own_lat of exactly 0 leaves it unchanged.
            if (own_lat < 0.0 && rlatEven > 0.0)  // part of PFIX
                rlatEven -= 90.0;
            else
                if (own_lat > 0.0 && rlatEven < 0.0)
                    rlatEven += 90.0;

            rlatOdd = DlatOdd * (j % 59.0 + lat1 / Math.Pow(2.0, 17));

            if (own_lat < 0.0 && rlatOdd > 0.0) // part of PFIX
                rlatOdd -= 90.0;
            else
                if (own_lat > 0.0 && rlatOdd < 0.0)
                    rlatOdd += 90.0;

            // Zone counts use the same 15-zone formula as the airborne method; only the longitude
            // span below changes from 360 to 90 degrees.
            NL = (uint)(2.0 * Math.PI / Math.Acos(1 - (1 - Math.Cos(Math.PI / (2 * LAT_ZONE_NLAT))) / Math.Pow(Math.Cos(Math.PI * rlatEven / 180.0), 2.0)));

            NL_1 = (uint)(2.0 * Math.PI / Math.Acos(1 - (1 - Math.Cos(Math.PI / (2 * LAT_ZONE_NLAT))) / Math.Pow(Math.Cos(Math.PI * rlatOdd / 180.0), 2.0)));

            NL_2 = NL >= 1 ? NL : 1;

            NL_low = (NL_1 - 1) >= 1 ? (NL_1 - 1) : 1;

            // Longitude zones cover 90 degrees, so NL = 60 gives 1.5 degrees each.
            DlonEven = 90.0 / NL_2;

            DlonOdd = 90.0 / NL_low;

            m = (int)(Math.Floor((int)(lon0 * (NL - 1) - lon1 * NL) / Math.Pow(2.0, 17) + 0.5));

            mOdd = (int)(Math.Floor((int)(lon0 * (NL_1 - 1) - lon1 * NL_1) / Math.Pow(2.0, 17) + 0.5));

            // No ±180 wrap here; the quadrant step below places the value instead.
            rlonEven = DlonEven * (m % NL_2 + lon0 / Math.Pow(2.0, 17));

            rlonOdd = DlonOdd * (mOdd % NL_low + lon1 / Math.Pow(2.0, 17));

            // The sign of rlonEven alone decides the shift, and the odd value gets the same shift.
            // For own_lng in [90, 180), a negative value gains 180 and any other value gains 90.
            // Example: own_lng = 100 and rlonEven = 10 give 100.
            if (own_lng >= 90.0 && own_lng < 180.0)
            {
                if (rlonEven < 0.0)
                {
                    rlonEven += 180.0;
                    rlonOdd += 180.0;
                }
                else
                {
                    rlonEven += 90.0;
                    rlonOdd += 90.0;
                }
            }
            else
                if (own_lng >= -90.0 && own_lng < 0.0)
                {
                    // For own_lng in [−90, 0), only a positive value moves, by −90.
                    if (rlonEven > 0.0)
                    {
                        rlonEven -= 90.0;
                        rlonOdd -= 90.0;
                    }
                }
                else
                    if (own_lng >= -180.0 && own_lng < -90.0)
                    {
                        // For own_lng in [−180, −90), a negative value moves by −90 and any other
                        // value moves by −180.
                        if (rlonEven < 0.0)
                        {
                            rlonEven += -90.0;
                            rlonOdd += -90.0;
                        }
                        else
                        {
                            rlonEven -= 180.0;
                            rlonOdd -= 180.0;
                        }
                    }
                    else
                    {
                        // For any remaining own_lng, including [0, 90) and values outside ±180,
                        // only a negative value moves, up by 90.
                        if (rlonEven < 0.0)
                        {
                            rlonEven += 90.0;
                            rlonOdd += 90.0;
                        }
                    }

            if (FlagIsOdd == true)
            {
                latLong[0] = rlatOdd;
                latLong[1] = rlonOdd;
            }
            else
            {
                latLong[0] = rlatEven;
                latLong[1] = rlonEven;
            }

            // Movement is 7 bits of message1: the low three bits of byte 4 and the high nibble of
            // byte 5.
            movement = (ushort)(((ushort)(bytearray1[4] & 0x07)) << 4 | (bytearray1[5] & 0xF0) >> 4);

            // Piecewise scale whose step grows with the code: 3..8 step about 0.1458 from 0.125,
            // 9..12 step 0.25, 13..38 step 0.5, 39..93 step 1, 94..108 step 2, 109..123 step 5.
            // For example, 13 gives 2.500 and 39 gives 16.000. Codes 125..127 fall to "Reserved".
            if (movement == 0)
                sRetValue[2] = "No Movement";
            else if (movement == 1)
                sRetValue[2] = "0";
            else if (movement == 2)
                sRetValue[2] = "<= 0.125";
            else if (movement >= 3 && movement <= 8)
            {
                movementValue = (movement - 2) * 0.14583331440144 + 0.125;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement >= 9 && movement <= 12)
            {
                movementValue = (movement - 8) * 0.25 + 1;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement >= 13 && movement <= 38)
            {
                movementValue = (movement - 12) * 0.5 + 2;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement >= 39 && movement <= 93)
            {
                movementValue = (movement - 38) * 1 + 15;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement >= 94 && movement <= 108)
            {
                movementValue = (movement - 93) * 2 + 70;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement >= 109 && movement <= 123)
            {
                movementValue = (movement - 108) * 5 + 100;
                sRetValue[2] = movementValue.ToString("0.000");
            }
            else if (movement == 124)
                sRetValue[2] = "> 175";
            else
                sRetValue[2] = "Reserved";

            // sRetValue[2] is the movement message and is already done

            if ((bytearray1[5] & 0x08) == 0) // track angle valid?
            {
                sRetValue[3] = "Not Valid";
            }
            else
            {
                // Track is 7 bits, the low three of byte 5 and the high nibble of byte 6, at
                // 360/128 degrees per step; 32 gives 90.000.
                track = (ushort)((((ushort)(bytearray1[5] & 0x07)) << 4) | ((bytearray1[6] & 0xF0) >> 4));
                movementValue = track * 360.0 / 128.0;
                sRetValue[3] = movementValue.ToString("0.000");
            }
            // sRetValue[3] is the ground track and is already done

            sRetValue[0] = latLong[0].ToString("0.000000");
            sRetValue[1] = latLong[1].ToString("0.000000");

            return (sRetValue);
        }
    }
}
