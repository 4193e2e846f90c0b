/*
 * Unit tests for three decoding libraries. atgcoding is covered for bit-string and hex conversion,
 * Mode S parity, altitude codes, CPR positions and field scalings. AdsbPositionDecoder is covered
 * for airborne and surface positions from even and odd message pairs. CUatDecoder is covered for
 * its UAT field decoders and for frame decoding driven by layouts read from the sample .sdf. Each
 * test class keeps one instance of the class under test in a readonly field. The atgcoding tests
 * set OwnLatitude and OwnLongitude before the calls that use the own position. The UAT frame test
 * assigns an open connection to UatDecoderConn before building the report table or decoding any
 * frame.
 */
using System;
using System.Linq;
using System.Data.SqlServerCe;
using GlobalLatLong;
using RenvaVik;
using UATdecoding;
using Xunit;

namespace TTG700.Tests
{
    /// <summary>RenvaVik.atgcoding.</summary>
    public class AtgcodingTests
    {
        /// <summary>
        /// xUnit creates a new test class instance for every test, so an own position set in one
        /// test does not carry into another.
        /// </summary>
        private readonly atgcoding atg = new atgcoding();

        [Fact]
        public void HexAndBinaryConversions()
        {
            // A3 is 10100011, padded with leading zeros up to the 12 requested bits.
            Assert.Equal("000010100011", atg.GetBinFormat("A3", 12));
            Assert.Equal("A3", atg.GetHexFormat("10100011"));
            // Leading bits that do not fill a nibble or a byte are dropped.
            Assert.Equal("A3", atg.GetHexFormat("110100011"));
            // The 17 bits lose their leading 1, and the remaining 16 split into 10100011 = 0xA3
            // and 11110000 = 0xF0.
            Assert.Equal(new byte[] { 0xA3, 0xF0 }, atg.GetBytes("11010001111110000"));
        }

        [Fact]
        public void EncodingByMode_PutsTheParityInTheLast24Bits()
        {
            // msg holds seven 16-bit words (7 × 16 = 112 bits); msg and ppi are both filled
            // through ref.
            ushort[] msg = new ushort[7];
            uint ppi = 0;
            // 22 hex digits give 88 data bits, and 24 zero bits are appended as room for the
            // parity, making 112.
            string source = atg.GetBinFormat("8D4840D6202CC371C32CE0", 88) + new string('0', 24);
            atg.Encoding_ByMode(msktype.DFModeS112Bits, 112, 0x4840D6, ref source, ref msg, ref ppi);
            // The parity comes back in ppi and is also written over the last 24 bits of source,
            // which is why the hex ends in 576098.
            Assert.Equal(0x576098u, ppi);
            Assert.Equal("8D4840D6202CC371C32CE0576098", atg.GetHexFormat(source));

            // 32 data bits plus 24 parity bits make a 56-bit message.
            source = atg.GetBinFormat("5D4840D6", 32) + new string('0', 24);
            atg.Encoding_ByMode(msktype.DFModeS56Bits, 56, 0x4840D6, ref source, ref msg, ref ppi);
            Assert.Equal(0xF8740Fu, ppi);
            // Any other 56-bit type gets the same parity, not the ppi passed in.
            source = atg.GetBinFormat("5D4840D6", 32) + new string('0', 24);
            // ppi is reset to 0 so the matching value can only have come from the computation.
            ppi = 0;
            atg.Encoding_ByMode(msktype.BDS, 56, 0x4840D6, ref source, ref msg, ref ppi);
            Assert.Equal(0xF8740Fu, ppi);

            // An interrogation's address/parity field depends on the address.
            source = atg.GetBinFormat("20001838", 32) + new string('0', 24);
            atg.Encoding_ByMode(msktype.UFInterrogation56Bits, 56, 0x4840D6, ref source, ref msg, ref ppi);
            Assert.Equal("2000183861FE9F", atg.GetHexFormat(source));
            string other = atg.GetBinFormat("20001838", 32) + new string('0', 24);
            uint otherPpi = 0;
            // The address differs from the one above by one, and the resulting parity differs, so
            // the address enters the field.
            atg.Encoding_ByMode(msktype.UFInterrogation56Bits, 56, 0x4840D7, ref other, ref msg, ref otherPpi);
            Assert.NotEqual(ppi, otherPpi);
        }

