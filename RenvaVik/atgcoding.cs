using System;
using System.Collections;
using System.ComponentModel;
using System.Text;
using System.Text.RegularExpressions;

namespace RenvaVik
{
	/// <summary>
	/// Summary description for atgcoding.
	/// </summary>
	public class atgcoding
	{
        private double[] latitudetable = new double[60];

        public msktype[] matchwithTTG = new msktype[25];

        /// <summary>
        /// Latitude zone sizes: 360/60 for even frames and 360/59 for odd frames.
        /// </summary>
        const double DLat0 = 6;
        const double DLat1 = 360.0 / 59;

        const double Deg2Rad = 0.0174532925199433;
        const double Rad2Deg = 180.0 / Math.PI;
        /// <summary>
        /// Multiplying altitude by this scale puts it in the same unit as range, because lla2ecef
        /// works in nautical miles.
        /// </summary>
        const double m2ft = 0.000164581961817;

        /// <summary>
        /// Latitudes decoded for the even (0) and odd (1) frame. DecodedPosLongitude reads these,
        /// so latitude must be decoded first with the same cprformat.
        /// </summary>
        public double RLat0;
        public double RLat1;
        /// <summary>
        /// Latitude last passed to an Encoded*PosLatitude method. The longitude encoders use it to
        /// pick the zone count, so latitude must be encoded first.
        /// </summary>
        public double RefLat;

        /// <summary>
        /// Largest altitude a 25-ft binary code can hold: 2047 * 25 - 1000 = 50175. Above it,
        /// Gillham encoding is used.
        /// </summary>
        const UInt32 AltitudeLimit = 50175;

        const byte TypeAirborne = 1;
        const byte TypeSurface = 2;
        const byte TypeIdent = 3;
        const byte TypeVelocity = 4;
        const byte TypeUndefine = 0;

        #region "Class Constructor"
        public atgcoding()
        {
            // Set Default Values.
            _FormatTypePos = 32;
            _CPRFormatPos = 53;
            _LatitudePos = 54;
            _LogFileSize = 0;
            _OwnLatitude = 0;
            _OwnLongitude = 0;
            _OwnAltitude = 0;
            _OwnNSVelocity = 0;
            _OwnEWVelocity = 0;
            _OwnAddress = 0;
            _ScenarioTime = 3000;
            _ASTXLatitude = 0;
            _ASTXLongitude = 0;

            //Format the latitude table
            latitudetable[0] = 90;
            // Each entry j is the latitude (degrees) at which the number of longitude zones drops
            // below 59 - j + 1. Entry 0 is the pole, and entry 59 stays 0. Counting entries
            // greater than |lat| therefore gives the zone count: 59 at the equator, 1 at the pole.
            for (byte j = 1; j < 59; j++)
                this.latitudetable[j] = 180.0 / Math.PI * Math.Acos(Math.Sqrt((1 - Math.Cos(Math.PI / 30)) / (1 - Math.Cos(2 * Math.PI / (j + 1)))));

            // Indices 12 and 13 are never assigned and keep the enum's default value.
            this.matchwithTTG[17] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[20] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[19] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[22] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[16] = msktype.ATCRBSModeCOnlyAllCall;

            this.matchwithTTG[7] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[18] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[6] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[0] = msktype.ModeCReply;
            this.matchwithTTG[10] = msktype.ATCRBSModeCOnlyAllCall;

            this.matchwithTTG[24] = msktype.BDS;
            this.matchwithTTG[1] = msktype.DFModeS112Bits;
            this.matchwithTTG[2] = msktype.DFModeS56Bits;
            this.matchwithTTG[9] = msktype.DFReply;
            this.matchwithTTG[14] = msktype.ATCRBSModeCOnlyAllCall;

            this.matchwithTTG[21] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[15] = msktype.ATCRBSModeC;
            this.matchwithTTG[5] = msktype.ATCRBSModeCOnlyAllCall;
            this.matchwithTTG[8] = msktype.UFInterrogation112Bits;
            this.matchwithTTG[11] = msktype.UFInterrogation56Bits;

            this.matchwithTTG[3] = msktype.UFInterrogation112Bits;
            this.matchwithTTG[4] = msktype.UFInterrogation56Bits;
            this.matchwithTTG[23] = msktype.DFModeS112Bits;
        }
        #endregion

        #region "Class Properties"

        [Description("Gets or Sets the bit position of the Format Type field")]
        public byte FormatTypePos
        {
            set
            {
                _FormatTypePos = value;
            }
            get
            {
                return _FormatTypePos;
            }
        }
        public byte _FormatTypePos;

        [Description("Gets or Sets the bit position of the CPR Format field")]
        public byte CPRFormatPos
        {
            set
            {
                _CPRFormatPos = value;
            }
            get
            {
                return _CPRFormatPos;
            }
        }
        public byte _CPRFormatPos;

        [Description("Gets or Sets the bit position of the Latitude field")]
        public byte LatitudePos
        {
            set
            {
                _LatitudePos = value;
            }
            get
            {
                return _LatitudePos;
            }
        }
        public byte _LatitudePos;

        [Description("Gets or Sets the number of lines to load")]
        public uint LogFileSize
        {
            set
            {
                _LogFileSize = value;
            }
            get
            {
                return _LogFileSize;
            }
        }
        public uint _LogFileSize;

        [Description("Gets or Sets the maximum of file size (KB)")]
        public uint MaxLogFileSize
        {
            set
            {
                _MaxLogFileSize = value;
            }
            get
            {
                return _MaxLogFileSize;
            }
        }
        private uint _MaxLogFileSize;

        [Description("Gets or Sets the Own Aircraft Latitude")]
        public double OwnLatitude
        {
            set
            {
                _OwnLatitude = value;
            }
            get
            {
                return _OwnLatitude;
            }
        }
        private double _OwnLatitude;

        [Description("Gets or Sets the Own Aircraft Longitude")]
        public double OwnLongitude
        {
            set
            {
                _OwnLongitude = value;
            }
            get
            {
                return _OwnLongitude;
            }
        }
        private double _OwnLongitude;

        [Description("Gets or Sets the Own Aircraft Altitude")]
        public double OwnAltitude
        {
            set
            {
                _OwnAltitude = value;
            }
            get
            {
                return _OwnAltitude;
            }
        }
        private double _OwnAltitude;

        [Description("Gets or Sets the Own Aircraft North/South Velocity")]
        public double OwnNSVelocity
        {
            set
            {
                _OwnNSVelocity = value;
            }
            get
            {
                return _OwnNSVelocity;
            }
        }
        private double _OwnNSVelocity;

        [Description("Gets or Sets the Own Aircraft Address")]
        public uint OwnAddress
        {
            set
            {
                _OwnAddress = value;
            }
            get
            {
                return _OwnAddress;
            }
        }
        private uint _OwnAddress;

        [Description("Gets or Sets the Own Aircraft East/West Velocity")]
        public double OwnEWVelocity
        {
            set
            {
                _OwnEWVelocity = value;
            }
            get
            {
                return _OwnEWVelocity;
            }
        }
        private double _OwnEWVelocity;

        [Description("Gets or Sets the Scenario Time")]
        public ushort ScenarioTime
        {
            set
            {
                _ScenarioTime = value;
            }
            get
            {
                return _ScenarioTime;
            }
        }
        private ushort _ScenarioTime;

        [Description("Gets or Sets the Asterix Latitude")]
        public double ASTXLatitude
        {
            set
            {
                _ASTXLatitude = value;
            }
            get
            {
                return _ASTXLatitude;
            }
        }
        private double _ASTXLatitude;

        [Description("Gets or Sets the Asterix Longitude")]
        public double ASTXLongitude
        {
            set
            {
                _ASTXLongitude = value;
            }
            get
            {
                return _ASTXLongitude;
            }
        }
        private double _ASTXLongitude;

        #endregion

        #region "Class Methods"

        /// <summary>
        /// Get the binary format of the input string
        /// </summary>
        /// <param name="source">the input string</param>
        /// <param name="l">the input length out</param>
        /// <returns>a binary format</returns>
        public string GetBinFormat (string source, int l)
        {
            Regex r = new Regex("[0-9a-fA-F]+");
            string val = "";

            if (r.Match(source).Success)
            {
                for(byte j=0;j<source.Length;j++)
                {
                    // Each hex digit becomes 4 bits, e.g. "A3" gives "10100011". Any character
                    // that is not a hex digit makes Convert.ToByte throw, even though the regex
                    // only requires one hex run somewhere in the string.
                    val += Convert.ToString(Convert.ToByte(source.Substring(j,1),16),2).PadLeft(4,'0');
                }
                return val.PadLeft(l, '0');
            }
            else
            {
                return val;
            }
        }

        /// <summary>
        /// Convert a binary string to a hexadecimal string.
        /// </summary>
        /// <param name="source">the input bitstream</param>
        /// <returns>the formatted stream</returns>
        public string GetHexFormat (string source)
        {
            string val = "";
            byte bits;
            int i,j;
            ArrayList arr = new ArrayList();

            // Blocks are taken from the right end. Leading bits that do not fill a whole nibble
            // are dropped, e.g. "110101" gives "5". At least 4 bits are required, otherwise
            // arr[bits-1] is out of range.
            bits = (byte)((source.Length) / 4);
            //Split the stream into blocks of 4 bits.
            for (i=1;i<=bits;i++)
            {
                j = source.Length - 4 * i;
                arr.Add(source.Substring(j, 4));
            }

            // Concert all value after the binaries.
            val = Convert.ToString(Convert.ToInt16(arr[bits-1].ToString(), 2), 16);

            for(i=bits-2;i>=0;i--)
            {
                val = val + Convert.ToString(Convert.ToInt16(arr[i].ToString(), 2), 16)  ;
            }
            return val.ToUpper();
        }

