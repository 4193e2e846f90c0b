/*
 * Copies reporting data from a SQL Server source into a new SQL Server Compact file. ExportData
 * drives the run. CreateDataBase replaces the file at databaseFile and gives it a MasterData
 * table, which ExportMasterData fills page by page from the retrieveUfDfReport stored procedure.
 * Five source queries then fill static DataTables, and CreateCeSupportTables and
 * PopulateCeSupportTables turn these into matching compact tables. databaseFile and
 * ConnectionString must be set before ExportData runs, and each compact step opens the file that
 * the step before it created.
 */
using System;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Reflection.Emit;
using System.IO;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Data.SqlServerCe;

namespace ObbeLor
{
    /// <summary>
    /// All members are static, so the paths and DataTables are shared by every caller in the
    /// process. A second ExportData call works on the same tables after clearing them.
    /// </summary>
    public static class ReportingExportData
    {
        /// <summary>
        /// Pathname of the target sql server compact database file
        /// </summary>
        
        public static string databaseFile= string.Empty;
        /// <summary>
        /// connection string for accessing the source database
        /// </summary>
        public static string ConnectionString = string.Empty;

        private static DataTable dtMaster = new DataTable();
        /// <summary>
        /// Filled by ExportData from the source and read back by PopulateCeSupportTables. They keep
        /// the column names the source returns, so the write step finds values by those names.
        /// </summary>
        private static DataTable dtMSMasks = new DataTable();
        private static DataTable dtMSMessages = new DataTable();
        private static DataTable dtSessionVariables = new DataTable();
        private static DataTable dtUAT_EngRprtTbl = new DataTable();
        private static DataTable dtUAT_RptColumns = new DataTable();
        

        private static string targetFolder = string.Empty;