        [Fact]
        public void RangeBearingAndLatitudeLongitude_RoundTrip()
        {
            atg.OwnLatitude = 52;
            atg.OwnLongitude = 4;
            double lat = 0, lon = 0, range = 0, brg = 0;
            // Own position 52 N, 4 E; the call takes range 10 and bearing 90 and writes the target
            // position through the ref arguments.
            atg.CalculateLatitudeLongitude(10, 90, 0, ref lat, ref lon);
            // 10 NM east at 52 N is about 10 / 60 / cos(52) = 0.27 degrees of longitude.
            Assert.Equal(52.0, lat, 2);
            Assert.Equal(4.27, lon, 2);
            // Converting the computed position back gives range 10 and bearing 90 to three
            // decimals.
            atg.CalculateRangeBrgPosition(1, lat, lon, 0, ref range, ref brg);
            Assert.Equal(10.0, range, 3);
            Assert.Equal(90.0, brg, 3);

            // A target further below than its range is put at the own position.
            atg.CalculateLatitudeLongitude(1, 90, 20000, ref lat, ref lon);
            // Exact equality: the own position is returned unchanged, with no rounding.
            Assert.Equal(52.0, lat);
            Assert.Equal(4.0, lon);
        }

        [Fact]
        public void AltitudeCodes_EncodeAndDecode()
        {
            // 25-ft code: (38000 + 1000) / 25 = 1560 = 0x618, Q bit inserted at 0x10.
            Assert.Equal(0xC38, atg.CalculateAltitude(38000, true));
            Assert.Equal(38000, atg.DecodedAltitude(0xC38, true));
            // The AC field also carries the M bit at 0x40.
            Assert.Equal(0x1838u, atg.CalculateAC(38000, true));
            Assert.Equal(0x1838u, atg.CalculateBinaryAC(38000, true));
            Assert.Equal(38000, atg.DecodedAC(0x1838, true));
            // Above 50175 ft the Gillham code is used.
            Assert.Equal(atg.CalculateGilhamAC(60000, true), atg.CalculateAC(60000, true));
            Assert.Equal(60000, atg.DecodedAC(atg.CalculateGilhamAC(60000, true), true));
            Assert.Equal(60000, atg.DecodedAltitude(atg.CalculateAltitude(60000, true), true));
            // Decoding with the second argument false gives 0 for the same code, and a zero AC
            // decodes to 0.
            Assert.Equal(0, atg.DecodedAltitude(0xC38, false));
            Assert.Equal(0, atg.DecodedAC(0, true));
        }

        [Fact]
        public void CprPositions_EncodeThenDecodeNearTheOwnPosition()
        {
            // The own position is set close to the target so a single frame can be decoded
            // locally.
            atg.OwnLatitude = 52.0;
            atg.OwnLongitude = 4.0;
            bool status = false;
            // Even frame of the well-known position 52.2572 N, 3.91937 E.
            uint yz = atg.EncodedEvenPosLatitude(1, 52.2572);
            uint xz = atg.EncodedEvenPosLongitude(1, 3.91937);
            Assert.Equal(93000u, yz);
            Assert.Equal(51372u, xz);
            // The third argument selects the even (0) or odd (1) frame, matching the encoder used;
            // status reports a successful decode.
            Assert.Equal(52.2572, atg.DecodedPosLatitude(1, 1, 0, yz, ref status), 4);
            Assert.Equal(3.91937, atg.DecodedPosLongitude(1, 1, 0, xz, ref status), 4);
            Assert.True(status);

            yz = atg.EncodedOddPosLatitude(1, 52.2572);
            xz = atg.EncodedOddPosLongitude(1, 3.91937);
            Assert.Equal(52.2572, atg.DecodedPosLatitude(1, 1, 1, yz, ref status), 4);
            Assert.Equal(3.91937, atg.DecodedPosLongitude(1, 1, 1, xz, ref status), 4);
            // An airborne frame of format type 0 carries no position.
            Assert.Equal(0, atg.DecodedPosLatitude(1, 0, 0, yz, ref status));
        }