        /// <summary>
        /// Get the value format 0 to F.
        /// </summary>
        /// <param name="source">the input</param>
        /// <returns>the formatted array byte</returns>
        public byte[] GetBytes(string source)
        {
            byte bits;
            int i, j;
            ArrayList arr = new ArrayList();

            // Bytes are taken from the right end. Leading bits that do not fill a whole byte are
            // dropped, and the result is ordered most significant byte first.
            bits = (byte)((source.Length)/8);
            //Split the stream into blocks of 8 bits.
            for (i = 1; i <= bits; i++)
            {
                j = source.Length - 8 * i;
                arr.Add(source.Substring(j, 8));
            }
            byte[] ret = new byte[arr.Count];

            j = 0;
            for (i = (arr.Count)-1; i >= 0;i--)
            {
                ret[j] = Convert.ToByte(arr[i].ToString(), 2);
                j++;
            }
            return ret;
        }
        #endregion

        #region "Address Processing"
        /// <summary>
        /// Refcalculate the range and brg from polar to rect.
        /// </summary>
        /// <param name="track">input bearing</param>
        /// <param name="speed">input range</param>
        /// <param name="vx">output track</param>
        /// <param name="vy">output brg</param>
        public void GetRectFromPolar(double track, double speed, ref double vx, ref double vy)
        {
            // Track is clockwise from north, so x is the east component and y the north component:
            // track 90 with speed 10 gives x = 10 and y ≈ 0.
            vx = speed * Math.Sin(track * Deg2Rad);
            vy = speed * Math.Cos(track * Deg2Rad);

        }
        /// <summary>
        /// Refcalculate the range and brg from rect to polar.
        /// </summary>
        /// <param name="vx">input track</param>
        /// <param name="vy">input brg</param>
        /// <param name="speed">output range</param>
        /// <param name="track">output bearing</param>
        public void GetPolarFromRect(double vx, double vy, ref double speed, ref double track)
        {
            speed = Math.Sqrt(Math.Pow(vx, 2) + Math.Pow(vy, 2));
            // Arguments are in (east, north) order so the angle is measured from north. The result
            // is in radians in (-pi, pi], not in degrees like the input of GetRectFromPolar.
            track = Math.Atan2(vx, vy);
        }
        #endregion

        #region "Mode S Processing"
        /// <summary>
        /// Calculates PI field with a long format (112 bits) for Mode S UF Message resolution.
        /// </summary>
        /// <param name="data">data in bits</param>
        /// <param name="pi">PI Field</param>
        private static void CalculateUFAPFieldLong(ref ushort[] data, ref uint pi)
        {
            int i;
            uint ri;
            uint Shift = 0;

            pi = 0;
            for (i = 0; i < 112; i++)
            {
                // Bits are read most significant first: bit i of the message is bit (15 - i % 16)
                // of word i / 16, so bit 0 is the top bit of data[0].
                ushort D = (ushort)((data[(i / 16)] >> (15 - i % 16)) & 1);
                // Parity of the register taps plus the incoming data bit. The taps (bits 0-11, 13,
                // 20, 23) form the 24-bit generator feedback.
                ri = (Shift & 1) + ((Shift & 2) >> 1) + ((Shift & 4) >> 2) + ((Shift & 8) >> 3) + ((Shift & 16) >> 4) +
                        ((Shift & 32) >> 5) + ((Shift & 64) >> 6) + ((Shift & 128) >> 7) + ((Shift & 256) >> 8) + ((Shift & 512) >> 9) + ((Shift & 1024) >> 10) +
                            ((Shift & 2048) >> 11) + ((Shift & 8192) >> 13) + ((Shift & 1048576) >> 20) + ((Shift & 8388608) >> 23) + D;
                ri = ri % 2;
                // The first 88 bits feed the register. Each of the last 24 bits yields one parity
                // bit, and the data bit is also shifted into the register so the address already
                // sitting in those positions is overlaid.
                if (i < 88)
                {
                    Shift = (Shift << 1) | ri;
                }
                else
                {
                    Shift = (Shift << 1) | D;
                    pi = ((pi << 1) | ri);
                }
            }

            // The 24-bit result goes into message bits 88-111: the low byte of word 5 and all of
            // word 6. The high byte of word 5 keeps bits 80-87.
            data[5] = (ushort)((data[5] & 0xFF00) | ((pi >> 16) & 0xFF));
            data[6] = (ushort)(pi & 0x0000FFFF);
        }

        /// <summary>
        /// Calculates PI field with a long format (112 bits) for Mode S DF Message resolution.
        /// </summary>
        /// <param name="data">data input</param>
        /// <param name="pi">pi output</param>
        private static void CalculatePIFieldLong(ref ushort[] data, ref uint pi)
        {
            int i;
            uint ri;
            uint Shift = 0;

            pi = 0;
            for (i = 0; i < 112; i++)
            {
                ushort D = (ushort)((data[(i / 16)] >> (15 - i % 16)) & 1);
                ri = (Shift & 1) + ((Shift & 2) >> 1) + ((Shift & 4) >> 2) + ((Shift & 8) >> 3) + ((Shift & 16) >> 4) +
                        ((Shift & 32) >> 5) + ((Shift & 64) >> 6) + ((Shift & 128) >> 7) + ((Shift & 256) >> 8) + ((Shift & 512) >> 9) + ((Shift & 1024) >> 10) +
                            ((Shift & 2048) >> 11) + ((Shift & 8192) >> 13) + ((Shift & 1048576) >> 20) + ((Shift & 8388608) >> 23) + D;
                ri = ri % 2;
                // Same generator as the UF variant. Here the last 24 positions shift in zeros, so
                // the parity depends only on the first 88 bits.
                if (i < 88)
                {
                    Shift = (Shift << 1) | ri;
                }
                else
                {
                    Shift = (Shift << 1);
                    pi = ((pi << 1) | ri);
                }
            }

            data[5] = (ushort)((data[5] & 0xFF00) | ((pi >> 16) & 0xFF));
            data[6] = (ushort)(pi & 0x0000FFFF);
        }

        /// <summary>
        /// Calculates PI field with a short format (56 bits) for Mode S UF Message resolution.
        /// </summary>
        /// <param name="data">data input</param>
        /// <param name="pi">pi output</param>
        private static void CalculateUFAPFieldShort(ref ushort[] data, ref uint pi)
        {
            int i;
            uint ri;
            uint Shift = 0;


            pi = 0;
            for (i = 0; i < 56; i++)
            {
                ushort D = (ushort)((data[(i / 16)] >> (15 - i % 16)) & 1);
                ri = (Shift & 1) + ((Shift & 2) >> 1) + ((Shift & 4) >> 2) + ((Shift & 8) >> 3) + ((Shift & 16) >> 4) +
                        ((Shift & 32) >> 5) + ((Shift & 64) >> 6) + ((Shift & 128) >> 7) + ((Shift & 256) >> 8) + ((Shift & 512) >> 9) + ((Shift & 1024) >> 10) +
                            ((Shift & 2048) >> 11) + ((Shift & 8192) >> 13) + ((Shift & 1048576) >> 20) + ((Shift & 8388608) >> 23) + D;
                ri = ri % 2;
                // Short frame: 32 data bits, then 24 parity bits in positions 32-55.
                if (i < 32)
                {
                    Shift = (Shift << 1) | ri;
                }
                else
                {
                    Shift = (Shift << 1) | D;
                    pi = ((pi << 1) | ri);
                }
            }

            // Bits 32-55 span word 2 and the high byte of word 3. The shift left by 8 keeps the
            // low parity byte in the high half, and the low half of word 3 becomes zero.
            data[2] = (ushort)((pi >> 8) & 0xFFFF);
            data[3] = (ushort)((pi << 8) & 0xFFFF);
        }

        /// <summary>
        /// Calculates PI field with a short format (56 bits) for Mode S DF Message resolution.
        /// </summary>
        /// <param name="data">data input</param>
        /// <param name="pi">pi output</param>
        private static void CalculatePIFieldShort(ref ushort[] data, ref uint pi)
        {
            int i;
            uint ri;
            uint Shift = 0;


            pi = 0;
            for (i = 0; i < 56; i++)
            {
                ushort D = (ushort)((data[(i / 16)] >> (15 - i % 16)) & 1);
                ri = (Shift & 1) + ((Shift & 2) >> 1) + ((Shift & 4) >> 2) + ((Shift & 8) >> 3) + ((Shift & 16) >> 4) +
                        ((Shift & 32) >> 5) + ((Shift & 64) >> 6) + ((Shift & 128) >> 7) + ((Shift & 256) >> 8) + ((Shift & 512) >> 9) + ((Shift & 1024) >> 10) +
                            ((Shift & 2048) >> 11) + ((Shift & 8192) >> 13) + ((Shift & 1048576) >> 20) + ((Shift & 8388608) >> 23) + D;
                ri = ri % 2;
                if (i < 32)
                {
                    Shift = (Shift << 1) | ri;
                }
                else
                {
                    // Zeros are shifted in during the parity positions, as in the long DF variant.
                    Shift = (Shift << 1);
                    pi = ((pi << 1) | ri);
                }
            }

            data[2] = (ushort)((pi >> 8) & 0xFFFF);
            data[3] = (ushort)((pi << 8) & 0xFFFF);
        }

