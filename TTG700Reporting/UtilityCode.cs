/*
 * Static helpers for a reporting tool, sharing no fields: every database method opens and closes
 * its own SQL Server Compact connection. HexStringToBinaryString turns hex text into a bit string,
 * and both the mask CSV export and DecodeAirborneCoarse depend on it. ExportReport writes the
 * visible grid columns of a DataTable as delimited text. addTimeStamp_DiffColumnToDatabase calls
 * getTimeDiffDataTable, which may upgrade the database file first, then adds the column if it is
 * missing, then writes one value per row. DecodeAirborneCoarse turns an even/odd pair of hex
 * messages into latitude, longitude, altitude, speed band and heading, reading the speed band from
 * the view built by getDecodeCoarseGroundSpeedDataView.
 */
using System;
using System.Text;
using System.IO;
using System.Windows.Forms;
using GlobalLatLong;
using System.Data.SqlServerCe;
using System.Data;
using System.Net.Sockets;
using System.Net;

namespace TTG700Reporting
{
    public static class UtilityCode
    {
        
        /// <summary>
        /// Each hex character becomes exactly four bits, so "A3" gives "10100011". Surrounding
        /// whitespace is trimmed, an empty string gives an empty result, and a non-hex character
        /// makes Convert.ToInt32 throw a FormatException.
        /// </summary>
        public  static string HexStringToBinaryString(string Data)
        {
            string hexString = Data.Trim();
            char[] hexc = hexString.ToCharArray();
            string binString = string.Empty;
            foreach (char c in hexc)
            {
                binString += Convert.ToString(Convert.ToInt32("0x" + c.ToString(), 16), 2).PadLeft(4, '0');  
            }
            return binString; 
        }


        public static int getIdentity(int code)
        {
            int identity = 0;
            // Integer division buckets the code: 0 to 31 land in cases 0 and 1, 32 to 63 in cases
            // 2 and 3, and any other bucket leaves identity at 0.
            switch (code/16)
            {
                case 0:
                case 1:
                    // For codes below 64, code/64 is 0, so this sets bit 64: code 5 gives 69, and
                    // code 0 gives 64, which the check below turns into 32.
                    identity = code | (code/64 + 1)*64;
                    break;
                case 2:
                case 3:
                    identity = code;
                    break;
            }
            if (identity == 64)
                identity = 32;
            return identity;
        }


        /// <summary>
        /// Grid column i is read alongside table column i, so dgd must have at least as many
        /// columns as dt, in the same order.
        /// </summary>
        public static void ExportReport(DataTable dt, DataGridView dgd, string OutFileName,string DLM, ToolStripProgressBar prgBar)
        {
            string line = string.Empty;
            StreamWriter outFile = new StreamWriter(OutFileName);
            for (int i = 0; i <= dt.Columns.Count - 1; i++)
            {

                if (dgd.Columns[i].Visible == true)
                {
                    line = line + dt.Columns[i].ColumnName + DLM;
                }
            }
            // Removes the last character, which is the trailing delimiter when DLM is one
            // character long.
            line = line.Substring(0, line.Length - 1);


            outFile.WriteLine(line);
            prgBar.Visible = true;
            prgBar.Minimum = 0;
            // The maximum is one more than the row count, so the bar stops one step short of full
            // before it is hidden.
            prgBar.Maximum = dt.Rows.Count + 1;
            prgBar.Value = 0;

            foreach (DataRow dr in dt.Rows)
            {
                line = string.Empty;

                for (int i = 0; i <= dt.Columns.Count - 1; i++)
                {
                    if (dgd.Columns[i].Visible == true)
                    {
                        // The 0x prefix goes into the line only, so the caller's table is left as
                        // it is. Data values that contain a comma are left without the prefix.
                        if ((dgd.Columns[i].Name == "RawData" || dgd.Columns[i].Name == "AA") || ((dgd.Columns[i].Name == "Data" && !dr[i].ToString().Contains(","))))
                            line = line + "0x";
                            // The value and its delimiter are always written for a visible column;
                            // only the 0x prefix above depends on the column name.
                            line = line + dr[i].ToString() + DLM;
                    }
                    
                }
                line = line.Substring(0, line.Length - 1);
                outFile.WriteLine(line);
                prgBar.Value = prgBar.Value + 1;
               
            }
         
        
            outFile.Close();
            prgBar.Visible = false;
        }


