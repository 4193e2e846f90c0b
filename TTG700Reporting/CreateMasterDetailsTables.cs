/*
 * Copies message-definition data from a local SQL Server Express database into a new SQL Server
 * Compact file, then exports two CSV files from that file. PrepareTables loads receiver rows, mask
 * rows and message-field rows into static DataTables. It then shifts field start bits for classes
 * whose masks are 56 bits long, recreates the compact file, and creates and fills its tables. The
 * static DataTables are the only link between the loading step and the Populate methods, so those
 * methods must run after loading in the same process. CreateCSVFiles reads MSMasks and MSMessages
 * back from the compact file, so it needs PrepareTables to have written them first.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace TTG700Reporting
{
    public static class CreateMasterDetailsTables
    {
        public static string targetFolder = @"c:\temp";
        /// <summary>
        /// Targets the SQLEXPRESS named instance on the local machine, catalog TPGE, using Windows
        /// authentication.
        /// </summary>
        public static string ConnectionString = "Data Source = " + Environment.MachineName + "\\SQLEXPRESS; Initial Catalog=TPGE; Trusted_Connection=True;";
        private static DataTable dtMaster = new DataTable();
        private static DataTable dtDetails = new DataTable();

        private static DataTable dtMessageClass = new DataTable();
        private static DataTable dtMessageClassFields = new DataTable();
        private static DataTable dtMethodCoding = new DataTable();
        private static DataTable dtClassType = new DataTable();
        private static DataTable dtbinMask = new DataTable();
        /// <summary>
        /// Holds the grouped mask rows loaded by PrepareTables; PopulateCeSupportTables copies them
        /// into MSMasks.
        /// </summary>
        private static DataTable dtMSMasks = new DataTable();
        /// <summary>
        /// Holds one row per message field, with StartBit possibly shifted in memory;
        /// PopulateCeSupportTables copies these rows into MSMessages.
        /// </summary>
        private static DataTable dtMSMessages = new DataTable();
        /// <summary>
        /// Set by getMaxMinSquitterId; both stay 0 until a query returns a non-null value.
        /// </summary>
        private static int maxId = 0;
        private static int minId = 0;
        /// <summary>
        /// Static field initializers run in text order, so this path is fixed from targetFolder's
        /// value at type initialization; assigning targetFolder later does not move the database
        /// file.
        /// </summary>
        private static string databaseFile = targetFolder + @"\TTGData.sdf";

        /// <summary>
        /// Order matters: every source table is filled before CreateDataBase deletes and recreates
        /// the compact file, and MasterData must exist before PopulateCeTables inserts into it, so a
        /// file that could not be made ends the run. Any failure is reported in a message box and
        /// not rethrown, so callers cannot tell success from failure.
        /// </summary>
        public static void PrepareTables()
        {
            // Open is called before the try block, so a failure to connect propagates to the
            // caller instead of reaching the message box below.
            SqlConnection conn = new SqlConnection(ConnectionString);
            SqlCommand cmd = new SqlCommand();
            string strSql = string.Empty;

            // The tables are reset, so a second call in one session starts from the source again.
            dtMaster = new DataTable();
            dtMSMasks = new DataTable();
            dtMSMessages = new DataTable();

            conn.Open();
            cmd.Connection = conn;
            try
            {
                // One adapter and one command are reused for every query; only CommandText changes
                // between the Fill calls.
                SqlDataAdapter da = new SqlDataAdapter();

                // Load the Master table 
                strSql = "SELECT * FROM receiverView where squitterid <= 500";

                cmd.CommandText = strSql;
                da.SelectCommand = cmd;
                // Only squitter IDs up to 500 are loaded. MasterData declares SquitterID UNIQUE,
                // so a duplicate ID in this result makes the later insert throw, which ends the
                // run at the catch.
                da.Fill(dtMaster);

                // Load the BinMask tables
                strSql = "SELECT dbo.MessageClass.ClassName AS SQUITTER, dbo.binMask.MaskName AS SQUITTERMP, ";
                // The server function turns the varbinary mask and pattern into hex text sized by
                // length; CreateCSVFiles later expands that text into binary digits.
                strSql += "dbo.binMask.type, dbo.binMask.registernumber, dbo.util_varbinToHexstr(mask, length) AS MASK, ";
                strSql += "dbo.util_varbinToHexstr(pattern, length) AS PATTERN, dbo.binMask.strength ";
                strSql += "FROM dbo.binMask ";
                // Joining MessageClassFields repeats each mask once per field, and the GROUP BY
                // collapses the repeats. The net effect is one row per distinct mask, and only for
                // classes that have at least one field.
                strSql += "INNER JOIN dbo.MessageClass ON dbo.binMask.ClassId = dbo.MessageClass.ClassID ";
                strSql += "INNER JOIN dbo.MessageClassFields ON dbo.MessageClass.ClassID = dbo.MessageClassFields.ClassID ";
                strSql += "GROUP BY dbo.MessageClass.ClassName, dbo.binMask.MaskName, dbo.binMask.type, dbo.binMask.registernumber, dbo.binMask.mask, ";
                strSql += "dbo.binMask.pattern, dbo.binMask.length, dbo.binMask.strength ";
                strSql += "ORDER BY SQUITTER";

                cmd.CommandText = strSql;
                da.SelectCommand = cmd;
                da.Fill(dtMSMasks);

                // Load the MSMessages table
                strSql = "SELECT dbo.MessageClass.ClassName AS SQUITTER, dbo.MessageClassFields.Name AS COLNAME, ";
                strSql += "dbo.MessageClassFields.StartBit, dbo.MessageClassFields.MaxBits, dbo.MessageClassFields.Format, ";
                strSql += "dbo.MessageClassFields.LSB, dbo.MessageClassFields.Unit, dbo.MessageClassFields.Note, dbo.MessageClassFields.Low, dbo.MessageClassFields.High, dbo.MessageClassFields.Precision, ";
                // ClassID is selected only so the loop below can look up the class's mask lengths;
                // MSMessages has no column for it.
                strSql += "dbo.MethodCoding.CodingName AS CODING, dbo.MessageClass.ClassID ";
                strSql += "FROM dbo.MessageClass ";
                strSql += "INNER JOIN dbo.MessageClassFields ON dbo.MessageClass.ClassID = dbo.MessageClassFields.ClassID ";
                // Inner joins drop any field whose class or coding has no match.
                strSql += "INNER JOIN dbo.MethodCoding ON dbo.MessageClassFields.CodingID = dbo.MethodCoding.CodingID";

                cmd.CommandText = strSql;
                da.SelectCommand = cmd;
                da.Fill(dtMSMessages);


                SqlDataReader sr = null;

                // For each field, the distinct mask lengths of its class are queried, but only the
                // first row returned is examined because of the break. If that length is 56,
                // StartBit drops by 56; for example, 88 becomes 32. Any other length, or no masks
                // at all, leaves StartBit unchanged. The change is made to dtMSMessages only, not
                // to the source database.
                foreach (DataRow dtrow in dtMSMessages.Rows)
                {
                    cmd.CommandText = "SELECT ClassId, length FROM dbo.binMask WHERE ClassId = @classId GROUP BY ClassId, length";
                    cmd.Parameters.Clear();
                    cmd.Parameters.AddWithValue("@classId", dtrow["ClassId"]);
                    // The reader is closed at the end of each pass because another ExecuteReader
                    // on the same connection would fail while it is open.
                    sr = cmd.ExecuteReader();

                    if (sr.HasRows == true)
                    {
                        while (sr.Read())
                        {
                            // Both casts need non-null int values; a NULL length or StartBit
                            // throws here and ends the run at the catch.
                            if ((int)sr["length"] == 56)
                                dtrow["StartBit"] = (int)dtrow["StartBit"] - 56;

                            break;
                        }
                    }

                    sr.Close();
                }

                cmd.Parameters.Clear();

                // CreateDataBase shows its own message box on failure, so this returns without a
                // second one.
                if (!CreateDataBase()) return;

                // MasterData exists at this point because CreateDataBase just made it. The support
                // tables must be created before they are populated, or those inserts fail.
                PopulateCeTables();
                CreateCeSupportTables();
                PopulateCeSupportTables();
            }
            catch (Exception e)
            {
                MessageBox.Show("The process has finished with error." + "\n" + e.Message, "Preparing Tables",
                    MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            finally
            {
                conn.Close();
            }
        }

        public static bool CreateCSVFiles()
        {
            bool retVal = false;

            // Both CSV files go into the Messages folder under the startup path; that folder must
            // already exist or the StreamWriter constructor throws.
            string CQCeMaskFile = Application.StartupPath + "\\Messages\\MSCeMasks.csv";
            string CQCeMsgFile = Application.StartupPath + "\\Messages\\MSCeMessages.csv";
            
            if (File.Exists(CQCeMaskFile))
            {
                File.Delete(CQCeMaskFile);
            }

            if (File.Exists(CQCeMsgFile))
            {
                File.Delete(CQCeMsgFile);
            }

            // Opens the compact file PrepareTables built. Without it, or without the MSMasks
            // table, Fill throws, and nothing here catches the exception.
            String connstr = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeConnection cn = new SqlCeConnection(connstr);

            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = cn;

            string strSql = string.Empty;

            // build csv file for CQ.Masks
            strSql = "SELECT * FROM MSMasks ORDER BY STRENGTH DESC";
            cmd.CommandText = strSql;

            DataTable dt = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmd;
            
            StreamWriter sw = new StreamWriter(CQCeMaskFile);
            cn.Open();

            // The connection was opened explicitly, so Fill leaves it open for the second query
            // below.
            da.Fill(dt);

            string csvRow = "SQUITTER,SQUITTERMP,TYPE,REGISTERNUMBER,MASK, PATTERN";
            sw.WriteLine(csvRow);

            foreach(DataRow dtRow in dt.Rows)
            {
                // Commas inside text values become semicolons so a value cannot split into extra
                // columns; no quoting is used.
                csvRow = dtRow["SQUITTER"].ToString().Replace(",", ";") + ",";
                csvRow += dtRow["SQUITTERMP"].ToString().Replace(",", ";") + ",";
                csvRow += dtRow["TYPE"].ToString() + ",";
                // The register is written as R followed by at least two uppercase hex digits, and
                // a NULL register becomes R00. For example, 10 becomes "A", then "0A", then "R0A".
                // A value of 300 gives "R12C" because PadLeft never truncates.
                if(dtRow["REGISTERNUMBER"] == DBNull.Value)
                    csvRow += "R00,";
                else
                    csvRow += "R" + Convert.ToInt32(dtRow["REGISTERNUMBER"]).ToString("X").PadLeft(2,'0') + ",";

                // Hex text becomes binary digits behind an M or P prefix; for example, mask "3F"
                // is written as M00111111.
                csvRow += "M" + HexStringToBinaryString(dtRow["MASK"].ToString()) + ",";
                csvRow += "P" + HexStringToBinaryString(dtRow["PATTERN"].ToString());

                sw.WriteLine(csvRow);
            }

            sw.Close();

            // build csv file for CQ.messages
            strSql = "SELECT * FROM MSMessages";
            cmd.CommandText = strSql;
            
            // The same adapter and command are reused with the new query text over the still-open
            // connection.
            sw = new StreamWriter(CQCeMsgFile);

            dt = new DataTable();
            da.Fill(dt);

            csvRow = "SQUITTER,COLNAME,STARTBIT,MAXBITS,FORMAT,LSB,UNIT,NOTE,LOW,HIGH,PRECISION,CODING";
            sw.WriteLine(csvRow);

            foreach (DataRow dtRow in dt.Rows)
            {
                csvRow = dtRow["SQUITTER"].ToString().Replace(",", ";") + ",";
                csvRow += dtRow["COLNAME"].ToString().Replace(",", ";") + ",";
                csvRow += dtRow["STARTBIT"].ToString() + ",";
                csvRow += dtRow["MAXBITS"].ToString() + ",";
                csvRow += dtRow["FORMAT"].ToString() + ",";
                csvRow += dtRow["LSB"].ToString() + ",";
                csvRow += dtRow["UNIT"].ToString() + ",";
                // Only the free-text columns get the semicolon substitution; numbers, FORMAT and
                // UNIT are written as their ToString output.
                csvRow += dtRow["NOTE"].ToString().Replace(",", ";") + ",";
                csvRow += dtRow["LOW"].ToString() + ",";
                csvRow += dtRow["HIGH"].ToString() + ",";
                csvRow += dtRow["PRECISION"].ToString() + ",";
                csvRow += dtRow["CODING"].ToString().Replace(",", ";") + ",";

                sw.WriteLine(csvRow);
            }

            sw.Close();

            cn.Close();

            return retVal;
        }

        /// <summary>
        /// Each hex digit expands to exactly four bits, so the output is four times the length of
        /// the trimmed input. For example, "A5" becomes "1010" plus "0101", giving "10100101".
        /// Empty or all-space input returns an empty string. A non-hex character makes
        /// Convert.ToInt32 throw FormatException, and null input throws at Trim.
        /// </summary>
        public static string HexStringToBinaryString(string Data)
        {
            // trim down the extra space from the hex number
            string myHexNumber = Data.Trim();
            
            // convert the hex string to the array of chars
            char[] hexChars = myHexNumber.ToCharArray();
            
            // string variable to hold binary output
            string output = string.Empty;

            foreach (char c in hexChars)
            {
                // convert the hex number (base 16) to binary (base 2)
                output += Convert.ToString(Convert.ToInt32("0x" + c, 16), 2).PadLeft(4, '0');
            }

            return output;
        }

        /// <summary>
        /// Reads the smallest and largest SquitterId from the whole view, without the 500 limit
        /// PrepareTables uses. MIN and MAX over no rows return NULL, which arrives as DBNull, so
        /// the fields then keep their previous values.
        /// </summary>
        private static void getMaxMinSquitterId()
        {
            SqlConnection conn = new SqlConnection(ConnectionString);
            SqlCommand cmd = new SqlCommand();
            string strSql = string.Empty;
            
            conn.Open();
            
            cmd.Connection = conn;

            strSql = "SELECT MIN(SquitterId) FROM receiverView";
            cmd.CommandText = strSql;
            object obj = cmd.ExecuteScalar();
            if (obj != null && obj != DBNull.Value)
                minId = (int)obj;

            strSql = "SELECT MAX(SquitterId) FROM receiverView";
            cmd.CommandText = strSql;
            obj = cmd.ExecuteScalar();
            if (obj != null && obj != DBNull.Value)
                maxId = (int)obj;

            conn.Close();
        }

        /// <summary>
        /// Returns true only when the file was made and MasterData was created in it. Errors while
        /// opening or running the DDL are shown in a message box here.
        /// </summary>
        private static bool CreateDataBase()
        {
            bool retVal = false;

            // SqlCeEngine.CreateDatabase throws if the file already exists, so any previous file
            // is removed first. A locked file makes Delete throw, and that exception goes to the
            // caller's catch because it is outside this try.
            if (File.Exists(databaseFile))
                File.Delete(databaseFile);

            String connstr = "Data Source = " + databaseFile + ";Max Database Size = 2047;";

            // Engine errors are also outside the try, so they reach PrepareTables' catch rather
            // than this method's message box.
            SqlCeEngine en = new SqlCeEngine(connstr);
            en.CreateDatabase();
            en.Dispose();

            SqlCeConnection cn = null;
            
            try
            {
                cn = new SqlCeConnection(connstr);
                cn.Open();
                
                SqlCeCommand cmd = cn.CreateCommand();

                // Only MasterData is created here; CreateCeSupportTables adds the other tables
                // later on the same file.
                cmd.CommandText = getMasterTableDefinition("Master");
                cmd.ExecuteNonQuery();

                retVal = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Process finished with error.\n" + ex.Message, "Error");
            }
            finally
            {
                cn.Close();
            }

            return retVal;
        }

        /// <summary>
        /// Any name other than "Master" returns the DetailsData definition.
        /// </summary>
        private static string getMasterTableDefinition(string TableName)
        {
            string strSql = string.Empty;
            if (TableName == "Master")
            {
                strSql = "CREATE TABLE [MasterData](";
                // ID is an identity column, so the inserts in PopulateCeTables leave it out.
                strSql += "[ID] int IDENTITY(1,1) PRIMARY KEY, ";
                strSql += "[SquitterID] int NOT NULL CONSTRAINT SqtUnique UNIQUE, ";
                strSql += "[typeName] nvarchar(50), ";
                strSql += "[MaskName] nvarchar(100), ";
                strSql += "[AA] nvarchar(50), ";
                strSql += "[Ant] nvarchar(50), ";
                strSql += "[Data] nvarchar(100), ";
                strSql += "[timeStamp] nvarchar(50), ";
                strSql += "[bckgrd] int, ";
                strSql += "[size] int, ";
                strSql += "[ClassTypeId] int";
                strSql += ")";
            }
            else
            {
                strSql = "CREATE TABLE [DetailsData](";
                strSql += "[ID] int IDENTITY(1,1) PRIMARY KEY, ";
                strSql += "[SquitterID] int NOT NULL, ";
                strSql += "[fieldId] int, ";
                strSql += "[Name] nvarchar(100), ";
                strSql += "[decodedValue] nvarchar(50), ";
                strSql += "[Unit] nvarchar(50), ";
                strSql += "[StartBit] int, ";
                strSql += "[MaxBits] int, ";
                strSql += "[Format] nvarchar(50), ";
                strSql += "[LSB] float, ";
                strSql += "[Note] nvarchar(200), ";
                strSql += "[Low] float, ";
                strSql += "[High] float, ";
                strSql += "[Precision] int";
                strSql += ")";
            }
            return strSql;
        }

        /// <summary>
        /// Creates seven tables over one connection. Each CREATE TABLE throws if the table already
        /// exists, which is why this must run only on the file CreateDataBase has just recreated.
        /// </summary>
        private static void CreateCeSupportTables()
        {
            String connstr = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeConnection cn = new SqlCeConnection(connstr);

            SqlCeCommand cmd = new SqlCeCommand();
            cmd.Connection = cn;

            string strSql = string.Empty;

            // CREATE MESSAGECLASS TABLE
            strSql = "CREATE TABLE [MessageClass](";
            strSql += "[ClassID] [int] PRIMARY KEY, ";
            strSql += "[ClassName] [nvarchar](100)";
            strSql += ")";
            cn.Open();
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();


            // CREATE MESSAGECLASSFIELDS TABLE
            strSql = "CREATE TABLE [MessageClassFields]( ";
            strSql += "[FieldID] [int] PRIMARY KEY, ";
            strSql += "[ClassID] [int] NULL, ";
            strSql += "[Name] [nvarchar](100) NULL, ";
            strSql += "[StartBit] [int] NULL, ";
            strSql += "[MaxBits] [int] NULL, ";
            strSql += "[Format] [nchar](10) NULL, ";
            strSql += "[LSB] [float] NULL, ";
            strSql += "[Unit] [nchar](10) NULL, ";
            strSql += "[Note] [nvarchar](200) NULL, ";
            strSql += "[Low] [float] NULL, ";
            strSql += "[High] [float] NULL, ";
            strSql += "[Precision] [int] NULL, ";
            strSql += "[CodingID] [int] NULL, ";
            strSql += "[editable] [bit] NULL, ";
            strSql += "[visible] [bit] NULL, ";
            strSql += "[IncludeInvalid] [bit] NOT NULL DEFAULT ((0)) ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();

            // CREATE METHODCODING TABLE
            strSql = "CREATE TABLE [MethodCoding]( ";
            strSql += "[CodingID] [int] PRIMARY KEY, ";
            strSql += "[CodingName] [nvarchar](50) NULL ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();

            // CREATE CLASSTYPE TABLE
            strSql = "CREATE TABLE [ClassType]( ";
            strSql += "[ClassTypeID] [int] PRIMARY KEY, ";
            strSql += "[ClassTypeName] [nvarchar](100) NULL, ";
            strSql += "[fifoId] [int] NULL, ";
            strSql += "[size] [int] NULL ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();


            // CREATE BINMASK TABLE
            strSql = "CREATE TABLE [binMask]( ";
            strSql += "[maskId] [int] PRIMARY KEY, ";
            strSql += "[type] [int] NULL, ";
            strSql += "[mask] [binary](14) NULL, ";
            strSql += "[pattern] [binary](14) NULL, ";
            strSql += "[strength] [int] NULL, ";
            strSql += "[length] [int] NULL, ";
            strSql += "[ClassId] [int] NULL, ";
            strSql += "[MaskName] [nvarchar](100) NULL, ";
            strSql += "[trap] [bit] NULL DEFAULT ((1)), ";
            strSql += "[hilite] [bit] NULL DEFAULT ((0)), ";
            strSql += "[fifoId] [int] NULL, ";
            strSql += "[defaulttplffs] [int] DEFAULT ((0)), ";
            strSql += "[registernumber] [int] NULL, ";
            strSql += "[filterGroup] [int] NULL, ";
            strSql += "[mask1] [nvarchar](100) NULL, ";
            strSql += "[pattern1] [nvarchar](100) NULL ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();

            // CREATE MSMASKS TABLE
            strSql = "CREATE TABLE [MSMasks]( ";
            strSql += "[SQUITTER] [nvarchar](200) NULL, ";
            strSql += "[SQUITTERMP] [nvarchar](200)  NULL, ";
            strSql += "[TYPE] [int] NULL, ";
            strSql += "[REGISTERNUMBER] [int] NULL, ";
            strSql += "[MASK] [nvarchar](200) NULL, ";
            strSql += "[PATTERN] [nvarchar](200) NULL, ";
            strSql += "[STRENGTH] [int] NULL ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();

            // CREATE MSMESSAGES TABLE
            strSql = "CREATE TABLE [MSMessages]( ";
            strSql += "[SQUITTER] [nvarchar](200) NULL, ";
            strSql += "[COLNAME] [nvarchar](200)  NULL, ";
            strSql += "[STARTBIT] [int] NULL, ";
            strSql += "[MAXBITS] [int] NULL, ";
            strSql += "[FORMAT] [nvarchar](100) NULL, ";
            strSql += "[LSB] [float] NULL, ";
            // nchar(10) is fixed length: a shorter unit is stored padded with spaces, and one
            // longer than ten characters cannot be inserted.
            strSql += "[UNIT] [nchar](10) NULL, ";
            strSql += "[NOTE] [nvarchar](200) NULL, ";
            strSql += "[LOW] [float] NULL, ";
            strSql += "[HIGH] [float] NULL, ";
            strSql += "[PRECISION] [int] NULL, ";
            strSql += "[CODING] [nvarchar](100) NULL ";
            strSql += ")";
            cmd.CommandText = strSql;
            cmd.ExecuteNonQuery();

            cn.Close();
        }

        /// <summary>
        /// Inserts one row per DataTable row over a single open connection, rebuilding the
        /// parameters each time. Text columns are passed through ToString, so a DBNull becomes an
        /// empty string. Numeric columns are passed as objects, so DBNull stays NULL.
        /// </summary>
        private static void PopulateCeTables()
        {
            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + databaseFile + ";;Max Database Size = 2047;";
            SqlCeCommand com = new SqlCeCommand();
            com.Connection = con;

            string strSql = string.Empty;

            con.Open();

            // Master table
            foreach (DataRow dtrow in dtMaster.Rows)
            {
                strSql = "INSERT INTO MasterData (";
                strSql += "SquitterID, typeName, MaskName, AA, Ant, Data, timeStamp, bckgrd, size, ClassTypeId";
                strSql += ") ";
                strSql += "VALUES (";
                strSql += "@sqtId, @typeName, @maskName, @aa, @ant, @data, @timeStamp, @bckgrd, @size, @classTypeId";
                strSql += ")";

                com.Parameters.Clear();
                // SquitterID is NOT NULL and UNIQUE in MasterData, so a null or repeated value
                // makes this row's insert throw, and that ends the run.
                com.Parameters.AddWithValue("@sqtId", dtrow["SquitterID"]);
                com.Parameters.AddWithValue("@typeName", dtrow["typeName"].ToString());
                com.Parameters.AddWithValue("@maskName", dtrow["MaskName"].ToString());
                com.Parameters.AddWithValue("@aa", dtrow["AA"].ToString());
                com.Parameters.AddWithValue("@ant", dtrow["Ant"].ToString());
                com.Parameters.AddWithValue("@data", dtrow["Data"].ToString());
                com.Parameters.AddWithValue("@timeStamp", dtrow["timeStamp"].ToString());
                com.Parameters.AddWithValue("@bckgrd", dtrow["bckgrd"]);
                com.Parameters.AddWithValue("@size", dtrow["size"]);
                com.Parameters.AddWithValue("@classTypeId", dtrow["ClassTypeId"]);

                com.CommandText = strSql;
                com.ExecuteNonQuery();
            }

            // Details table
            foreach (DataRow dtrow in dtDetails.Rows)
            {
                strSql = "INSERT INTO DetailsData (";
                strSql += "SquitterID, fieldId, Name, decodedValue, Unit, StartBit, MaxBits, Format, LSB, Note, Low, High, Precision ";
                strSql += ") ";
                strSql += "VALUES (";
                strSql += "@sqtId, @fieldId, @name, @decodedValue, @unit, @startBit, @maxBits, @format, @lsb, @note, @low, @high, @precision";
                strSql += ")";

                com.Parameters.Clear();
                com.Parameters.AddWithValue("@sqtId", dtrow["SquitterID"]);
                com.Parameters.AddWithValue("@fieldId", dtrow["fieldId"]);
                com.Parameters.AddWithValue("@name", dtrow["Name"].ToString());
                com.Parameters.AddWithValue("@decodedValue", dtrow["decodedValue"].ToString());
                com.Parameters.AddWithValue("@unit", dtrow["Unit"].ToString());
                com.Parameters.AddWithValue("@startBit", dtrow["StartBit"]);
                com.Parameters.AddWithValue("@maxBits", dtrow["MaxBits"]);
                com.Parameters.AddWithValue("@format", dtrow["Format"].ToString());
                com.Parameters.AddWithValue("@lsb", dtrow["LSB"]);
                com.Parameters.AddWithValue("@note", dtrow["Note"].ToString());
                com.Parameters.AddWithValue("@low", dtrow["Low"]);
                com.Parameters.AddWithValue("@high", dtrow["High"]);
                com.Parameters.AddWithValue("@precision", dtrow["Precision"]);

                com.CommandText = strSql;
                com.ExecuteNonQuery();
            }

            con.Close();
        }

        /// <summary>
        /// Uses typed, sized parameters so the CE provider sends each value with the declared
        /// column types of MSMasks and MSMessages.
        /// </summary>
        private static void PopulateCeSupportTables()
        {
            SqlCeConnection con = new SqlCeConnection();
            con.ConnectionString = "Data Source = " + databaseFile + ";;Max Database Size = 2047;";
            SqlCeCommand com = new SqlCeCommand();
            com.Connection = con;

            string strSql = string.Empty;

            con.Open();

            // MSMasks Table
            foreach (DataRow dtrow in dtMSMasks.Rows)
            {
                strSql = "INSERT INTO MSMasks (";
                strSql += "SQUITTER,SQUITTERMP,TYPE, REGISTERNUMBER, MASK, PATTERN, STRENGTH) VALUES (";
                strSql += "@sqt, @sqtmp, @type, @reg, @msk, @patt, @strength)";

                com.Parameters.Clear();
                com.Parameters.Add("@sqt", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["SQUITTER"].ToString();
                com.Parameters.Add("@sqtmp", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["SQUITTERMP"].ToString();
                com.Parameters.Add("@type", System.Data.SqlDbType.Int).Value = dtrow["TYPE"];
                // A NULL register number is passed through as NULL, which CreateCSVFiles later
                // writes as R00.
                com.Parameters.Add("@reg", System.Data.SqlDbType.Int).Value = dtrow["REGISTERNUMBER"];
                // MASK and PATTERN are passed as objects, so a NULL from the server function stays
                // NULL instead of becoming an empty string.
                com.Parameters.Add("@msk", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["MASK"];
                com.Parameters.Add("@patt", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["PATTERN"];
                com.Parameters.Add("@strength", System.Data.SqlDbType.Int).Value = dtrow["STRENGTH"];
                


                com.CommandText = strSql;
                com.ExecuteNonQuery();
                
            }


            foreach (DataRow dtrow in dtMSMessages.Rows)
            {
                strSql = "INSERT INTO MSMessages (";
                strSql += "SQUITTER, COLNAME, STARTBIT, MAXBITS, FORMAT, LSB, UNIT, NOTE, LOW, HIGH, PRECISION, CODING) VALUES (";
                strSql += "@sqt, @colname, @sbit, @mbits, @fmt, @lsb, @unit, @note, @low, @high, @prec, @coding)";

                com.Parameters.Clear();
                com.Parameters.Add("@sqt", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["SQUITTER"].ToString();
                com.Parameters.Add("@colname", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["COLNAME"].ToString();
                com.Parameters.Add("@sbit", System.Data.SqlDbType.Int).Value = dtrow["STARTBIT"];
                com.Parameters.Add("@mbits", System.Data.SqlDbType.Int).Value = dtrow["MAXBITS"];
                com.Parameters.Add("@fmt", System.Data.SqlDbType.NVarChar, 100).Value = dtrow["FORMAT"].ToString();
                com.Parameters.Add("@lsb", System.Data.SqlDbType.Float).Value = dtrow["LSB"];
                com.Parameters.Add("@unit", System.Data.SqlDbType.NChar, 10).Value = dtrow["UNIT"].ToString();
                // Unlike the other text parameters, NOTE is passed without ToString, so a NULL
                // note is stored as NULL. When it is read back for the CSV, DBNull.ToString gives
                // an empty string.
                com.Parameters.Add("@note", System.Data.SqlDbType.NVarChar, 200).Value = dtrow["NOTE"];
                com.Parameters.Add("@low", System.Data.SqlDbType.Float).Value = dtrow["LOW"];
                com.Parameters.Add("@high", System.Data.SqlDbType.Float).Value = dtrow["HIGH"];
                com.Parameters.Add("@prec", System.Data.SqlDbType.Int).Value = dtrow["PRECISION"];
                com.Parameters.Add("@coding", System.Data.SqlDbType.NVarChar, 100).Value = dtrow["CODING"].ToString();
                
                com.CommandText = strSql;
                com.ExecuteNonQuery();
            }
            con.Close();
        }


        /// <summary>
        /// Returns the whole text of Createrpt_detailsTable.sql from the startup folder; the
        /// StreamReader constructor throws FileNotFoundException if that file is absent.
        /// </summary>
        private static string getDetailstableScript()
        {
            string strQuery = string.Empty;
            StreamReader rd = new StreamReader(Application.StartupPath + "\\Createrpt_detailsTable.sql");
            strQuery = rd.ReadToEnd();

            rd.Close();

            return strQuery;
        }
    }
}