        /// <summary>
        /// Calculates overlay codes by modes.
        /// </summary>
        /// <param name="type">Mode type.</param>
        /// <param name="size">Size</param>
        /// <param name="address">Source address.</param>
        /// <param name="source">input str</param>
        /// <param name="msg">output string</param>
        /// <param name="ppi">A-P codes.</param>
        public void Encoding_ByMode(msktype type, byte size, uint address, ref string source, ref ushort[] msg, ref uint ppi)
        {
            byte[] value = new byte[14];
            byte i;
            byte DFType;
            byte j;

            //Mode C, A Reply
            byte inLength = (byte)(size == 112 ? 89 : 33);

            for (i = 0; i < 14; i++)
                value[i] = 0;
            
            // The first five bits of the frame are the downlink format number that selects which
            // formats carry the address in the parity field.
            DFType = Convert.ToByte(source.Substring(0, 5), 2);

            //Addition Parity pI
            string strBitADDR = Convert.ToString(address, 2).PadLeft(24, '0');

            switch (type)
            {
                case msktype.UFInterrogation112Bits:
                case msktype.DFReply:
                case msktype.UFInterrogation56Bits:
                    // Interrogations and replies always get the address appended before parity is
                    // computed.
                    source = source.Substring(0, inLength - 1) + strBitADDR; break;
                case msktype.BDS:
                default:
                    // For other types, only the listed format numbers get the address. Every other
                    // format keeps its original last 24 bits as parity input.
                    switch (DFType)
                    {
                        case 0:
                        case 4:
                        case 5:
                        case 16:
                        case 19:
                        case 20:
                        case 21:
                        case 24:
                            source = source.Substring(0, inLength - 1) + strBitADDR;
                            break;
                    }
                    break;
            }

            i = 0;
            // j is a byte: 112 still fits, and the loop ends at size, so source must hold at least
            // size bits.
            for (j = 0; j < size; j = (byte)(j + 8))
            {
                value[i] = Convert.ToByte(source.Substring(j, 8), 2);
                i++;
            }

            // All seven words are always filled. For a 56-bit frame, bytes 7-13 stay zero, so
            // words 4-6 are zero.
            for (i = 0; i < 7; i++)
            {
                msg[i] = (ushort)(((value[i * 2] & 0xFF) << 8) | (value[i * 2 + 1] & 0xFF));
            }

            switch (size)
            {
                case 56:
                    switch (type)
                    {
                        case msktype.DFModeS56Bits:
                            CalculatePIFieldShort(ref msg, ref ppi);
                            break;
                        case msktype.UFModeS56Bits:
                        case msktype.UFInterrogation56Bits:
                        case msktype.DFReply:
                            CalculateUFAPFieldShort(ref msg, ref ppi);
                            break;
                        // Any other 56-bit frame gets the PI parity, as in the 112-bit default.
                        case msktype.UFModeS112Bits:
                        default:
                            CalculatePIFieldShort(ref msg, ref ppi);
                            break;
                    }
                    break;
                case 112:
                    switch (type)
                    {
                        case msktype.UFInterrogation112Bits:
                        case msktype.DFReply:
                            CalculateUFAPFieldLong(ref msg, ref ppi);
                            break;
                        case msktype.DFModeS112Bits:
                            CalculatePIFieldLong(ref msg, ref ppi);
                            break;
                        default:
                            CalculatePIFieldLong(ref msg, ref ppi);
                            break;
                    }
                    break;
            }

            // The last 24 bits of source are replaced by the computed parity. This is why source
            // is passed by ref and always ends up 88+24 or 32+24 bits long.
            source = source.Substring(0, inLength - 1) + Convert.ToString(ppi, 2).PadLeft(24, '0');
        }
        #endregion

        #region "Position Processing"

        /// <summary>
        /// Convert the LLA to ECEF
        /// </summary>
        /// <param name="latitude">the latitude</param>
        /// <param name="longitude">the longitude</param>
        /// <param name="altitude">the altitude</param>
        /// <param name="ecefx">the ecef x</param>
        /// <param name="ecefy">the ecef y</param>
        /// <param name="ecefz">the ecef z</param>
        private static void lla2ecef(double latitude, double longitude, double altitude, ref double ecefx, ref double ecefy, ref double ecefz)
        {
            // return Earth-Centered Earth-Fixed (ECEF) Position, taken in radians and nautic miles.
            double Clat = Math.Cos(latitude);
            double Slat = Math.Sin(latitude);
            double Clon = Math.Cos(longitude);
            double Slon = Math.Sin(longitude);
            double majorAxis = 3443.918466522678;
            double flattening = 0.0033528106647474805;
            // First eccentricity squared, e² = 2f - f².
            double Ecc = 2d * flattening - flattening * flattening;
            // Prime-vertical radius of curvature at this latitude.
            double R = majorAxis / Math.Sqrt(1 - Ecc * Math.Pow(Slat, 2)); //  Radius of Curvature

            ecefx = (R + altitude) * Clat * Clon;
            ecefy = (R + altitude) * Clat * Slon;
            ecefz = (R * (1 - Ecc) + altitude) * Slat;
        }

        /// <summary>
        /// Conver the LLNED to ECEF
        /// </summary>
        /// <param name="latitude">the latitude</param>
        /// <param name="longitude">the longitude</param>
        /// <param name="rangeNorth">the rangeNorth</param>
        /// <param name="rangeEast">the rangeEast</param>
        /// <param name="rangeDown">the rangeDown</param>
        /// <param name="rangeX">the range x</param>
        /// <param name="rangeY">the range y</param>
        /// <param name="rangeZ">the range z</param>
        private static void llned2ecef(double latitude, double longitude, double rangeNorth, double rangeEast, 
					double rangeDown, ref double rangeX, ref double rangeY, ref double rangeZ)
        {
            double Clat = Math.Cos(latitude);
            double Slat = Math.Sin(latitude);
            double Clon = Math.Cos(longitude);
            double Slon = Math.Sin(longitude);

            // Rotates a north/east/down vector at the given latitude and longitude (radians) into
            // ECEF axes. It is a pure rotation, so no origin is added.
            rangeX = -Clon * Slat * rangeNorth - Slon * rangeEast - Clat * Clon * rangeDown;
            rangeY = -Slon * Slat * rangeNorth + Clon * rangeEast - Clat * Slon * rangeDown;
            rangeZ = Clat * rangeNorth - Slat * rangeDown;
        }

        /// <summary>
        /// Convert the ECEF to LLA
        /// </summary>
        /// <param name="ecefPosX">input eacf x</param>
        /// <param name="ecefPosY">input eacf y</param>
        /// <param name="ecefPosZ">input eacf z</param>
        /// <param name="latitude">output latitude</param>
        /// <param name="longitude">output longitude</param>
        private static void ecef2lla(double ecefPosX, double ecefPosY, double ecefPosZ, ref double latitude, ref double longitude)
        {
            double majorAxis = 3443.918466522678;
            double flattening = 0.0033528106647474805;
            double Ecc = 2d * flattening - flattening * flattening;
            double minorAxis = majorAxis * (1 - flattening);
            double secondEccentricitySquared = (majorAxis * majorAxis - minorAxis * minorAxis) / (minorAxis * minorAxis);
            double p = Math.Sqrt(ecefPosX * ecefPosX + ecefPosY * ecefPosY);
            // One-step closed-form latitude using an auxiliary angle. Longitude and latitude are
            // returned in radians, and height is not returned.
            double theta = Math.Atan2(ecefPosZ * majorAxis, p * minorAxis);
            double sinTheta = Math.Sin(theta);
            double cosTheta = Math.Cos(theta);

            longitude = Math.Atan2(ecefPosY, ecefPosX);
            latitude = Math.Atan2(ecefPosZ + secondEccentricitySquared * minorAxis * sinTheta * sinTheta * sinTheta, p - Ecc * majorAxis * cosTheta * cosTheta * cosTheta);
        }