        /// <summary>
        /// Every byte gives two uppercase hex digits and a space, so {0x0A, 0xFF} gives "0A FF "
        /// with a trailing space; the builder starts with three characters of capacity per byte.
        /// </summary>
        public static string ByteArrayToHexString(byte[] data)
        {
            StringBuilder sb = new StringBuilder(data.Length * 3);
            foreach (byte b in data) sb.Append(Convert.ToString(b, 16).PadLeft(2, '0').PadRight(3, ' '));
            return sb.ToString().ToUpper();
        }

        /// <summary>
        /// Reads every MSMasks row and overwrites c:\MSCeMasks.csv, ignoring DBName in the output
        /// path; the reader is closed before the connection.
        /// </summary>
        public static void CreateMSCemasksFile(string DBName)
        {
            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + DBName + ";Max Database Size = 2047;";
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = con;
            string sql = string.Empty;
            /*
             * header was
                * SQUITTER,SQUITTERMP,TYPE,REGISTERNUMBER,MASK,PATTERN 
                * and the the data was something like:
                * 1,0,15,,M1111111111,P0000100100
                * where M is the mask and P is the pattern
             */
            sql = "select * from MSMasks";
            cmd.CommandText = sql;
            con.Open();
            SqlCeDataReader dr = cmd.ExecuteReader();
            StreamWriter outFile = new StreamWriter("c:\\MSCeMasks.csv", false);
            string line = "SQUITTER,SQUITTERMP,TYPE,REGISTERNUMBER,MASK,PATTERN";
            outFile.WriteLine(line);
            while (dr.Read())
            {
                line = dr["SQUITTER"].ToString() + ",";
                line += dr["SQUITTERMP"].ToString() + ",";
                line += dr["TYPE"].ToString() + ",";
                // A database null is a DBNull object and gives R00.
                line += (dr["REGISTERNUMBER"] != DBNull.Value) ? ("R" + dr["REGISTERNUMBER"].ToString() + ",") : "R00,";
                // Mask and pattern hex become bit strings behind M and P, so a mask of F0 is
                // written as M11110000.
                line += "M" + HexStringToBinaryString(dr["MASK"].ToString()) + ",";
                line += "P" + HexStringToBinaryString(dr["PATTERN"].ToString());
                outFile.WriteLine(line);    
            }
            outFile.Close();
            dr.Close();
            con.Close();

         }