        [Fact]
        public void FieldValueDecodersAndEncoders()
        {
            bool status = true;
            byte sign = 0;
            // The plain form keeps the sign in the 8-bit value; the sign-bit form returns the
            // magnitude and hands the sign back through ref, where it is 1 for -5.
            Assert.Equal(-5, atg.TwoComplementDecoding(atg.TwoComplementEncoding(-5, 8), 8));
            Assert.Equal(-5, atg.TwoComplementSignBitDecoding(atg.TwoComplementSignBitEncoding(-5, ref sign, 8), sign, 8));
            Assert.Equal(1, sign);
            // (640 / 64) + 1 = 11, and back (11 - 1) * 64; a raw 0 stays 0.
            Assert.Equal(11u, atg.SubtractOneAndTimesByLSBEncoding(640, 64, 9, true));
            Assert.Equal(640u, atg.SubtractOneAndTimesByLSBDecoding(11, 64, 9, 0, 1000, ref status));
            Assert.Equal(0u, atg.SubtractOneAndTimesByLSBDecoding(0, 64, 9, 0, 1000, ref status));
            // 12.5 / 0.25 = 50 steps; the decoder is given the range 0 to 100.
            Assert.Equal(50u, atg.TimesByLSBEncoding(12.5, 0.25, 8));
            Assert.Equal(12.5, atg.TimesByLSBDecoding(50, 0.25, 0, 100, ref status, 8));
            // -12.5 gives the magnitude 50, with the sign returned separately as 1.
            uint magnitude = atg.SignBitTimesByLSBEncoding(-12.5, 0.25, 8, ref sign);
            Assert.Equal(1, sign);
            Assert.Equal(-12.5, atg.SignBitTimesByLSBDecoding(magnitude, 0.25, ref status, 8, sign));
            // A negative angle comes back as its positive equivalent.
            magnitude = atg.AngleSignBitTimesByLSBEncoding(-90, 180.0 / 256, 8, ref sign);
            Assert.Equal(270, atg.AngleSignBitTimesByLSBDecoding(magnitude, 180.0 / 256, ref status, 8, sign));
            // VHF: 1 kHz steps from 118 MHz.
            Assert.Equal(3500u, atg.VHFEncoding(121.5));
            Assert.Equal(121.5, atg.VHFDecoding(3500), 6);
            // With an LSB of 0.1, 1013.25 comes back as 1013.2; the last 0.05 is lost.
            Assert.Equal(1013.2, atg.BaroPressureDecoding(atg.BaroPressureEncoding(1013.25, 0.1, 12), 0.1, 0, 4000, ref status, 12), 6);
            // Octal mode codes: all digit bits set (no M bit) give 77 and 7777.
            Assert.Equal(77, atg.TwoOctalCodeDecoding(0xAAA));
            Assert.Equal(7777, atg.FourOctalCodeDecoding(0x1FBF));
            // 7500 survives an encode and decode round trip through the 13-bit mode code.
            Assert.Equal(7500, atg.ModeCodeDecoding(atg.ModeCodeEncoding(7500, 1), 1, ref status, 13, 1));
            // Ident characters: 'K' is 11, space and digits keep their codes.
            Assert.Equal(11, atg.IdentEncoding((byte)'K'));
            Assert.Equal((byte)'K', atg.IdentDecoding(11));
            Assert.Equal(32, atg.IdentEncoding((byte)' '));
            Assert.Equal((byte)'7', atg.IdentDecoding(55));
            // 64 is past the character table and decodes to 0.
            Assert.Equal(0, atg.IdentDecoding(64));
        }

        [Fact]
        public void ModeAIdent_7500_EncodesAndDecodes()
        {
            // 7500 octal packs to 0xF40; A4 A2 B4 (0x800, 0x200, 0x80)... give 0x0AA2.
            ushort code = atg.EncodedModeAIdent(0xF40);
            Assert.Equal(0x0AA2, code);
            byte a = 0, b = 0, c = 0, d = 0;
            // The decoder returns the packed 0xF40 and also the four octal digits, one per ref
            // byte.
            Assert.Equal(0xF40, atg.DecodingModeAIdent(code, ref a, ref b, ref c, ref d));
            Assert.Equal(new byte[] { 7, 5, 0, 0 }, new[] { a, b, c, d });
        }
    }

    /// <summary>GlobalLatLong.AdsbPositionDecoder.</summary>
    public class AdsbPositionDecoderTests
    {
        /// <summary>
        /// Each frame is 28 hex digits, or 112 bits; the constants form one airborne even/odd pair
        /// and one surface even/odd pair.
        /// </summary>
        private const string AirEven = "8D40621D58C382D690C8AC2863A7", AirOdd = "8D40621D58C386435CC412692AD6";
        private const string SurfEven = "8C4841753AAB238733C8CD4020B1", SurfOdd = "8C4841753A8A35323FAEBDAC702D";
        private readonly AdsbPositionDecoder decoder = new AdsbPositionDecoder();