        /// <summary>
        /// Returns the position in latitude and longitude.
        /// </summary>
        /// <param name="range">The range in nm.</param>
        /// <param name="brg">The bearing in deg.</param>
        /// <param name="alti">The altitude in m3.</param>
        /// <param name="vlat">The output latitude.</param>
        /// <param name="vlong">The output longitude.</param>
        public void CalculateLatitudeLongitude(double range, double brg, double alti, ref double vlat, ref double vlong)
        {
            // return Latitude of a target given Radar Latitude/Longitude/Altitude, Range and BRG to that Target.
	        double OwnRefAlt = this.OwnAltitude * m2ft;
	        // Both altitudes are scaled into range units so that the altitude difference can be
	        // compared with range.
	        double RefAlt = alti * m2ft;
	        double RdrLat = this.OwnLatitude * Deg2Rad;
	        double RdrLong = this.OwnLongitude * Deg2Rad;
	        double BRG1 = brg * Deg2Rad;
            double rdrx = 0;
            double rdry = 0;
            double rdrz = 0;
            double tgtx = 0;
            double tgty = 0;
            double tgtz = 0;

	        // Convert Radar Lat,Lon and Alt to ECEF.        
	        lla2ecef(RdrLat, RdrLong, OwnRefAlt, ref rdrx, ref rdry, ref rdrz);

	        // Calculate the Altitude Difference between the Two.
	        double relz = OwnRefAlt - RefAlt;

	        // Test If Altitude Difference if Greater that the Range.
	        if (Math.Abs(relz) > range)
	        {
		        vlat = this.OwnLatitude;
		        vlong = this.OwnLongitude;                
                return;
	        }
            // Calculate Previous Direction Vector.
            double xygnd = Math.Sqrt(Math.Pow(range, 2) - Math.Pow(relz, 2));
            // North component uses cos and east component uses sin of the bearing, as in the NED
            // frame.
            double relx = xygnd * Math.Cos(BRG1);
            double rely = xygnd * Math.Sin(BRG1);

	        // Calculate Distance Vector In ECEF by Applying Transformation
            llned2ecef(RdrLat, RdrLong, relx, rely, relz, ref tgtx, ref tgty, ref tgtz);

	        // Sum Radar Position to Distance Vector To Obtain Target Latitude and Longitude.
	        tgtx = rdrx + tgtx;
            tgty = rdry + tgty;
            tgtz = rdrz + tgtz;

	        // Converting back to WGS84
	        ecef2lla(tgtx,tgty,tgtz,ref vlat,ref vlong);

            // Convert the radian result of ecef2lla back to degrees.
            vlat = vlat / Deg2Rad;
            vlong = vlong / Deg2Rad;
        }

        /// <summary>
        /// Calculates the range and bearing from radar os to a target given its altitude and lat/lon position.
        /// </summary>
        /// <param name="type_airborne">0, undefine, target is 4 below the adic; 1, airborne target 5 below the adic; 2, surface; 3, ident</param>
        /// <param name="lat">The latitude in deg.</param>
        /// <param name="lon">The longitude in deg.</param>
        /// <param name="alti">The altitude in m3.</param>
        /// <param name="range">The output range.</param>
        /// <param name="brg">The output bearing.</param>
        public void CalculateRangeBrgPosition(byte type_airborne, double lat, double lon, double alti, ref double range, ref double brg)
        {
            double x1 = 0;
            double y1 = 0;
            double z1 = 0;
            double x2 = 0;
            double y2 = 0;
            double z2 = 0;
            double alt = 0;

            // An undefined type places the target at latitude 0, longitude 0.
            if (type_airborne == TypeUndefine)
            {
                lat = 0;
                lon = 0;
                alti = 0;
            }
            
            double dx, dy, dz, xe, ye, ze, zd;

            double target_lat = lat * Deg2Rad;
            double target_lon = lon * Deg2Rad;

            double lat1 = (OwnLatitude) * Deg2Rad;
            double long1 = (OwnLongitude) * Deg2Rad;    // we assume radar latitude longitude.
            // Both points are taken at zero height, so alti does not affect range or bearing.
            alt = 0.0;

            lla2ecef(lat1, long1, alt, ref x1, ref y1, ref z1);

            lla2ecef(target_lat, target_lon, alt, ref x2, ref y2, ref z2);

            // The difference is own minus target, so the vector points from target to own. The 180
            // added to the bearing below turns it around.
            dx = x1 - x2;
            dy = y1 - y2;
            dz = z1 - z2;

            // Rotation into the local frame at own position: ye is east, ze is north, zd is down.
            xe = -Math.Cos(long1) * dx - Math.Sin(long1) * dy;
            ye = -Math.Sin(long1) * dx + Math.Cos(long1) * dy;
            ze = Math.Sin(lat1) * xe + Math.Cos(lat1) * dz;
            zd = -Math.Cos(lat1) * xe + Math.Sin(lat1) * dz;

            // Straight-line distance in nautical miles, not a distance along the surface.
            range = Math.Sqrt(Math.Pow(ye, 2) + Math.Pow(ze, 2) + Math.Pow(zd, 2));

            // Adding 180 gives a bearing in (0, 360] degrees.
            brg = (Math.Atan2(ye, ze) * Rad2Deg + 180.0);
        }

        #endregion

        #region "Encoding"

        /// <summary>
        /// Get the altitude after convert the altitude from the Q=0 format.
        /// </summary>
        /// <param name="code">binary altitude coded decimal.</param>
        /// <returns>the altitude</returns>
        private static double ConvertQBitZeroToAltitude(uint code)
        {
            uint A, B, C;
            uint[] B2, B4, B1, C1, D1;
            int i;
            uint temp;
            double returnvalue=0;

            B2 = new uint[2] { 0, 400 };
            B4 = new uint[2] { 100, 300 };
            B1 = new uint[2] { 200, 200 };
            C1 = new uint[2] { 300, 100 };
            D1 = new uint[2] { 400, 0 };

            // A collects the three bits that select the 100-ft step. B gathers the 500-ft bits in
            // Gray code.
            A = (((code & 2048) >> 9) + ((code & 512) >> 8) + ((code & 128) >> 7));
            B = (((code & 1024) >> 2) + ((code & 256) >> 1) + (code & 64) + (code & 32) + ((code & 8) << 1) + ((code & 2) << 2) + ((code & 4) << 8) + ((code & 1) << 9)) >> 3;
            C = B & 128;
            // Converts Gray to binary: each bit is the previous binary bit XOR the current Gray
            // bit.
            for (i = 6; i >= 0; i--)
            {
                C |= ((C >> i + 1 & 1) ^ (B >> i & 1)) << i;
            }
            i = 0;
            temp = 0;
            for (i = 0; i < 8; i++)
            {
                if ((B >> i & 1) == 1) temp++;
            }
            // The parity of the Gray count selects the rising or falling half of each 100-ft
            // table, because the 100-ft code runs backwards on odd 500-ft steps.
            temp &= 1;

            // A values 0, 5 and 7 select no table and add nothing.
            switch(A)
            {
                case 1:
                    returnvalue = B2[temp];
                    break;
                case 2:
                    returnvalue = B1[temp];
                    break;
                case 3:
                    returnvalue = B4[temp];
                    break;
                case 4:
                    returnvalue = D1[temp];
                    break;
                case 6:
                    returnvalue = C1[temp];
                    break;
            }
            
            // Each 500-ft step is counted from -1200 ft.
            returnvalue += (C * 500.0 - 1200);
            return returnvalue;
        }

        /// <summary>
        /// Returns the altitude from an input value.
        /// </summary>
        /// <param name="value">The input altitude value.</param>
        /// <returns>The altitude in m3.</returns>
        public double DecodedAltitude(uint value, bool status)
        {
            double returnvalue;

            // status false and a zero code both mean no altitude and yield 0.
            if (status == true)
            {
                if ((value != 0x00))
                {
                    // Bit 4 is the Q bit: 1 means a 25-ft binary count, and 0 means Gillham code.
                    byte fq_bit = (byte) ((value & 0x10) >> 4);
                    if (fq_bit == 1)
                    {
                        // Removes bit 4 to close up the 11-bit count. Code 0xD4 gives count 0x64 =
                        // 100, so 100 * 25 - 1000 = 1500 ft.
                        value = (uint)(((value & 0xFE0) >> 1) | (value & 0xF));
                        returnvalue = value * 25.0 - 1000;
                    }
                    else
                    {
                        // The 12-bit code carries no M bit, so it goes to Gillham decoding as it is.
                        returnvalue = ConvertQBitZeroToAltitude(value);
                    }
                }
                else
                {
                    returnvalue = 0;
                }
            }
            else
            {
                returnvalue = 0;
            }
            return returnvalue;
        }

        /// <summary>
        /// Can Calculate the DF0 Code from an input value.
        /// </summary>
        /// <param name="df0">DF0 Code.</param>
        /// <returns>The altitude in m3.</returns>
        private static double CalculateDF0Altitude(uint df0)
        {
            uint A, B, C, D;
            int i;
            uint temp;
            uint[] B2 = {0, 400 };
            uint[] B4 = { 100, 300 };
            uint[] B1 = { 200, 200 };
            uint[] C1 = { 300, 100 };
            uint[] D1 = { 400, 0 };
            double returnvalue = 0;

            // Scatters the 13-bit field into the Gillham bit order used below.
            A = (((df0 & 0x1000) >> 12) << 3) + (((df0 & 0x800) >> 11) << 9) + (((df0 & 0x400) >> 10) << 4) + (((df0 & 0x200) >> 9) << 10) +
                            (((df0 & 0x100) >> 8) << 5) + (((df0 & 0x80) >> 7) << 11) + (((df0 & 0x20) >> 5) << 6) + ((df0 & 0x10) >> 4) + (((df0 & 0x8) >> 3) << 7) +
                                (((df0 & 0x4) >> 2) << 1) + (((df0 & 0x2) >> 1) << 8) + ((df0 & 0x1) << 2);

            // B is the 100-ft selector and C holds the 500-ft Gray bits, as in
            // ConvertQBitZeroToAltitude.
            B = ((A & 0x8) >> 1) + ((A & 0x10) >> 3) + ((A & 0x20) >> 5);
            C = ((A & 0x200) >> 4) + ((A & 0x400) >> 6) + ((A & 0x800) >> 8) + ((A & 0x100) >> 8) + ((A & 0x80) >> 6) + ((A & 0x40) >> 4) + ((A & 0x4) << 4) + ((A & 0x2) << 6);
            D = C & 128;
            for (i = 6; i >= 0; i--)
            {
                D |= ((D >> i + 1 & 1) ^ (C >> i & 1)) << i;
            }
            i = 0;
            temp = 0;
            for (i = 0; i <= 7; i++)
            {
                if ((C >> i & 1) == 1) temp++;
            }
            temp &= 1;

            switch (B)
            {
                case 1:
                    returnvalue = B2[temp];
                    break;
                case 2:
                    returnvalue = B1[temp];
                    break;
                case 3:
                    returnvalue = B4[temp];
                    break;
                case 4:
                    returnvalue = D1[temp];
                    break;
                case 6:
                    returnvalue = C1[temp];
                    break;
            }

            returnvalue += (D * 500.0 - 1200);
            return returnvalue;
        }