        /// <summary>
        /// Export all relevant data from the source database to the sql server compact database file
        /// </summary>
        public static void ExportData()
        {
            // This connection serves the five table fills and the per-row length lookups.
            // ExportMasterData opens a connection of its own.
            SqlConnection mySqlConnection = new SqlConnection(ConnectionString);
            SqlCommand mySqlCommand = new SqlCommand();
            string sCommand = string.Empty;

            //clear the data tables
            dtMSMasks.Clear();
            // Fill appends to rows already in a table, so without these clears a second run would
            // write each support row a second time.
            dtMSMessages.Clear();
            dtSessionVariables.Clear();
            dtUAT_EngRprtTbl.Clear();
            dtUAT_RptColumns.Clear();

            try
            {
                //delete and recreate the existing target database
                CreateDataBase();

                //populate the master table
                ExportMasterData();

                // One adapter and one command are reused for all five fills. Each Fill runs
                // whatever text mySqlCommand holds at that moment, so CommandText must be set
                // before every Fill.
                SqlDataAdapter da = new SqlDataAdapter();

                // Opened once so the fills and the ExecuteReader calls below share it. Fill leaves
                // an already open connection open.
                mySqlConnection.Open();

                mySqlCommand.Connection = mySqlConnection;

                /*1st*/
                #region MSMasks
                //*************************Populate MsMasks ********************

                //get the data to populate the MSMasks table
                sCommand = "SELECT dbo.MessageClass.ClassName AS SQUITTER, dbo.binMask.MaskName AS SQUITTERMP, ";
                // The join to MessageClassFields yields one copy of each mask per field of its
                // class, and drops masks whose class has no field. The GROUP BY then folds the
                // copies back into one row. For example, a mask whose class has three fields comes
                // out of the join three times and leaves the query once.
                sCommand += "dbo.binMask.type, dbo.binMask.registernumber, dbo.util_varbinToHexstr(mask, length) AS MASK, ";
                sCommand += "dbo.util_varbinToHexstr(pattern, length) AS PATTERN, dbo.binMask.strength ";
                sCommand += "FROM dbo.binMask ";
                sCommand += "INNER JOIN dbo.MessageClass ON dbo.binMask.ClassId = dbo.MessageClass.ClassID ";
                sCommand += "INNER JOIN dbo.MessageClassFields ON dbo.MessageClass.ClassID = dbo.MessageClassFields.ClassID ";
                sCommand += "GROUP BY dbo.MessageClass.ClassName, dbo.binMask.MaskName, dbo.binMask.type, dbo.binMask.registernumber, dbo.binMask.mask, ";
                sCommand += "dbo.binMask.pattern, dbo.binMask.length, dbo.binMask.strength ";
                sCommand += "ORDER BY SQUITTER";

                mySqlCommand.CommandText = sCommand;

                da.SelectCommand = mySqlCommand;

                // The write step reads these columns as TYPE, REGISTERNUMBER and STRENGTH. DataRow
                // still finds type, registernumber and strength because lookup by name falls back
                // to a case-insensitive match.
                da.Fill(dtMSMasks);

                #endregion
                /*1st*/ //end Populate MsMasks

                /*2nd*/
                #region MSMessages

                //get the data to populate the MSMessages table
                sCommand = "SELECT dbo.MessageClass.ClassName AS SQUITTER, dbo.MessageClassFields.Name AS COLNAME, ";
                // Gives one row per field of each class, with its coding name joined in. A field
                // whose CodingID has no match in MethodCoding is dropped by the inner join. The
                // class id comes out twice: CLASS_ID is written to the compact table, and ClassID
                // is read only by the length check below.
                sCommand += "dbo.MessageClassFields.ClassId AS CLASS_ID, ";
                sCommand += "dbo.MessageClassFields.StartBit, dbo.MessageClassFields.MaxBits, dbo.MessageClassFields.Format, ";
                sCommand += "dbo.MessageClassFields.LSB, dbo.MessageClassFields.Unit, dbo.MessageClassFields.Note, dbo.MessageClassFields.Low, dbo.MessageClassFields.High, dbo.MessageClassFields.Precision, ";
                sCommand += "dbo.MethodCoding.CodingName AS CODING, dbo.MessageClass.ClassID ";
                sCommand += "FROM dbo.MessageClass ";
                sCommand += "INNER JOIN dbo.MessageClassFields ON dbo.MessageClass.ClassID = dbo.MessageClassFields.ClassID ";
                sCommand += "INNER JOIN dbo.MethodCoding ON dbo.MessageClassFields.CodingID = dbo.MethodCoding.CodingID";

                mySqlCommand.CommandText = sCommand;

                da.SelectCommand = mySqlCommand;

                da.Fill(dtMSMessages);

                //Get the class of each message and evaluate then those that are 56 bits length
                //must have the startbit decremented by 56
                SqlDataReader dr = null;
                // The adjustment changes StartBit only inside dtMSMessages and reaches the compact
                // file through the later STARTBIT insert. The lookup runs once per field row, so a
                // class with ten fields is queried ten times.
                foreach (DataRow row in dtMSMessages.Rows)
                {
                    mySqlCommand.CommandText = "SELECT ClassId, length FROM dbo.binMask WHERE ClassId = @classId"
                                                + " GROUP BY ClassId, length";
                    // Cleared on each pass so the command carries exactly one @classId, the one
                    // for the current row.
                    mySqlCommand.Parameters.Clear();
                    // row["ClassId"] finds the ClassID column through the case-insensitive lookup.
                    mySqlCommand.Parameters.AddWithValue("@classId", row["ClassId"]);

                    // Runs on the same connection as the fills. Unless the connection string
                    // enables multiple active result sets, only one reader may be open, so this
                    // reader is closed before the next ExecuteReader or Fill.
                    dr= mySqlCommand.ExecuteReader();
                    if (dr.HasRows)
                    {
                        // Only the first row the reader returns is checked. The GROUP BY lists
                        // each length once per class.
                        if (dr.Read())
                        {
                            // Worked example: a field with StartBit 88 in a class whose mask
                            // length is 56 is stored with STARTBIT 32, while with length 112 it
                            // stays 88. Both casts need int values, and a null or any other type
                            // throws and ends the export.
                            if ((int)dr["length"] == 56) row["StartBit"] = (int)row["StartBit"] - 56;
                        }
                    }
                    dr.Close();
                }
                // Removes the last @classId so the queries below run with no parameters.
                mySqlCommand.Parameters.Clear();

                #endregion
                /*2nd*/ //end populate MsMessages

                /*3rd*/
                #region sessionVariables

                //get the data to populate the sessionVariables table
                sCommand = "SELECT * FROM sessionVariables";

                // SELECT * keeps the source column names. The write step reads varId, varName,
                // floatValue, intValue, strValue and datetimeValue by name, so the source table
                // must have them.
                mySqlCommand.CommandText = sCommand;

                da.SelectCommand = mySqlCommand;

                da.Fill(dtSessionVariables);

                #endregion
                /*3nd*/ //end populate sessionVariables

                /*4th*/
                #region UAT_EngRprtTbl

                //get the data to populate the UAT_EngRprtTbl table
                sCommand = "SELECT * FROM UAT_EngRprtTbl";

                // The source must supply pk, maskid, startbit, maxbits, codingid, format, name and
                // columnnum. The write step looks these up without regard to case.
                mySqlCommand.CommandText = sCommand;

                da.SelectCommand = mySqlCommand;

                da.Fill(dtUAT_EngRprtTbl);

                #endregion
                /*4nd*/ //end populate UAT_EngRprtTbl

                /*5th*/
                #region UAT_RptColumns

                //get the data to populate the UAT_RptColumns table
                sCommand = "SELECT * FROM UAT_RptColumns";

                // The source must supply columnnum, header and show for the write step.
                mySqlCommand.CommandText = sCommand;

                da.SelectCommand = mySqlCommand;

                da.Fill(dtUAT_RptColumns);

                #endregion
                /*5nd*/ //end populate UAT_RptColumns

                CreateCeSupportTables();
                // Reached only after all five fills succeed. If any query throws, the compact file
                // keeps its MasterData rows but gets no support tables.
                PopulateCeSupportTables();
            }
            catch (Exception)
            {
                // Any failure ends the export and goes on to the caller, since the compact file may
                // then hold only part of the data.
                throw;
            }
            finally
            {
                // Runs on success and on failure alike. The compact methods open and close
                // connections of their own.
                mySqlConnection.Close();
            }
        }