        /// <summary>
        /// Each result row pairs a masterdata ID with the gap between its time stamp and the
        /// previous row's inside the same second for the same Ant value.
        /// </summary>
        public static DataTable getTimeDiffDataTable(string databaseFile)
        {
            //returns a table with the ID of the master data and the diff in getID or getMP in middle of the ID

            DataTable dtAll = new DataTable();
            DataTable dtRes = new DataTable();

            dtRes.Columns.Add("ID", System.Type.GetType("System.Int32"));
            dtRes.Columns.Add("Diff", System.Type.GetType("System.Int64"));
            string [] antCodes = {"GenA", "GenB", "GenC", "GenD", "GenE", "GenF"};

            // If the file cannot be opened, it is upgraded in place before any reading starts.
            if (!VerifyDatabaseVersion(databaseFile))
            {
                SqlCeEngine engine = new SqlCeEngine("Data Source = " + databaseFile + ";Max Database Size = 2047;");
                engine.Upgrade();
            }

            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = con;
            string sql = string.Empty;
            // The view below has no Sort, so it keeps this fill order, and the previous row in the
            // view is the one just before in time.
            sql = "select * from masterdata order by timestamp"; 
            cmd.CommandText = sql;
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmd;
            con.Open();
            da.Fill(dtAll);
            con.Close();
 
            foreach(string GenCode in antCodes)
            {
                DataView dv = new DataView();
                dv = new DataView(dtAll);
                dv.RowFilter = "Ant = '" + GenCode + "'";

                int i = 0;
                if (dv.Count > 0)
                {
                    while (i <= dv.Count - 1)
                    {
                        // The first character of the stored time stamp is dropped before parsing,
                        // and only the seconds field is compared, so rows in different minutes
                        // with the same seconds value stay in one group.
                        int seconds = Convert.ToDateTime(dv[i]["timeStamp"].ToString().Substring(1)).Second;
                        bool First = true;
                        double difference = 0;

                        // Walks consecutive rows with the same seconds value. The first row of
                        // each group keeps a Diff of 0, and the outer loop restarts at the row
                        // that ended the group.
                        while ((i <= dv.Count - 1) && (seconds == Convert.ToDateTime(dv[i]["timeStamp"].ToString().Substring(1)).Second))
                        {
                            if (!First)
                            {
                                // Takes the digits after the last dot. For "...05.250" followed by
                                // "...05.400", a is "250", b is "400", and the difference is 150.
                                string a = dv[i - 1]["timeStamp"].ToString().Substring(dv[i - 1]["timeStamp"].ToString().LastIndexOf(".") + 1);
                                string b = dv[i]["timeStamp"].ToString().Substring(dv[i]["timeStamp"].ToString().LastIndexOf(".") + 1);
                                difference = Convert.ToDouble(b) - Convert.ToDouble(a);
                            }


                            DataRow drNewRow = dtRes.NewRow();
                            drNewRow["ID"] = dv[i]["ID"];
                            drNewRow["Diff"] = difference;
                            dtRes.Rows.Add(drNewRow);

                            First = false;
                            i++;
                        }
                    }
                }
            }
            return dtRes;





        }

        /// <summary>
        /// Returns true only when Open succeeds; any exception is swallowed and read as a file that
        /// needs the upgrade.
        /// </summary>
        private static bool VerifyDatabaseVersion(string databaseFile)
        {
            bool verified = false;
            

            SqlCeConnection sqlConn = new SqlCeConnection();
            sqlConn.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
             
            try
            {
                sqlConn.Open();
                verified = true; //if database is first version it will throw error
                //after conversion it will work as expected
            }
            catch (Exception)
            {
            }
            finally
            {
                if (sqlConn.State == ConnectionState.Open)
                    sqlConn.Close();
            }

            return verified;
        }

        /// <summary>
        /// Gives the Diff of the first row whose SquitterID equals ID, or 0 when no row matches.
        /// </summary>
        public static long getTimeStampDiff(DataTable dtGen, int ID)
        {
            long Diff = 0;
            DataView dv = new DataView(dtGen);
            dv.RowFilter = "SquitterID = " + ID;
            if (dv.Count > 0)
                Diff = Convert.ToInt64(dv[0]["Diff"]);
            return Diff;
        }


        public static void addTimeStamp_DiffColumnToDatabase(string databaseFile)
        {
            DataTable dtRes = getTimeDiffDataTable(databaseFile);
  
            // Runs after the differences are computed, so any upgrade has already happened, and
            // before any UPDATE that writes to the column.
            checkForMasterdataColumn(databaseFile, "timeStamp_Diff");

            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = con;
            string sql = string.Empty;
            con.Open();

            // Sends one UPDATE per result row over the single open connection.
            foreach (DataRow dr in dtRes.Rows)
            {
                sql = "UPDATE masterdata SET timeStamp_Diff = " + dr["Diff"] + " WHERE ID = " + dr["ID"];
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
            }
            con.Close();
            


        }