        /// <summary>
        /// Returns the altitude from an input value.
        /// </summary>
        /// <param name="value">The input altitude code.</param>
        /// <returns></returns>
        public double DecodedAC(uint value, bool status)
        {
            double returnvalue = 0;

            if (status == true)
            {
                if ((value != 0x00))
                {

                    byte fq_bit = (byte)((value & 0x10) >> 4);
                    if (fq_bit == 1)
                    {
                        // Two removals: first bit 4 (Q), then original bit 6. This reverses the
                        // insertion done in CalculateAC. Code 0x194 gives 0xC4, then 0x64 = 100,
                        // so 1500 ft.
                        value = ((value & 0x1FE0) >> 1) | (value & 0xF);
                        value = ((value & 0xFE0) >> 1) | (value & 0x1F);
                        returnvalue = value * 25.0 - 1000;
                    }
                    else
                    {
                        returnvalue = CalculateDF0Altitude(value);
                    }


                }
                else
                {
                    returnvalue = 0;
                }
            }
            else
            {
                returnvalue = 0;
            }
            
            return returnvalue;
        }

        /// <summary>
        /// Returns the Latitude from an input value and CPR format.
        /// </summary>
        /// <param name="type">Airborne position (11110b)  or Surface position (11111b).</param>
        /// <param name="formattype">integer 0 and 1</param>
        /// <param name="cprformat">Odd or even frame.</param>
        /// <param name="yz">Input y value.</param>
        /// <param name="status">Status</param>
        /// <returns>The latitude value in deg</returns>
        public double DecodedPosLatitude(byte type, byte formattype, byte cprformat , uint yz, ref bool status)
        {
            double latitude = 0;
            double Tlat = 0;
            double Dlat = 0;
            double j = 0;
            double YZ = 0;
            double YZ2 = 0;
            double LatNearMe;

            LatNearMe = OwnLatitude;
            Dlat = 0;			//.. to avoid warning
          
            // An airborne message with formattype 0 returns 0 and leaves status untouched.
            if ((type == TypeAirborne) && (formattype == 0)) return 0; 

            switch (type)
            {
                case TypeAirborne:
                    // Zone size is 6 deg for even frames (cprformat 0) and 360/59 for odd frames.
                    // Surface zones are a quarter of these.
                    Dlat = 360.0 / (60 - cprformat); break;
                case TypeSurface:
                    Dlat = 90.0 / (60 - cprformat); break;
            }

            j = Math.Floor(LatNearMe / Dlat);
            // yz is a 17-bit fraction of one zone.
            YZ = yz / Math.Pow(2,17);

            if (LatNearMe < 0)
            {
                // For a negative reference, adding 360 makes % return the non-negative position
                // within the zone.
                YZ2 = (LatNearMe + 360) % Dlat / Dlat;
            }
            else
            {
                YZ2 = LatNearMe % Dlat / Dlat;
            }
            
            // Picks the zone index (relative to j) whose encoded position lies within half a zone
            // of own latitude.
            Tlat = Math.Floor(0.5 + YZ2 - YZ);
            latitude = j + Tlat;
            Tlat = Dlat * (latitude + yz / Math.Pow(2, 17));

            if (cprformat == 0)
            {
                // Stored for the longitude decode of the same frame.
                RLat0 = Tlat;
            }
            else
            {
                RLat1 = Tlat;
            }

            status = true;
            return Tlat;
        }

        /// <summary>
        /// Returns the Longitude from an input value and CPR format.
        /// </summary>
        /// <param name="type">Airborne position (11110b)  or Surface position (11111b).</param>
        /// <param name="formattype">integer 0 and 1</param>
        /// <param name="cprformat">Odd or even frame.</param>
        /// <param name="xz">Input x value.</param>
        /// <param name="status">Status</param>
        /// <returns>The longitude value in deg</returns>
        public double DecodedPosLongitude(byte type, byte formattype, byte cprformat, uint xz, ref bool status)
        {
            double longitude = 0;
            double Tlon = 0;
            double Dlon = 0;
            double j = 0;
            double XZ = 0;
            double XZ2 = 0;
            double LonNearMe;
            double LatNearMe;
            int i;
            int NL = 0;

            LonNearMe = OwnLongitude;
            Dlon = 0;			//.. to avoid warning
           
            if ((type == TypeAirborne) && (formattype == 0)) return 0; 

            if (cprformat == 0)
            {
                LatNearMe = RLat0;
            }
            else
            {
                LatNearMe = RLat1;
            }

            if (Math.Abs(LatNearMe) >= 90)
            {
                NL = 1;
            }
            else
            {
                // The zone count is the number of table entries above |lat|. Counting stops at the
                // first entry that is not above, and i = 60 ends the loop.
                for (i=0; i<59; i++)
                {
                    if (latitudetable[i] > Math.Abs(LatNearMe)) NL = NL + 1; else i = 60;
                }
            }

            switch (type)
            {
                case TypeAirborne:
                    // Odd frames use one longitude zone fewer. A count of 0 is treated as a single
                    // 360-deg zone, and surface zones are a quarter size.
                    if ((NL - cprformat) > 0) Dlon = 360.0 / (NL - cprformat);
                    if ((NL - cprformat) == 0) Dlon = 360;
                    break;
                case TypeSurface:
                    if ((NL - cprformat) > 0 ) Dlon = 90.0 / (NL - cprformat);
                    if ((NL - cprformat) == 0) Dlon = 90;
                    break;
            }

            j = Math.Floor(LonNearMe / Dlon);
            XZ = xz / Math.Pow(2, 17);

            if (LonNearMe < 0)
            {
                XZ2 = (LonNearMe + 360) % Dlon / Dlon;
            }
            else
            {
                XZ2 = LonNearMe % Dlon / Dlon;
            }
            Tlon = Math.Floor(0.5 + XZ2 - XZ);
            longitude = j + Tlon;
            Tlon = Dlon * (longitude + xz / Math.Pow(2, 17));
            status = true;
            return Tlon;
        }

        /// <summary>
        /// Returns the 2's complement of an input value.
        /// </summary>
        /// <param name="value">The input value.</param>
        /// <returns>The 2's complement value.</returns>
        public double TwoComplementDecoding(uint value, byte maxbits)
        {
            double returnvalue;
            // The sign bit is bit maxbits - 1. maxbits must be 1 to 31, because a shift of 32 on
            // uint wraps to 0.
            if ((value & (1 << maxbits - 1)) == 1 << maxbits - 1)
            {

                // Sign-extends into the upper bits. ~value + 1 then gives the magnitude: 0x3FF
                // with 10 bits gives -1.
                uint mask = uint.MaxValue << (maxbits);
                value = value | mask;
                returnvalue = -1 * (~value + 1);            
            }
            else
            {
                returnvalue = value;
            }   
        
            return returnvalue;
        }

        /// <summary>
        /// Returns the 2's complement without sign bit of an input value.
        /// </summary>
        /// <param name="value">The input value.</param>
        /// <returns>The 2's complement value (absolute value).</returns>
        public double TwoComplementWithoutSignDecoding(uint value, byte maxbits)
        {
            double returnvalue;

            // Always treated as negative; the positive magnitude is returned. 0x3FF with 10 bits
            // gives 1, and 0 gives 2^maxbits.
            uint mask = uint.MaxValue << (maxbits);
            value = value | mask;
            returnvalue = ~value + 1;

            return returnvalue;
        }

        /// <summary>
        /// Returns the 2's complement of an input value depending on sign bit.
        /// </summary>
        /// <param name="value">The input value.</param>
        /// <param name="signbit">The sign bit, 1 for negative and 0 for positive.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns>The ouput value.</returns>
        public double TwoComplementSignBitDecoding(uint value, byte signbit,byte maxbits)
        {
            double returnvalue;
            if (signbit == 1)
            {
                // Negates over the full 32 bits.
                returnvalue = -1 * (~value + 1);
            }
            else
            {
                returnvalue = value;
            }

            return returnvalue;
        }

        /// <summary>
        /// Subtract one and returns the value of an input value * LSB.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <returns></returns>
        public uint SubtractOneAndTimesByLSBDecoding(uint data, double lsb, byte maxbits, double low, double high, ref bool status)
        {
            uint returnvalue;
            if (status)
            {
                double temp;
                if (low < 0 || high < 0)
                {
                    temp = TwoComplementDecoding(data, maxbits);
                }
                else
                {
                    temp = data;
                }

                // A raw value of 0 returns 0. Otherwise the value is (raw - 1) * lsb, truncated to
                // uint.
                if(temp != 0)
                {
                    returnvalue = (uint) ((temp-1) * lsb);
                    status = true;
                }
                else
                {
                    returnvalue = 0;
                    status = true;
                }
            }
            else
            {
                returnvalue = 0;
            }
            return returnvalue;
        }