        [Fact]
        public void Airborne_ReturnsThePositionOfTheFirstMessage()
        {
            // The result holds latitude and longitude to six decimals, followed by the altitude.
            // Swapping the arguments gives the other frame's position, so the first argument picks
            // the message whose position is returned.
            Assert.Equal(new[] { "52.257202", "3.919373", "38000" }, decoder.DecodeAirborneLatLongAlt(AirEven, AirOdd));
            Assert.Equal(new[] { "52.265780", "3.938913", "38000" }, decoder.DecodeAirborneLatLongAlt(AirOdd, AirEven));
        }

        /// <summary>
        /// The candidate positions differ by multiples of 90 degrees: 52.323040 against −37.676960
        /// in latitude, and for instance 94.730473 − 4.730473 = 90 in longitude. The own position
        /// picks among them, while the movement 19.000 and track 140.625 stay the same.
        /// </summary>
        [Theory]
        [InlineData(51.99, 4.375, "52.323040", "4.730473")]
        [InlineData(51.99, 120.0, "52.323040", "94.730473")]
        [InlineData(-30.0, -45.0, "-37.676960", "-84.461766")]
        [InlineData(-30.0, -100.0, "-37.676960", "-174.461766")]
        public void Surface_PicksTheOwnHemisphereAndQuadrant(double ownLat, double ownLon, string lat, string lon)
        {
            string[] result = decoder.DecodeSurfaceLatLongAlt(SurfEven, SurfOdd, ownLat, ownLon);
            Assert.Equal(new[] { lat, lon, "19.000", "140.625" }, result);
        }

        [Theory]
        [InlineData(0, "No Movement")]
        [InlineData(1, "0")]
        [InlineData(2, "<= 0.125")]
        [InlineData(8, "1.000")]
        [InlineData(12, "2.000")]
        [InlineData(38, "15.000")]
        [InlineData(93, "70.000")]
        [InlineData(108, "100.000")]
        [InlineData(123, "175.000")]
        [InlineData(124, "> 175")]
        [InlineData(127, "Reserved")]
        public void Surface_MovementBands(int movement, string expected)
        {
            // Movement is the low 3 bits of byte 4 and the high nibble of byte 5; the track valid
            // bit (0x08 of byte 5) is cleared.
            byte[] frame = new byte[14];
            // Parses the 28 hex digits into 14 bytes.
            for (int i = 0; i < 14; i++) frame[i] = Convert.ToByte(SurfEven.Substring(2 * i, 2), 16);
            frame[4] = (byte)((frame[4] & 0xF8) | (movement >> 4));
            // Example: movement 38 = 0b0100110 puts 38 >> 4 = 2 into the low three bits of byte 4,
            // and 38 & 0x0F = 6 into the high nibble of byte 5 (0x60). Byte 5 keeps only its low
            // three bits, which clears 0x08.
            frame[5] = (byte)(((movement & 0x0F) << 4) | (frame[5] & 0x07));
            string hex = BitConverter.ToString(frame).Replace("-", "");
            string[] result = decoder.DecodeSurfaceLatLongAlt(hex, SurfOdd, 51.99, 4.375);
            Assert.Equal(expected, result[2]);
            // With the track valid bit cleared, the track field reads "Not Valid" whatever the
            // movement.
            Assert.Equal("Not Valid", result[3]);
        }
    }

    /// <summary>UATdecoding.CUatDecoder.</summary>
    public class CUatDecoderTests
    {
        private readonly CUatDecoder decoder = new CUatDecoder();
        private const string BasicFrame = "00A1B2C349F4A00666661B98029400000000";
        /// <summary>
        /// The two frames begin 00 and 08, and the decoded strings below report Payload Type 0 and
        /// 1 for them.
        /// </summary>
        private const string LongFrame = "08A1B2C30000000000000000000000000000003F3ED03184000102030405060708AB";