        /// <summary>
        /// Either returns true or throws: the catch rethrows and the setup before the try is
        /// unguarded, so no path returns false.
        /// </summary>
        private static bool ExportMasterData()
        {
            bool allOK = false;

            // Separate from ExportData's connection, with Asynchronous Processing appended to the
            // same source string.
            SqlConnection mySqlConnection = new SqlConnection(ConnectionString + "; Asynchronous Processing=true;");

            SqlCommand MyCommand = new SqlCommand("retrieveUfDfReport", mySqlConnection);

            MyCommand.CommandType = CommandType.StoredProcedure;

            SqlCeConnection ceConnection = new SqlCeConnection();
            // Uses the same file and size limit as CreateDataBase. The file must already hold the
            // MasterData table.
            ceConnection.ConnectionString = "Data Source = " + databaseFile + ";" + ";Max Database Size = 2047;";

            SqlCeCommand ceCommand = new SqlCeCommand();
            ceCommand.Connection = ceConnection;

            ceConnection.Open();


            // TableDirect opens MasterData by name without a query, and the updatable result set
            // lets records be inserted straight into it.
            ceCommand.CommandType = CommandType.TableDirect;
            ceCommand.CommandText = "MasterData";

            SqlCeResultSet rs = ceCommand.ExecuteResultSet(ResultSetOptions.Updatable | ResultSetOptions.Scrollable);

            // One record is reused for every insert. Each row overwrites every copied column, so
            // no value carries over from the previous row.
            SqlCeUpdatableRecord rec = rs.CreateRecord();
            // MasterData has 13 columns, so FieldCount is 13 and fieldCount is 11. The loop runs i
            // = 0..11 and copies reader columns 0..11 into record columns 1..12, leaving column 0,
            // the identity ID, to the engine. The procedure's first twelve columns must therefore
            // come in the table's column order.
            int fieldCount = rec.FieldCount - 2;

            try
            {
                mySqlConnection.Open();

                // The procedure is called with @lastId = 0, 1, 2 and so on, once per pass. The
                // loop ends at the first call that returns no rows, so it only stops if the
                // procedure returns an empty result at some value.
                int page = 0;
                SqlParameter param = null;
                while (true)
                {
                    // Cleared on each pass so only the current @lastId is sent.
                    MyCommand.Parameters.Clear();

                    param = new SqlParameter("@lastId", page);

                    MyCommand.Parameters.Add(param);

                    using (SqlDataReader myReader = MyCommand.ExecuteReader())
                    {
                        // break leaves the outer while, and the using block disposes the reader on
                        // the way out.
                        if(myReader.HasRows == false) break;

                        while (myReader.Read())
                        {
                            for (int i = 0; i <= fieldCount; i++)
                            {

                                // Every value is converted to text; DBNull stays a null, which the
                                // int columns take.
                                rec[i + 1] = myReader[i] is DBNull ? myReader[i] : myReader[i].ToString();

                            }

                            // The record is inserted as soon as each source row is read. No
                            // transaction is opened here, so rows from earlier pages stay in the
                            // file if a later call throws.
                            rs.Insert(rec);
                        }

                    }
                    page++;
                }

                // The result set is closed only on success. The finally block then closes both
                // connections in every case, and a failure goes on to ExportData.
                rs.Close();
                allOK = true;
            }
            catch (Exception)
            { throw; }
            finally
            {
                mySqlConnection.Close();
                ceConnection.Close();
            }

            return allOK;
        }
        /// <summary>
        /// Returns true only when the MasterData table was created. Errors from the table step are
        /// caught and give false, while errors from deleting or creating the file lie outside the
        /// try and reach the caller.
        /// </summary>
        private static bool CreateDataBase()
        {
            bool allOK = false;

            //delete the database if it exist
            if (File.Exists(databaseFile)) File.Delete(databaseFile);

            //create a connect string from the given file name
            string connectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";

            //create the database and dispose database engine
            SqlCeEngine engine = new SqlCeEngine(connectionString);

            //create the database, and dispose the database engine.
            engine.CreateDatabase();
            engine.Dispose();

            SqlCeConnection ceConnection = null;
            try
            {

                // Connect to the database 
                ceConnection = new SqlCeConnection(connectionString);
                ceConnection.Open();

                // Create the MasterData table in it
                SqlCeCommand ceCommand = ceConnection.CreateCommand(); ;

                // ExportMasterData's copy by column position depends on the column order this
                // statement sets.
                ceCommand.CommandText = getMasterTableDefinition("Master"); ;

                ceCommand.ExecuteNonQuery();

                allOK = true;
            }
            catch (Exception ex)
            {
                string jj = ex.Message;
            }
            finally
            {
                ceConnection.Close();
            }

            return allOK;
        }