        /// <summary>
        /// Returns the value of an input value * LSB.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double TimesByLSBDecoding(uint data, double lsb, double low, double high, ref bool status, byte nbits)
        {
            double returnvalue;
            if (low < 0 || high < 0)
            {
                returnvalue = TwoComplementDecoding(data, nbits);
            }
            else
            {
                returnvalue = data;
            }

            status = true;
            return returnvalue * lsb;
        }

        /// <summary>
        /// Performs the barometric pressure magnitude.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double BaroPressureDecoding(uint data, double lsb, double low, double high, ref bool status, byte nbits)
        {
            double returnvalue;
            if (low < 0 || high < 0)
            {
                returnvalue = TwoComplementDecoding(data, nbits);
            }
            else
            {
                returnvalue = data;
            }

            status = true;
            return returnvalue * lsb;
        }

        /// <summary>
        /// Applies VHF Channel response processing.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <returns></returns>
        public double VHFDecoding(uint data)
        {
            // Value in MHz with 1 kHz steps: 500 gives 118.5.
            double returnvalue = 118 + data * 0.001;
            return returnvalue;
        }
        
        /// <summary>
        /// Performs the signed magnitude with sign bit applying 1 magnitude is negative.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double SignBitTimesByLSBDecoding(uint data, double lsb, ref bool status, byte nbits, byte signbit)
        {
            double returnvalue;
            if (signbit == 1)
            {
                returnvalue = -1 * TwoComplementWithoutSignDecoding(data, nbits);
            }
            else
            {
                returnvalue = data;
            }

            status = true;
            return returnvalue * lsb;
        }

        /// <summary>
        /// Performs the magnitude with sign bit applying 1 magnitude is negative from clock plus angle to modulo 360.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double AngleSignBitTimesByLSBDecoding(uint data, double lsb, ref bool status, byte nbits, byte signbit)
        {
            double returnvalue;
            if (signbit == 1)
            {
                // A negative angle is stored as its positive equivalent: magnitude 10 deg gives
                // 350.
                returnvalue = 360 - TwoComplementWithoutSignDecoding(data, nbits) * lsb;
            }
            else
            {
                returnvalue = data * lsb;
            }

            status = true;
            return returnvalue;
        }
        
        /// <summary>
        /// Performs the magnitude modulo 360 converting the input value 1423 into the grade 142,3 degree.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double TwoOctalCodeDecoding(uint data)
        {
            // Rebuilds octal digits A and B from their interleaved bit positions. They are joined
            // as decimal text, so A = 7, B = 5 gives 75.
            uint a = (((data & 0x80) >> 5) + ((data & 0x200) >> 8) + ((data & 0x800) >> 11));
            uint b = (((data & 0x2) << 1) + ((data & 0x8) >> 2) + ((data & 0x20) >> 5));
            
            string returnvalue = a.ToString() + b.ToString();
            return Convert.ToDouble(returnvalue);
        }

        /// <summary>
        /// Performs the magnitude modulo 360 converting the input value 1423 into the grade 142,3 degree.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double FourOctalCodeDecoding(uint data)
        {
            uint a = (((data & 0x80) >> 5) + ((data & 0x200) >> 8) + ((data & 0x800) >> 11));
            uint b = (((data & 0x2) << 1) + ((data & 0x8) >> 2) + ((data & 0x20) >> 5));
            uint c = (((data & 0x100) >> 6) + ((data & 0x400) >> 9) + ((data & 0x1000) >> 12));
            uint d = (((data & 0x1) << 2) + ((data & 0x4) >> 1) + ((data & 0x10) >> 4));

            // A leading zero digit disappears in the number: digits 0,1,2,3 give 123.
            string returnvalue = a.ToString() + b.ToString() + c.ToString() + d.ToString();
            return Convert.ToDouble(returnvalue);
        }

        /// <summary>
        /// Performs the mode code translation.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public double ModeCodeDecoding(uint data, double lsb, ref bool status, byte nbits, byte characterfield)
        {
            double returnvalue = 0;
            // A characterfield other than 0 or 1 yields 0.
            if (characterfield == 0)
            {
                returnvalue = TwoOctalCodeDecoding(data);
            }

            if (characterfield == 1)
            {
                returnvalue = FourOctalCodeDecoding(data);
            }
            
            status = true;
            return returnvalue;
        }

        /// <summary>
        /// Performs the ident code translation.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="low">The low range.</param>
        /// <param name="high">The high range.</param>
        /// <param name="status">The testing status.</param>
        /// <param name="nbits">The  bits length to processing.</param>
        /// <returns></returns>
        public byte IdentDecoding(byte number)
        {
            byte returnvalue = 0;
            // Only 6-bit character values are accepted; 64 and above give 0. Values 0-31 get bit 6
            // set, so 1 becomes 65 ('A'). Values 32-63 already match their ASCII codes.
            switch ((number >> 4))
            {
                case 0:
                case 1:
                    returnvalue = (byte) (number | (((number >> 6) + 1) << 6));
                    break;
                case 2:
                case 3:
                    returnvalue = number;
                    break;               
            }
            return returnvalue;
        }
        #endregion

        #region "Encoders"

        /// <summary>
        /// Apply GILHAM Altitude processing.
        /// </summary>
        /// <param name="altitude">input altitude.</param>
        /// <returns>the code.</returns>
        public ushort CalculateAltitude(double altitude, bool status)
        {
            ushort data;
            ushort code;
            ushort temp;
            ushort modpos;
            short i;
            short blank = 0;
            ushort[] BitTable = { 2, 6, 4, 4, 6, 2, 3, 1, 1, 3 };

            if (status)
            {
                if (altitude <= AltitudeLimit)
                {

                    // 25-ft count from -1000 ft. Bit 4 is set as the Q bit, and the count's upper
                    // 7 bits move up past it: 1500 ft gives 100, which becomes 0xD4.
                    data = (ushort)((1000 + altitude) / 25);

                    data = (ushort)(((data & 0x7F0) << 1) | 0x10 | (data & 0xF));

                }
                else
                {

                    // Number of 500-ft steps from -1200 ft, converted to Gray code below.
                    code = (ushort)((altitude + 1200) / 500);
                    temp = (ushort)(code & 0x80);
                    for (i = 6; i >= 0; i--)
                    {
                        temp |= (ushort)(((code >> i + 1 & 1) ^ (code >> i & 1)) << i);
                    }
                    i = 0;
                    for (i = 0; i <= 7; i++)
                    {
                        if ((temp >> i & 1) == 1) blank++;
                    }
                    // The hundreds digit, 0-9, picks the 100-ft code. The table already runs in
                    // reverse over the second 500 ft of each 1000.
                    modpos = (ushort)((altitude + 1000) % 1000 / 100);
                    temp = (ushort)((temp << 3) + BitTable[modpos]);

                    // Scatters the Gillham bits into reply-code positions; this is the inverse of
                    // the reordering in CalculateDF0Altitude.
                    data = (ushort)(((temp & 0x400) >> 8) + ((temp & 0x200) >> 9) + ((temp & 0x100) << 2) + ((temp & 0x80) << 1) + (temp & 0x40) + (temp & 0x20) +
                        ((temp & 0x10) >> 1) + ((temp & 0x8) >> 2) + ((temp & 0x4) << 9) + ((temp & 0x2) << 8) + ((temp & 0x1) << 7));
                }


            }
            else
            {
                data = 0;
            }
            return data;
        }

        /// <summary>
        /// Apply GILHAM Altitude processing.
        /// </summary>
        /// <param name="altitude">input altitude.</param>
        /// <returns>the code.</returns>
        private static uint get_gc(double altitude)
        {
            uint code, temp;
            int i;
            uint modpos, blank = 0;
            uint[] BitTable = {2, 6, 4, 4, 6, 2, 3, 1, 1, 3 };

            // Same Gillham build as the upper branch of CalculateAltitude, without the final
            // reordering.
            code = (uint)((altitude+1200)/500);
            temp = code & 0x80;
            for(i=6; i >= 0; i--)
            {
                temp |= (((code >> i + 1)&1) ^ ((code >> i )&1)) << i;
            }
            i = 0;
            for(i = 0; i <= 7; i++)
            {
                if( ((temp >> i) &1) == 1) blank++;
            }
            modpos = ((uint)((altitude+1000)%1000))/100;
            temp = (temp<<3) + BitTable[modpos];
            
            return temp;
        }

        /// <summary>
        /// Apply GILHAM Altitude processing.
        /// </summary>
        /// <param name="altitude">input altitude.</param>
        /// <returns>the code.</returns>
        public uint CalculateGilhamAC(double altitude, bool status)
        {
            uint code;

            if (status)
            {
                uint temp = get_gc(altitude);
                code = ((temp & 0x400) >> 8) + ((temp & 0x200) >> 9) + ((temp & 0x100) << 2) + ((temp & 0x80) << 1) + (temp & 0x40) + (temp & 0x20) +
                    ((temp & 0x10) >> 1) + ((temp & 0x8) >> 2) + ((temp & 0x4) << 9) + ((temp & 0x2) << 8) + ((temp & 0x1) << 7);

                // Inserts a zero at bit 6 by moving bits 6-11 up one place: 0xD4 becomes 0x194.
                // DecodedAC removes it again.
                uint TempVAL0 = code & 0x3F;
                code = (code & 0xFC0) << 1;
                code = code | TempVAL0;
            }
            else
            {
                code = 0;
            }
            return code;
        }