        private static void checkForMasterdataColumn(string databaseFile, string ColName)
        {
            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = con;
            // Only the schema is needed: the fill builds the columns even when no row has ID -1.
            string sql = "SELECT * FROM masterdata WHERE ID = -1";
            cmd.CommandText = sql;
            DataTable dtTst = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmd;
            con.Open();
            da.Fill(dtTst);
            bool Found = false;

            foreach (DataColumn dc in dtTst.Columns)
            {
                // The == test is case-sensitive, so a column that differs from ColName only in
                // case is not matched, and the ALTER below is attempted.
                if (dc.ColumnName == ColName)
                {
                    Found = true;
                    break;
                }
            }

            if (!Found)
            {
                // New columns are nvarchar(15), and the numeric differences are written into this
                // text column.
                sql = "ALTER TABLE masterdata ADD COLUMN " + ColName + " nvarchar(15)";
                cmd.CommandText = sql;
                cmd.ExecuteNonQuery();
            }

            con.Close();
        }

        /// <summary>
        /// Returns {address, port text}. Both entries stay null unless an argument contains "-ip"
        /// and a colon and the text between them parses, and a later match overwrites an earlier
        /// one.
        /// </summary>
        public static string [] getIPAddressFromArgs(string [] args)
        {
            string[] StrRes = new string[2];
            try
            {
                foreach (string str in args)
                {
                    if (str.Contains("-ip ")|| str.Contains("-ip"))
                    {
                        if (str.IndexOf(":") > 0)
                        {
                            IPAddress IP = null;
                            if (IPAddress.TryParse(str.Substring(3, str.IndexOf(":") - 3), out IP))
                            {
                                StrRes[0] = IP.ToString();
                                StrRes[1] = str.Substring(str.IndexOf(":") + 1);
                            }
                                
                        }
                    }
                }

            }
            catch (Exception)
            {	
                ;
            }

                 return StrRes;
        }

        /// <summary>
        /// IPAddress.Parse runs outside the try, so an address that does not parse throws; only a
        /// failed connect returns false.
        /// </summary>
        public static bool TCPClient(string Data, string IP, int Port)
        {
            // Create a TCP/IP  socket.
            TcpClient tcpclnt = new TcpClient();
            IPEndPoint localEndPoint = new IPEndPoint(IPAddress.Parse(IP), Port);

             try
              {
                  tcpclnt.Connect(localEndPoint);
              }
              catch (Exception)
              {
                  return false;
              }
 
            // A blank Data string still returns true after connecting, but nothing is sent.
            if (Data.Trim().Length > 0)
            {
                NetworkStream stm = tcpclnt.GetStream();
                ASCIIEncoding asen = new ASCIIEncoding();
                // ASCIIEncoding replaces characters outside ASCII with '?'.
                byte[] ba = asen.GetBytes(Data);
                stm.Write(ba, 0, ba.Length);
                stm.Flush();
            }
            return true;
        }