        private static void PopulateCeTables()
        {
            //Reporting master data tables
            SqlCeConnection ceConnection = new SqlCeConnection();
            ceConnection.ConnectionString = "Data Source = " + databaseFile + ";" + ";Max Database Size = 2047;";

            SqlCeCommand ceCommand = new SqlCeCommand();
            ceCommand.Connection = ceConnection;
            string sCommand = string.Empty;

            ceConnection.Open();

            foreach(DataRow row in dtMaster.Rows)
            {
                sCommand = "INSERT INTO MasterData (";
                sCommand += "SquitterID, typeName, MaskName, AA, Ant, Data, timeStamp, bckgrd, size, ";
                sCommand += "ClassTypeId, defaulttplffs, ClassId";
                sCommand += ") ";
                sCommand += "VALUES (";
                sCommand += "@squitterid, @typename, @maskname, @aa, @ant, @data, @timestamp, @bckgrd, @size, ";
                sCommand += "@classtypeid, @defaulttplffs, @classid";
                sCommand += ")";

                ceCommand.Parameters.Clear();

                ceCommand.Parameters.AddWithValue("@squitterid", row["SquitterID"]);
                ceCommand.Parameters.AddWithValue("@typename", row["typeName"].ToString());
                ceCommand.Parameters.AddWithValue("@maskname", row["MaskName"].ToString());
                ceCommand.Parameters.AddWithValue("@aa", row["AA"].ToString());
                ceCommand.Parameters.AddWithValue("@ant", row["Ant"].ToString());
                ceCommand.Parameters.AddWithValue("@data", row["Data"].ToString());
                ceCommand.Parameters.AddWithValue("@timestamp", row["timeStamp"].ToString());
                ceCommand.Parameters.AddWithValue("@bckgrd", row["bckgrd"]);
                ceCommand.Parameters.AddWithValue("@size", row["size"]);
                ceCommand.Parameters.AddWithValue("@classtypeid", row["ClassTypeId"]);
                ceCommand.Parameters.AddWithValue("@defaulttplffs", row["defaulttplffs"]);
                ceCommand.Parameters.AddWithValue("@classid", row["ClassId"]);

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            ceConnection.Close();
        }

        /// <summary>
        /// Only the name Master produces a CREATE statement. Any other name returns the initial
        /// empty string unchanged.
        /// </summary>
        private static string getMasterTableDefinition(string TableName)
        {
            string sCommand = string.Empty;

            if(TableName == "Master")
            {
                sCommand = "CREATE TABLE [MasterData](";
                // IDENTITY(1,1) numbers rows 1, 2, 3 in insert order. As column 0, ID is the one
                // ExportMasterData never writes.
                sCommand += "[ID] int IDENTITY(1,1) PRIMARY KEY, ";
                // A null in the procedure's first column makes that record's insert fail.
                sCommand += "[SquitterID] int NOT NULL, ";
                sCommand += "[typeName] nvarchar(50), ";
                sCommand += "[MaskName] nvarchar(100), ";
                sCommand += "[AA] nvarchar(50), ";
                sCommand += "[Ant] nvarchar(50), ";
                sCommand += "[Data] nvarchar(1500), ";
                sCommand += "[timeStamp] nvarchar(50), ";
                // These int columns receive text from ExportMasterData, so the source values must
                // be text that converts to a number, or null.
                sCommand += "[bckgrd] int, ";
                sCommand += "[size] int, ";
                sCommand += "[ClassTypeId] int, ";
                sCommand += "[defaulttplffs] int, ";
                sCommand += "[ClassId] int";
                sCommand += ")";


            }
            
            return sCommand;
        }


        /// <summary>
        /// Must run after CreateDataBase, on a file that does not yet hold these tables. A second
        /// call on the same file fails at the first CREATE TABLE.
        /// </summary>
        private static void CreateCeSupportTables()
        {
            string connectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeConnection ceConnection = new SqlCeConnection(connectionString);

            SqlCeCommand ceCommand = new SqlCeCommand();
            ceCommand.Connection = ceConnection;
            string sCommand = string.Empty;

            ceConnection.Open();

            // The columns mirror the MSMasks query result. Every insert names its columns, so only
            // the names and types matter, not their order.
            sCommand =          "CREATE TABLE [MSMasks]( ";
            sCommand = sCommand + "[SQUITTER] [nvarchar](200) NULL, ";
            sCommand = sCommand + "[SQUITTERMP] [nvarchar](200)  NULL, ";
            sCommand = sCommand + "[TYPE] [int] NULL, ";
            sCommand = sCommand + "[REGISTERNUMBER] [int] NULL, ";
            sCommand = sCommand + "[MASK] [nvarchar](200) NULL, ";
            sCommand = sCommand + "[PATTERN] [nvarchar](200) NULL, ";
            sCommand = sCommand + "[STRENGTH] [int] NULL ";
            sCommand = sCommand + ")";

            ceCommand.CommandText = sCommand;
            ceCommand.ExecuteNonQuery();

            // CLASS_ID is kept, but the extra ClassID from the query has no column here. UNIT is a
            // fixed-length nchar(10), so shorter units are padded with spaces.
            sCommand =          "CREATE TABLE [MSMessages]( ";
            sCommand = sCommand + "[SQUITTER] [nvarchar](200) NULL, ";
            sCommand = sCommand + "[COLNAME] [nvarchar](200)  NULL, ";
            sCommand = sCommand + "[CLASS_ID] [int] NULL, ";
            sCommand = sCommand + "[STARTBIT] [int] NULL, ";
            sCommand = sCommand + "[MAXBITS] [int] NULL, ";
            sCommand = sCommand + "[FORMAT] [nvarchar](100) NULL, ";
            sCommand = sCommand + "[LSB] [float] NULL, ";
            sCommand = sCommand + "[UNIT] [nchar](10) NULL, ";
            sCommand = sCommand + "[NOTE] [nvarchar](200) NULL, ";
            sCommand = sCommand + "[LOW] [float] NULL, ";
            sCommand = sCommand + "[HIGH] [float] NULL, ";
            sCommand = sCommand + "[PRECISION] [int] NULL, ";
            sCommand = sCommand + "[CODING] [nvarchar](100) NULL ";
            sCommand = sCommand + ")";

            ceCommand.CommandText = sCommand;
            ceCommand.ExecuteNonQuery();

            
            // No insert parameter matches binValue, so it stays null in every row. dateTimeValue
            // is text and is filled from the source value's ToString.
            sCommand = "CREATE TABLE [sessionVariables]( ";
            sCommand = sCommand + "[varID] [int], ";
            sCommand = sCommand + "[varName] [nvarchar](100)  NULL, ";
            sCommand = sCommand + "[floatValue] [float] NULL, ";
            sCommand = sCommand + "[intValue] [bigint] NULL, ";
            sCommand = sCommand + "[strValue] [nvarchar](100) NULL, ";
            sCommand = sCommand + "[binValue] [binary] NULL, ";
            sCommand = sCommand + "dateTimeValue [nvarchar] (100) NULL ";
            sCommand = sCommand + ")";

            ceCommand.CommandText = sCommand;
            ceCommand.ExecuteNonQuery();

            sCommand = "CREATE TABLE [UAT_EngRprtTbl]( ";
            // pk is NOT NULL but is neither a key nor an identity, so source values are copied
            // exactly as they are.
            sCommand = sCommand + "[pk] [int] NOT NULL, ";
            sCommand = sCommand + "[MaskId] [int] NULL, ";
            sCommand = sCommand + "[startBit] [int] NULL, ";
            sCommand = sCommand + "[maxBits] [int] NULL, ";
            sCommand = sCommand + "[codingId] [int] NULL, ";
            sCommand = sCommand + "[FORMAT] [nvarchar](100) NULL, ";
            sCommand = sCommand + "[name] [nvarchar](100) NULL, ";
            sCommand = sCommand + "[ColumnNum] int NULL ";
            sCommand = sCommand + ")";
            ceCommand.CommandText = sCommand;
            ceCommand.ExecuteNonQuery();

            sCommand = "CREATE TABLE [UAT_RptColumns]( ";
            sCommand = sCommand + "[ColumnNum] [int] NOT NULL, ";
            sCommand = sCommand + "[Header] [nvarchar](100) NULL, ";
            sCommand = sCommand + "[Show] [int] NULL ";
            sCommand = sCommand + ")";
            ceCommand.CommandText = sCommand;
            ceCommand.ExecuteNonQuery();
            
            ceConnection.Close();
        }

        /// <summary>
        /// Writes the five DataTables one INSERT per row, over one connection and one reused
        /// command, table by table. Each insert stands alone, so a failing row stops the method and
        /// leaves the rows already written in place.
        /// </summary>
        private static void PopulateCeSupportTables()
        {
            //Reporting master support tables
            SqlCeConnection ceConnection = new SqlCeConnection();
            ceConnection.ConnectionString = "Data Source = " + databaseFile + ";" + ";Max Database Size = 2047;";

            SqlCeCommand ceCommand = new SqlCeCommand();
            ceCommand.Connection = ceConnection;
            string sCommand = string.Empty;

            ceConnection.Open();

            foreach (DataRow row in dtMSMasks.Rows)
            {
                
                sCommand = "INSERT INTO MSMasks (";
                sCommand +=			"SQUITTER, SQUITTERMP,TYPE, REGISTERNUMBER, MASK, PATTERN, STRENGTH) VALUES (";
                sCommand +=			"@sqt, @sqtmp, @type, @reg, @msk, @patt, @strength)";

                // Cleared for each row because the same parameter names are added again for every
                // row.
                ceCommand.Parameters.Clear();

                // Values passed through ToString turn DBNull into an empty string, while values
                // passed as they are keep DBNull and store NULL. So a null SQUITTER becomes an
                // empty string, but a null TYPE stays NULL.
                ceCommand.Parameters.Add("@sqt",System.Data.SqlDbType.NVarChar,200).Value = row["SQUITTER"].ToString();
                ceCommand.Parameters.Add("@sqtmp",System.Data.SqlDbType.NVarChar,200).Value = row["SQUITTERMP"].ToString();
                ceCommand.Parameters.Add("@type",System.Data.SqlDbType.Int).Value = row["TYPE"];
                ceCommand.Parameters.Add("@reg",System.Data.SqlDbType.Int).Value = row["REGISTERNUMBER"];
                ceCommand.Parameters.Add("@msk",System.Data.SqlDbType.NVarChar,200).Value = row["MASK"];
                ceCommand.Parameters.Add("@patt",System.Data.SqlDbType.NVarChar,200).Value = row["PATTERN"];
                ceCommand.Parameters.Add("@strength",System.Data.SqlDbType.Int).Value = row["STRENGTH"];

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            foreach (DataRow row in dtMSMessages.Rows)
            {

                sCommand = "INSERT INTO MSMessages (";
                sCommand += "SQUITTER, COLNAME, CLASS_ID, STARTBIT, MAXBITS, FORMAT, LSB, UNIT, NOTE, LOW, HIGH, PRECISION, CODING) VALUES (";
                sCommand += "@sqt, @colname, @classid, @sbit, @mbits, @fmt, @lsb, @unit, @note, @low, @high, @prec, @coding)";

                ceCommand.Parameters.Clear();

                ceCommand.Parameters.Add("@sqt", System.Data.SqlDbType.NVarChar, 200).Value = row["SQUITTER"].ToString();
                ceCommand.Parameters.Add("@colname", System.Data.SqlDbType.NVarChar, 200).Value = row["COLNAME"].ToString();
                // CLASS_ID is handed over as text against an Int parameter, so its text must
                // convert back to an int.
                ceCommand.Parameters.Add("@classid", System.Data.SqlDbType.Int).Value = row["CLASS_ID"].ToString();
                // STARTBIT carries the value that ExportData already lowered by 56 for 56-bit
                // classes.
                ceCommand.Parameters.Add("@sbit",System.Data.SqlDbType.Int).Value = row["STARTBIT"];
                ceCommand.Parameters.Add("@mbits",System.Data.SqlDbType.Int).Value = row["MAXBITS"];
                ceCommand.Parameters.Add("@fmt",System.Data.SqlDbType.NVarChar,100).Value = row["FORMAT"].ToString();
                ceCommand.Parameters.Add("@lsb",System.Data.SqlDbType.Float).Value = row["LSB"];
                // A null UNIT becomes an empty string, which the nchar(10) column stores padded
                // with spaces.
                ceCommand.Parameters.Add("@unit",System.Data.SqlDbType.NChar,10).Value = row["UNIT"].ToString();
                ceCommand.Parameters.Add("@note", System.Data.SqlDbType.NVarChar, 200).Value = row["NOTE"];
                ceCommand.Parameters.Add("@low",System.Data.SqlDbType.Float).Value = row["LOW"];
                ceCommand.Parameters.Add("@high",System.Data.SqlDbType.Float).Value = row["HIGH"];
                ceCommand.Parameters.Add("@prec", System.Data.SqlDbType.Int).Value = row["PRECISION"];
                ceCommand.Parameters.Add("@coding", System.Data.SqlDbType.NVarChar, 100).Value = row["CODING"].ToString();

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            foreach (DataRow row in dtSessionVariables.Rows)
            {

                sCommand = "INSERT INTO sessionVariables (";
                sCommand += "varID, varName, floatValue, intValue, strValue, dateTimeValue) VALUES (";
                sCommand += "@varid, @varname, @floatvalue, @intvalue, @strvalue, @datetimevalue)";

                ceCommand.Parameters.Clear();

                ceCommand.Parameters.Add("@varid", System.Data.SqlDbType.Int).Value = row["varId"].ToString();
                ceCommand.Parameters.Add("@varname", System.Data.SqlDbType.NVarChar, 100).Value = row["varName"].ToString();
                ceCommand.Parameters.Add("@floatvalue", System.Data.SqlDbType.Float).Value = row["floatValue"];
                ceCommand.Parameters.Add("@intvalue", System.Data.SqlDbType.BigInt).Value = row["intValue"];
                ceCommand.Parameters.Add("@strvalue", System.Data.SqlDbType.NVarChar, 100).Value = row["strValue"].ToString();
                // dateTimeValue is text in the compact table. If the source column is a date, it
                // is stored in whatever form its ToString gives under the current culture, and a
                // null becomes an empty string rather than NULL.
                ceCommand.Parameters.Add("@datetimevalue", System.Data.SqlDbType.NVarChar, 100).Value = row["datetimeValue"].ToString();

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            foreach (DataRow row in dtUAT_EngRprtTbl.Rows)
            {

                sCommand = "INSERT INTO UAT_EngRprtTbl (";
                sCommand += "pk, MaskId, startBit, maxBits, codingId, Format, name, ColumnNum) VALUES (";
                sCommand += "@pk, @maskid, @startbit, @maxbits, @codingid, @format, @name, @columnnum)";

                ceCommand.Parameters.Clear();

                // Like CLASS_ID, pk is passed as text against an Int parameter.
                ceCommand.Parameters.Add("@pk", System.Data.SqlDbType.Int).Value = row["pk"].ToString();
                ceCommand.Parameters.Add("@maskid", System.Data.SqlDbType.Int).Value = row["maskid"];
                ceCommand.Parameters.Add("@startbit", System.Data.SqlDbType.Int).Value = row["startbit"];
                ceCommand.Parameters.Add("@maxbits", System.Data.SqlDbType.Int).Value = row["maxbits"];
                ceCommand.Parameters.Add("@codingid", System.Data.SqlDbType.Int).Value = row["codingid"];
                ceCommand.Parameters.Add("@format", System.Data.SqlDbType.NVarChar, 100).Value = row["format"].ToString();
                ceCommand.Parameters.Add("@name", System.Data.SqlDbType.NVarChar, 100).Value = row["name"].ToString();
                ceCommand.Parameters.Add("@columnnum", System.Data.SqlDbType.Int).Value = row["columnnum"];

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            foreach (DataRow row in dtUAT_RptColumns.Rows)
            {

                sCommand = "INSERT INTO UAT_RptColumns (";
                sCommand += "ColumnNum, Header, Show) VALUES (";
                sCommand += "@columnnum, @header, @show)";

                ceCommand.Parameters.Clear();

                ceCommand.Parameters.Add("@columnnum", System.Data.SqlDbType.Int).Value = row["columnnum"].ToString();
                ceCommand.Parameters.Add("@header", System.Data.SqlDbType.NVarChar, 100).Value = row["header"].ToString();
                // show is passed as it is, so a null stays NULL, while columnnum and header above
                // go through ToString.
                ceCommand.Parameters.Add("@show",System.Data.SqlDbType.Int).Value = row["show"];

                ceCommand.CommandText = sCommand;

                ceCommand.ExecuteNonQuery();
            }

            ceConnection.Close();
        }
    }
}