        /// <summary>
        /// Apply Binary Altitude processing.
        /// </summary>
        /// <param name="altitude">input altitude.</param>
        /// <returns>the code.</returns>
        public uint CalculateBinaryAC(double altitude, bool status)
        {
            uint code;

            if (status)
            {
                code = (uint)((1000 + altitude) / 25);
                code = (uint)(((code & 0x7F0) << 1) | 0x10 | (code & 0xF));
                uint TempVAL1 = code & 0x3F;
                code = (code & 0xFC0) << 1;
                code = code | TempVAL1;
            }
            else
            {
                code = 0;
            }
            return code;
        }

        /// <summary>
        /// Apply Altitude processing.
        /// </summary>
        /// <param name="altitude">input altitude.</param>
        /// <returns>the code.</returns>
        public uint CalculateAC(double altitude, bool status)
        {
            uint code;

            if (status)
            {
                // Altitude up to AltitudeLimit uses the 25-ft binary code, and higher altitude
                // uses Gillham.
                if ((altitude) > AltitudeLimit)
                {
                    uint temp = get_gc(altitude);
                    code = ((temp & 0x400) >> 8) + ((temp & 0x200) >> 9) + ((temp & 0x100) << 2) + ((temp & 0x80) << 1) + (temp & 0x40) + (temp & 0x20) +
                        ((temp & 0x10) >> 1) + ((temp & 0x8) >> 2) + ((temp & 0x4) << 9) + ((temp & 0x2) << 8) + ((temp & 0x1) << 7);
                }
                else
                {
                    code = (uint)((1000 + altitude) / 25);
                    code = (uint)(((code & 0x7F0) << 1) | 0x10 | (code & 0xF));
                }

                uint TempVAL = code & 0x3F;
                code = (code & 0xFC0) << 1;
                code = code | TempVAL;
            }
            else
            {
                code = 0;
            }
            return code;
        }

        /// <summary>
        /// Adjust the the even value to the format.
        /// </summary>
        /// <param name="type">airborne or surface.</param>
        /// <param name="value">input value.</param>
        /// <returns>the max 19 bits.</returns>
        public uint EncodedEvenPosLatitude(byte type, double value)
        {
            // Kept for EncodedEvenPosLongitude and EncodedOddPosLongitude.
            RefLat = value;           
            uint returnvalue;

            if (type == TypeAirborne)
            {
                //yz0Airborne
                returnvalue = (uint) Math.Floor((Math.Pow(2, 17) * (value % DLat0) / DLat0) + 0.5) & 0x3FFFF;
                if (returnvalue != 0x20000)
                {
                    returnvalue = returnvalue & 0x1FFFF;
                }
            }
            else
            {
                // Surface positions use 19 bits of resolution over the same zone.
                returnvalue = (uint)Math.Floor((Math.Pow(2, 19) * (value % DLat0) / DLat0) + 0.5) & 0xFFFFF;
                if (returnvalue != 0x80000)
                {
                    returnvalue = returnvalue & 0x7FFFF;
                }
            }

            //yz0Surface
            if (type == TypeAirborne)
            {
                // Both branches cut the result to 17 bits, so a full-zone value of 0x20000 becomes
                // 0 and surface results lose their top two bits.
                returnvalue = returnvalue & 0x1ffff;
            }
            else
            {
                returnvalue = returnvalue & 0x1ffff;
            }
            return returnvalue;
        }

        /// <summary>
        /// Adjust the the odd value to the format.
        /// </summary>
        /// <param name="type">airborne or surface.</param>
        /// <param name="value">input value.</param>
        /// <returns>the max 19 bits.</returns>
        public uint EncodedOddPosLatitude(byte type, double value)
        {
            RefLat = value;
            uint returnvalue;

            if (type == TypeAirborne)
            {
                //yz0Airborne
                returnvalue = (uint)Math.Floor((Math.Pow(2, 17) * (value % DLat1) / DLat1) + 0.5) & 0x3FFFF;
                if (returnvalue != 0x20000)
                {
                    returnvalue = returnvalue & 0x1FFFF;
                }
            }
            else
            {
                returnvalue = (uint)Math.Floor((Math.Pow(2, 19) * (value % DLat1) / DLat1) + 0.5) & 0xFFFFF;
                if (returnvalue != 0x80000)
                {
                    returnvalue = returnvalue & 0x7FFFF;
                }
            }

            //yz0Surface
            if (type == TypeAirborne)
            {
                returnvalue = returnvalue & 0x1ffff;
            }
            else
            {
                returnvalue = returnvalue & 0x1ffff;
            }
            return returnvalue;
        }

        /// <summary>
        /// Adjust the the even value to the format.
        /// </summary>
        /// <param name="type">airborne or surface.</param>
        /// <param name="longit">input value.</param>
        /// <returns>the max 19 bits.</returns>
        public uint EncodedEvenPosLongitude(byte type, double longit)
        {
            int i, Nz;
            double Tlat;
            uint YZ0;
            uint returnvalue;

            Nz = 0;

            if (type == TypeAirborne)
            {
                // Rebuilds the latitude a receiver would decode from RefLat. The zone count then
                // comes from that decoded value, so both ends agree near zone boundaries.
                YZ0 = (uint)Math.Floor((Math.Pow(2, 17) * (RefLat % DLat0) / DLat0) + 0.5) & 0x3FFFF;
                if (YZ0 != 0x20000)
                    YZ0 = YZ0 & 0x1FFFF;
                Tlat = DLat0 * (YZ0 / Math.Pow(2, 17) + Math.Floor(RefLat / DLat0));
            }
            else
            {
                YZ0 = (uint)Math.Floor((Math.Pow(2, 19) * (RefLat % DLat0) / DLat0) + 0.5) & 0xFFFFF;
                if (YZ0 != 0x80000)
                    YZ0 = YZ0 & 0x7FFFF;
                Tlat = DLat0 * (YZ0 / Math.Pow(2, 19) + Math.Floor(RefLat / DLat0));
            }

            if (Math.Abs(Tlat) >= 90)
            {
                Nz = 1;
            }
            else
            {
                for (i = 0; i < 59; i++)
                {
                    if (latitudetable[i] > Math.Abs(Tlat)) Nz = Nz + 1; else i = 60;
                }
            }

            // An even frame uses all NL zones, e.g. 59 zones of about 6.1 deg at the equator.
            double Dlong = 360.0 / Nz;

            if (type == TypeAirborne)
            {
                // Both branches mask to 17 bits, as the latitude encoders do.
                returnvalue = ((uint)Math.Floor(Math.Pow(2, 17) * (longit % Dlong) / Dlong + 0.5)) & 0x1FFFF;
            }
            else
            {
                returnvalue = ((uint)Math.Floor(Math.Pow(2, 19) * (longit % Dlong) / Dlong + 0.5)) & 0x1FFFF;
            }

            return returnvalue;
        }

        /// <summary>
        /// Adjust the the odd value to the format.
        /// </summary>
        /// <param name="type">airborne or surface.</param>
        /// <param name="longit">input value.</param>
        /// <returns>the max 19 bits.</returns>
        public uint EncodedOddPosLongitude(byte type, double longit)
        {
            int i, Nz;
            double Tlat;
            uint YZ0;
            uint returnvalue;

            Nz = 0;

            if (type == TypeAirborne)
            {
                YZ0 = (uint)Math.Floor((Math.Pow(2, 17) * (RefLat % DLat1) / DLat1) + 0.5) & 0x3FFFF;
                if (YZ0 != 0x20000)
                    YZ0 = YZ0 & 0x1FFFF;
                Tlat = DLat1 * (YZ0 / Math.Pow(2, 17) + Math.Floor(RefLat / DLat1));
            }
            else
            {
                YZ0 = (uint)Math.Floor((Math.Pow(2, 19) * (RefLat % DLat1) / DLat1) + 0.5) & 0xFFFFF;
                if (YZ0 != 0x80000)
                    YZ0 = YZ0 & 0x7FFFF;
                Tlat = DLat1 * (YZ0 / Math.Pow(2, 19) + Math.Floor(RefLat / DLat1));
            }

            if (Math.Abs(Tlat) >= 90)
            {
                Nz = 1;
            }
            else
            {
                for (i = 0; i < 59; i++)
                {
                    if (latitudetable[i] > Math.Abs(Tlat)) Nz = Nz + 1; else i = 60;
                }
            }
            double Dlong;
            // An odd frame uses NL - 1 zones, with a minimum of one 360-deg zone.
            if (Nz == 1)
            {
                Dlong = 360;
            }
            else
            {
                Dlong = 360.0 / (Nz - 1);
            }


            if (type == TypeAirborne)
            {
                returnvalue = ((uint)Math.Floor((Math.Pow(2, 17) * (longit % Dlong) / Dlong) + 0.5)) & 0x1FFFF;
            }
            else
            {
                returnvalue = ((uint)Math.Floor((Math.Pow(2, 19) * (longit % Dlong) / Dlong) + 0.5)) & 0x1FFFF;
            }

            return returnvalue;
        }