        [Fact]
        public void FieldDecoders()
        {
            // A raw 0 gives "Unknown"; the second argument changes how the same raw value is
            // scaled.
            Assert.Equal("Unknown", decoder.decodeAlt(0, 12));
            Assert.Equal("10000", decoder.decodeAlt(441, 12));
            Assert.Equal("960.0", decoder.decodeAlt(201, 9));
            Assert.Equal("320", decoder.decodeAlt(11, 11));
            Assert.Equal("25/ 34", decoder.decodeAVsize(3));
            // Three base-40 groups "_KL", "M10", "23 " (K = 20, L = 21, M = 22, space = 36).
            Assert.Equal("KLM1023 ", decoder.decodeCallSign_FpId((821UL << 32) | (35240UL << 16) | 3356UL));
            Assert.Equal("Light (ICAO) < 15500 lbs", decoder.decodeEmitterCategory(1));
            Assert.Equal("Lateral 04 m", decoder.decodeGPSantOffset(0x0A));
            Assert.Equal("No longitudinal data", decoder.decodeGPSantOffset(0x20));
            Assert.Equal("Longitudinal 08 m", decoder.decodeGPSantOffset(0x25));
            Assert.Equal("Rc < 0.1 NM", decoder.decodeHNIC(8));
            Assert.Equal("52.000008", decoder.decodeLatLng(2423376, 23));
            Assert.Equal("-90.000000", decoder.decodeLatLng(0xC00000, 24));
            Assert.Equal("EPU < 30 m", decoder.decodeNACp(9));
            Assert.Equal("< 1 m/s", decoder.decodeNACv(3));
            Assert.Equal("-180.00", decoder.decodeTargetHeading(0x1FF));
            Assert.Equal("90.00", decoder.decodeTrackHeading(128));
            Assert.Equal("Magnetic Heading", decoder.decodeTrackHeadingType(2));
            Assert.Equal("22 to 25", decoder.decodeUplinkFeedback(3));
            Assert.Equal("-40", decoder.decodeVel(0x40A, 1));
            Assert.Equal("10", decoder.decodeVel(0x00B, 2));
            Assert.Equal("-640", decoder.decodeVrate(0x20A));
            // A raw vertical rate of 0 means no data.
            Assert.Equal("Not Available", decoder.decodeVrate(0));
            Assert.Equal("0AFF", decoder.util_binary2HEX(new byte[] { 0x0A, 0xFF }));
            // 20·1600 + 21·40 + 22 = 32862, three base-40 digits.
            Assert.Equal("KLM", decoder.util_decodeBase40(20 * 1600 + 21 * 40 + 22));
        }

        [Fact]
        public void Frames_DecodeThroughTheLayoutsOfTheSdf()
        {
            SqlCeConnection cn = new SqlCeConnection("Data Source = " + SampleDatabase.Sdf + ";Max Database Size = 2047;");
            cn.Open();
            // The decoder reads its layouts and headers through this connection, so it must be set
            // before getReportTable or any decode call.
            decoder.UatDecoderConn = cn;

            System.Data.DataTable report = decoder.getReportTable();
            // Five fixed columns, then every shown header but Address.
            string[] names = new string[report.Columns.Count];
            for (int i = 0; i < names.Length; i++) names[i] = report.Columns[i].ColumnName;
            Assert.Equal(new[] { "MaskName", "Address", "Ant/Gen", "Data", "TimeStamp", "Payload Type", "Address Qualifier", "Latitude" }, names.Take(8));
            // 15 columns in all: five fixed ones and ten taken from the headers.
            Assert.Equal(15, report.Columns.Count);

            // Each decoded field is written as "name = value, ", including after the last one.
            Assert.Equal("Payload Type = 0, Address Qualifier = 0, Address = A1B2C3, Latitude = 52.000008, Longitude = 4.499996, Altitude = 10000, NIC = Rc < 0.1 NM, A/G State = 0, N/S Velocity = 164, ",
                decoder.decodeFrameIntoString(BasicFrame));
            // Layout 432: a 72-bit field is wider than the 48 bits this path decodes.
            Assert.Equal("Payload Type = 1, Address = A1B2C3, Call Sign = 1NA207  , Auxiliary = binary content, ",
                decoder.decodeFrameIntoString(LongFrame));

            // Layout 496 on the report path: up to 64 bits are decoded and wider fields dumped.
            decoder.decodeFrameIntoReport("T1", "UAT ADS-B Long", "Ant1", LongFrame, ref report);
            System.Data.DataRow row = report.Rows[0];
            Assert.Equal("1NA207  ", row["Call Sign"]);
            Assert.Equal("0102030405060708AB", row["Auxiliary"]);
            Assert.Equal("A1B2C3", row["Address"]);
            Assert.Equal("T1", row["TimeStamp"]);
            // Layout 497: a 64-bit field off a byte boundary spans nine bytes.
            decoder.decodeFrameIntoReport("T2", "UAT ADS-B Long", "Ant1", "00" + LongFrame.Substring(2), ref report);
            Assert.Equal("020406080A0C0E11", report.Rows[1]["Auxiliary"]);
            // The decoder holds this connection only as a reference, so it is closed here after
            // the last decode.
            cn.Close();
        }
    }
}