        /// <summary>
        /// Quietly does nothing when the client is null, not connected or Data is blank, and it
        /// swallows send errors, so the caller gets no failure signal.
        /// </summary>
        public static void sendDataToTcpServer(string Data, TcpClient client)
        {
            try
            {
                if (client != null)
                {
                    if (client.Connected)
                    {
                        if (Data.Trim().Length > 0)
                        {
                            NetworkStream stm = client.GetStream();
                            ASCIIEncoding asen = new ASCIIEncoding();
                            byte[] ba = asen.GetBytes(Data);
                            stm.Write(ba, 0, ba.Length);
                            stm.Flush();
                        }
                    }
                }
                
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns {latitude, longitude, altitude, speed band, heading} as text. Both messages must
        /// have at least 22 hex characters (88 bits), or Substring throws. The position and
        /// altitude follow message1's flag bit.
        /// </summary>
        public static string[] DecodeAirborneCoarse(string message1, string message2, DataView dvGroundSpeed)
        {
            int nbBits = 12;
            double[] position = new double[3];
            uint latOdd, latEven, lonOdd, lonEven;
            string bin1 = "";
            string bin2 = "";
            uint nz = 15u;
            double dLatEven, dLatOdd;
            int latIndex;
            double latEvenDeg, latOddDeg;
            uint nlEven, nlOdd, niEven, niOdd;
            int mEven, mOdd;
            double dLonEven, dLonOdd, lonEvenDeg, lonOddDeg;
            bool odd;
            ushort altCode;
            bool qBitZero = false;
            string[] result = new string[5];

            bin1 = HexStringToBinaryString(message1);
            bin2 = HexStringToBinaryString(message2);
            // Latitude zone sizes: 360/60 = 6 degrees for even and 360/59, about 6.1017 degrees,
            // for odd.
            dLatEven = 360d / (4u * nz);
            dLatOdd = 360d / (4u * nz - 1u);

            // Bit 63 of message1 decides which message gives the even values and which gives the
            // odd ones.
            if (bin1.Substring(63, 1) == "0")
                odd = false;
            else
                odd = true;

            if (!odd)
            {
                latEven = Convert.ToUInt32(bin1.Substring(64, nbBits), 2);
                latOdd = Convert.ToUInt32(bin2.Substring(64, nbBits), 2);
                lonEven = Convert.ToUInt32(bin1.Substring(76, nbBits), 2);
                lonOdd = Convert.ToUInt32(bin2.Substring(76, nbBits), 2);
            }
            else
            {
                latOdd = Convert.ToUInt32(bin1.Substring(64, nbBits), 2);
                latEven = Convert.ToUInt32(bin2.Substring(64, nbBits), 2);
                lonOdd = Convert.ToUInt32(bin1.Substring(76, nbBits), 2);
                lonEven = Convert.ToUInt32(bin2.Substring(76, nbBits), 2);
            }

            // The zone index comes from both 12-bit latitudes. With latEven = latOdd = 2048,
            // (120832 - 122880)/4096 + 0.5 = 0, so j = 0, latEvenDeg = 6 * 0.5 = 3.0 and latOddDeg
            // is about 3.0508.
            latIndex = (int)Math.Floor((59d * latEven - 60d * latOdd) / Math.Pow(2d, nbBits) + 0.5);

            latEvenDeg = dLatEven * (latIndex % 60 + latEven / Math.Pow(2d, nbBits));
            // The C# % operator keeps the sign of a negative index, so results are folded by 360
            // when they pass ±270.
            if (latEvenDeg >= 270d)
                latEvenDeg -= 360d;
            else if (latEvenDeg <= -270d)
                latEvenDeg += 360d;

            latOddDeg = dLatOdd * (latIndex % 59 + latOdd / Math.Pow(2d, nbBits));
            if (latOddDeg >= 270d)
                latOddDeg -= 360d;
            else if (latOddDeg <= -270d)
                latOddDeg += 360d;

            // Gives the count of longitude zones at each latitude, cut down to a whole number by
            // the cast: near 3 degrees the formula gives about 59.9, so nlEven is 59.
            nlEven = (uint)(2 * Math.PI / Math.Acos(1d - (1d - Math.Cos(Math.PI / (2u * nz))) / Math.Pow(Math.Cos(Math.PI * latEvenDeg / 180d), 2d)));
            nlOdd = (uint)(2 * Math.PI / Math.Acos(1d - (1d - Math.Cos(Math.PI / (2u * nz))) / Math.Pow(Math.Cos(Math.PI * latOddDeg / 180d), 2d)));

            if ((int)nlEven < 1)
                niEven = 1u;
            else
                niEven = nlEven;

            // The uint subtraction wraps when nlOdd is 0, and the int cast turns that into -1, so
            // niOdd still becomes 1.
            if ((int)(nlOdd - 1u) < 1)
                niOdd = 1u;
            else
                niOdd = nlOdd - 1u;

            dLonEven = 360d / niEven;
            dLonOdd = 360d / niOdd;

            // The uint products may wrap below zero; the (int) cast reads the wrapped value back
            // as the signed difference before rounding.
            mEven = (int)Math.Floor((int)(lonEven * (nlEven - 1u) - lonOdd * nlEven) / Math.Pow(2d, nbBits) + 0.5);
            mOdd = (int)Math.Floor((int)(lonEven * (nlOdd - 1u) - lonOdd * nlOdd) / Math.Pow(2d, nbBits) + 0.5);

            lonEvenDeg = dLonEven * (mEven % (long)niEven + lonEven / Math.Pow(2d, nbBits));
            // Longitudes are folded into the range -180 to below 180.
            if (lonEvenDeg >= 180d)
                lonEvenDeg -= 360d;
            else if (lonEvenDeg < -180d)
                lonEvenDeg += 360d;

            lonOddDeg = dLonOdd * (mOdd % (long)niOdd + lonOdd / Math.Pow(2d, nbBits));
            if (lonOddDeg >= 180d)
                lonOddDeg -= 360d;
            else if (lonOddDeg < -180d)
                lonOddDeg += 360d;

            if (odd)
            {
                position[0] = latOddDeg;
                position[1] = lonOddDeg;
            }
            else
            {
                position[0] = latEvenDeg;
                position[1] = lonEvenDeg;
            }

            // The 12 altitude bits start at bit 39, and the bit with value 16 picks the decoding.
            altCode = Convert.ToUInt16(bin1.Substring(39, nbBits), 2);
            if ((altCode & 16) == 0)
                qBitZero = true;

            if (qBitZero)
            {
                position[2] = ConvertQBitZeroToAltitude(altCode);
            }
            else
            {
                // Removes the bit with value 16 and closes the gap. For altCode 1616, the low part
                // is 0 and 1600 >> 1 is 800, so the altitude is 25 * 800 - 1000 = 19000.
                altCode = (ushort)((altCode & 15) | ((altCode & 4064) >> 1));
                position[2] = 25 * altCode - 1000;
            }

            result[0] = position[0].ToString("0.000000");
            result[1] = position[1].ToString("0.000000");
            result[2] = position[2].ToString("0");

            string groundSpeedBits = bin1.Substring(57, 6);
            // The filter stays set on the caller's view, and result[3] stays null when no row
            // matches.
            dvGroundSpeed.RowFilter = "Binary = '" + groundSpeedBits + "'";
            if (dvGroundSpeed.Count > 0)
            {
                result[3] = dvGroundSpeed[0][1].ToString() + " knots <= GS < " + dvGroundSpeed[0][2].ToString() + " knots";
            }

            string headingBits = bin1.Substring(52, 5);
            // Five heading bits in 360 / 32 = 11.25 degree steps; the top code 31 gives 348.75.
            double heading = Convert.ToInt32(headingBits, 2) * 11.25;
            result[4] = heading.ToString("0");

            return result;
        }

        /// <summary>
        /// Builds 64 rows, one for every 6-bit code: 000000 gives N/A, 000001 gives 0 to 16, codes
        /// 2 to 62 give 32-knot bands from 16 to 48 up to 1936 to 1968, and 111111 has an empty Min
        /// with Max 1968.
        /// </summary>
        public static DataView getDecodeCoarseGroundSpeedDataView()
        {
            DataTable dtSpeed = new DataTable();
            dtSpeed.Columns.Add("Binary", System.Type.GetType("System.String"));
            dtSpeed.Columns.Add("Min", System.Type.GetType("System.String"));
            dtSpeed.Columns.Add("Max", System.Type.GetType("System.String"));

            DataRow drNewRow = dtSpeed.NewRow();
            drNewRow["Binary"] = "000000";
            drNewRow["Min"] = "N/A";
            drNewRow["Max"] = "N/A";
            dtSpeed.Rows.Add(drNewRow);

            drNewRow = dtSpeed.NewRow();
            drNewRow["Binary"] = "000001";
            drNewRow["Min"] = "0";
            drNewRow["Max"] = "16";
            dtSpeed.Rows.Add(drNewRow);

            int code = 2;
            for (int speed = 16; speed <= 1936; speed += 32)
            {
                drNewRow = dtSpeed.NewRow();
                drNewRow["Binary"] = Convert.ToString(code, 2).PadLeft(6, '0');
                drNewRow["Min"] = speed.ToString();
                drNewRow["Max"] = Convert.ToString(speed + 32);
                dtSpeed.Rows.Add(drNewRow);
                code++;
            }

            drNewRow = dtSpeed.NewRow();
            drNewRow["Binary"] = "111111";
            drNewRow["Min"] = "";
            drNewRow["Max"] = "1968";
            dtSpeed.Rows.Add(drNewRow);

            DataView dv = new DataView(dtSpeed);
            return dv;
        }

        public static double ConvertQBitZeroToAltitude(ushort code)
        {
            ushort hundredsCode, fiveHundredsGray, fiveHundreds;
            int i;
            ushort[] hundredsFor1 = { 0, 400 };
            ushort[] hundredsFor3 = { 100, 300 };
            ushort[] hundredsFor2 = { 200, 200 };
            ushort[] hundredsFor6 = { 300, 100 };
            ushort[] hundredsFor4 = { 400, 0 };
            ushort parity;
            double altitude = 0d;

            // Packs code bits 11, 9 and 7 into a three-bit value, high to low.
            hundredsCode = (ushort)(((code & 2048) >> 9) + ((code & 512) >> 8) + ((code & 128) >> 7));
            // Packs eight bits into one value, high to low from code bits 2, 0, 10, 8, 6, 5, 3 and
            // 1.
            fiveHundredsGray = (ushort)((((code & 1024) >> 2) + ((code & 256) >> 1) + (code & 64) + (code & 32) + ((code & 8) << 1) + ((code & 2) << 2) + ((code & 4) << 8) + ((code & 1) << 9)) >> 3);

            fiveHundreds = (ushort)(fiveHundredsGray & 128);
            // Converts from Gray code: each binary bit is the bit above it XOR the Gray bit, so
            // Gray 00000011 becomes 2.
            for (i = 6; i >= 0; i--)
            {
                fiveHundreds |= (ushort)((((fiveHundreds >> (i + 1)) & 1) ^ ((fiveHundredsGray >> i) & 1)) << i);
            }

            parity = 0;
            // The parity of the Gray bits equals the low bit of the binary value, and it picks the
            // first or second entry of a hundreds pair.
            for (i = 0; i < 8; i++)
            {
                if (((fiveHundredsGray >> i) & 1) == 1)
                    parity++;
            }
            parity &= 1;

            // A hundreds value of 0, 5 or 7, or a set bit with value 16, returns the -2000 marker.
            bool invalid = hundredsCode == 0 || hundredsCode == 5 || hundredsCode == 7 || (code & 16) == 16;

            if (invalid)
            {
                altitude = -2000d;
                return altitude;
            }

            switch (hundredsCode)
            {
                case 1:
                    altitude = hundredsFor1[parity];
                    break;
                case 2:
                    altitude = hundredsFor2[parity];
                    break;
                case 3:
                    altitude = hundredsFor3[parity];
                    break;
                case 4:
                    altitude = hundredsFor4[parity];
                    break;
                case 6:
                    altitude = hundredsFor6[parity];
                    break;
            }
            // With hundredsCode 1 and Gray value 1, the binary value and parity are both 1, so the
            // result is 400 + 500 - 1200 = -300.
            altitude += fiveHundreds * 500d - 1200d;
            return altitude;
        }

        public static double BinaryAltitude(ushort code)
        {
            // Drops the bits with values 16 and 64: bits 0 to 3 stay, bit 5 moves to 4 and bits 7
            // to 12 move to 5 to 10, so code 32 gives 16 and -600 feet.
            ushort altCode = (ushort)((code & 15) | ((code & 32) >> 1) | ((code & 8064) >> 2));
            double altitude = altCode * 25d - 1000d;
            return altitude;
        }
    }

    /// <summary>
    /// AllocConsole is the Win32 call that opens a console window for the calling process; it
    /// returns false if the call fails.
    /// </summary>
    static class NativeMethods
    {
        [System.Runtime.InteropServices.DllImport("kernel32.dll")]
        internal static extern Boolean AllocConsole();
    }
}