        /// <summary>
        /// Subtract one and returns the value of an input value * LSB encoded.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <param name="status">The testing status.</param>
        /// <returns></returns>
        public uint SubtractOneAndTimesByLSBEncoding(double data, double lsb, byte maxbits, bool status)
        {
            uint returnvalue;
            if (status)
            {
                // Inverse of SubtractOneAndTimesByLSBDecoding: 0 is reserved, so value v is sent
                // as v / lsb + 1. Negative results are cut to maxbits bits.
                returnvalue = (uint)(data / lsb + 1);
                if (data < 0)
                {
                    returnvalue = (uint) (returnvalue & (uint)(Math.Pow(2,maxbits)-1 ));   
                }
            }
            else
            {
                returnvalue = 0;
            }           
            
            return returnvalue;
        }
        
        /// <summary>
        /// Returns the value of an input value * LSB Encoded.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns></returns>
        public uint TimesByLSBEncoding(double data, double lsb, byte maxbits)
        {
            // Truncated toward zero. A negative input is cut to maxbits bits.
            uint returnvalue = (uint)(data / lsb);                       

            if (data < 0)
            {
                returnvalue = (uint)(returnvalue & (uint)(Math.Pow(2, maxbits) - 1));
            }
            return returnvalue;
        }

        /// <summary>
        /// Performs the barometric pressure magnitude.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns></returns>
        public uint BaroPressureEncoding(double data, double lsb, byte maxbits)
        {
            uint returnvalue = (uint)(data / lsb);

            if (data < 0)
            {
                returnvalue = (uint)(returnvalue & (uint)(Math.Pow(2, maxbits) - 1));
            }
            return returnvalue;
        }

        /// <summary>
        /// Applies VHF Channel response processing.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <returns></returns>
        public uint VHFEncoding(double data)
        {
            // Inverse of VHFDecoding: 118.5 MHz gives 500, truncated.
            uint returnvalue = (uint)((data - 118) / 0.001);
            return returnvalue;
        }

        /// <summary>
        /// Performs the ident code translation.
        /// </summary>
        /// <param name="character">The input value.</param>
        /// <returns></returns>
        public byte IdentEncoding(byte character)
        {
            // Keeps the low 6 bits: 'A' (65) gives 1. This is the inverse of IdentDecoding.
            return (byte)(character & 0x3F);
        }

       
        /// <summary>
        /// Returns the binary and 2's complement encoding of an input value.
        /// </summary>
        /// <param name="value">The input value.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns>The 2's complement encoding value.</returns>
        public uint TwoComplementEncoding(int value, byte maxbits)
        {
            uint returnvalue;

            if (value < 0)
            {
                value = -1 * value;
                // Gives the 32-bit two's-complement pattern; it is not limited to maxbits.
                returnvalue = (uint) (~value + 1);
            }
            else
            {
                returnvalue = (uint) value;
            }

            return returnvalue;
        }
      
        /// <summary>
        /// Returns the 2's complement encoding of an input value depending on sign bit.
        /// </summary>
        /// <param name="value">The input value.</param>
        /// <param name="signbit">The sign bit, 1 for negative and 0 for positive.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns>The ouput value.</returns>
        public uint TwoComplementSignBitEncoding(int value, ref byte signbit, byte maxbits)
        {
            uint returnvalue;
            if (value < 0)
            {
                value = -1 * value;
                returnvalue = (uint)(~value + 1);
                signbit = 1;
            }
            else
            {
                returnvalue = (uint)value;
                signbit = 0;
            }

            return returnvalue;
        }
        
        /// <summary>
        /// Encoding an input value with the format magnitude with signe bit applying 1 value is negative.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns></returns>
        public uint SignBitTimesByLSBEncoding(double data, double lsb, byte maxbits, ref byte signbit)
        {
            signbit = 0;
            uint returnvalue = (uint)(data / lsb);

            if (data < 0)
            {
                returnvalue = (uint)(returnvalue & (uint)(Math.Pow(2, maxbits) - 1));
                signbit = 1;
            }

            return returnvalue;
        }
        
        /// <summary>
        /// Apply magnitude with sign bit applying 1 value is negative and plus angle to modulo 360.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="lsb">The Least Signicant Bit.</param>
        /// <param name="maxbits">The data max bits.</param>
        /// <returns></returns>
        public uint AngleSignBitTimesByLSBEncoding(double data, double lsb, byte maxbits, ref byte signbit)
        {
            if (data > 180)
            {
                // Angles above 180 are sent as negative: 350 becomes -10 with signbit 1.
                data = data - 360;
            }

            signbit = 0;
            uint returnvalue = (uint)(data / lsb);

            if (data < 0)
            {
                returnvalue = (uint)(returnvalue & (uint)(Math.Pow(2, maxbits) - 1));
                signbit = 1;
            }

            return returnvalue;
        }

        /// <summary>
        /// Apply magnitude modulo 360 converting the input value 1423 into the grade 142,3 degree.
        /// </summary>
        /// <param name="data">The input value.</param>
        /// <param name="characterfield">The character field.</param>
        /// <returns></returns>
        public uint ModeCodeEncoding(double data, byte characterfield)
        {
            uint returnvalue = 0;
            byte A, B, C, D;
            uint temp;
            // Digits are taken from the decimal text of data and must each be 0-7. With
            // characterfield 0, only the first two characters are used.
            string tmpvalue = data.ToString();

            if (characterfield == 0)
            {
                if (tmpvalue.Length > 2)
                {
                    tmpvalue = tmpvalue.Substring(0, 2);
                }
                else
                {
                    tmpvalue = tmpvalue.PadLeft(2, '0');
                }

                A = Convert.ToByte(tmpvalue.Substring(0, 1));
                B = Convert.ToByte(tmpvalue.Substring(1, 1));
                C = 0;
                D = 0;
            }
            else
            {
                tmpvalue = tmpvalue.PadLeft(4, '0');

                A = Convert.ToByte(tmpvalue.Substring(0, 1));
                B = Convert.ToByte(tmpvalue.Substring(1, 1));
                C = Convert.ToByte(tmpvalue.Substring(2, 1));
                D = Convert.ToByte(tmpvalue.Substring(3, 1));
            }

            // Each octal digit's three bits go to interleaved code positions, the same layout
            // FourOctalCodeDecoding reads back.
            temp = (uint)((D >> 2) | ((D & 0x2) << 1) | ((D & 0x1) << 4));
            returnvalue = returnvalue | temp;

            temp = (uint)( ((C >> 2) << 8) | ((C & 0x2) >> 1 << 10) | ((C & 0x1) << 12));
            returnvalue = returnvalue | temp;

            temp = (uint)((B >> 2 << 1) | ((B & 0x2) << 2) | ((B & 0x1) << 5));
            returnvalue = returnvalue | temp;

            temp = (uint)(((A >> 2) << 7) | ((A & 0x2) << 8) | ((A & 0x1) << 11));
            returnvalue = returnvalue | temp;

            return returnvalue;
        }

        /// <summary>
        /// Encoding mode a ident
        /// </summary>
        /// <param name="abcd">four digit abcd</param>
        /// <returns>the ident</returns>
        public ushort EncodedModeAIdent(ushort abcd)
        {
            ushort returnvalue = 0;

            // abcd holds four octal digits packed three bits each: 7500 octal is 0xF40.
            byte d = (byte)(abcd & 0x7);
            byte c = (byte)((abcd & 0x38) >> 3);
            byte b = (byte)((abcd & 0x1C0) >> 6);
            byte a = (byte)((abcd & 0xE00) >> 9);

            ushort temp = (ushort)((d >> 2) | ((d & 0x2) << 1) | ((d & 0x1) << 4));
            returnvalue = (ushort)(returnvalue | temp);

            temp = (ushort)(((c >> 2) << 8) | ((c & 0x2) >> 1 << 10) | ((c & 0x1) << 12));
            returnvalue = (ushort)(returnvalue | temp);

            temp = (ushort)((b >> 2 << 1) | ((b & 0x2) << 2) | ((b & 0x1) << 5));
            returnvalue = (ushort)(returnvalue | temp);

            temp = (ushort)(((a >> 2) << 7) | ((a & 0x2) << 8) | ((a & 0x1) << 11));
            returnvalue = (ushort)(returnvalue | temp);

            return returnvalue;
        }

        /// <summary>
        /// Dcoding 
        /// </summary>
        /// <param name="modea">mode a</param>
        /// <param name="a">return a</param>
        /// <param name="b">return b</param>
        /// <param name="c">return c</param>
        /// <param name="d">return d</param>
        /// <returns></returns>
        public ushort DecodingModeAIdent(ushort modea, ref byte a, ref byte b, ref byte c, ref byte d)
        {
            d = (byte)(((modea & 0x1) << 2) | ((modea & 0x4) >> 1) | ((modea & 0x10) >> 4));
            c = (byte)((((modea & 0x100) >> 8) << 2) | ((modea & 0x400) >> 10 << 1) | ((modea & 0x1000) >> 12));
            b = (byte)(((modea & 0x2) << 1) | ((modea & 0x8) >> 2) | ((modea & 0x20) >> 5));
            a = (byte)(((modea & 0x80) >> 7 << 2) | ((modea & 0x200) >> 9 << 1) | ((modea & 0x800) >> 11));
            // Returns the digits repacked three bits each, the inverse of EncodedModeAIdent.
            ushort returnvalue = (ushort) ((a << 9)| (b << 6)| (c << 3)| d);

            return returnvalue;
        }
        #endregion

    }
}
