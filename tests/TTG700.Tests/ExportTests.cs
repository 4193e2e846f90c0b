/*
 * Tests that the reporting export copies a source SQL Server catalog into SQL Server Compact .sdf
 * files, and that the CSV writers produce the expected text. Query reads one result set from a
 * given .sdf at a time. AssertSampleExport uses it to pin row counts, column types and selected
 * values. That check runs on the prebuilt sample file and again on a copy after
 * ReportingExportData.ExportData has written into it. The PrepareTables test sets the working
 * directory and static connection string before any call, relying on Mono's path mapping to place
 * the c:\ paths inside a fresh folder.
 */
using System;
using System.Data;
using System.Data.SqlServerCe;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using ObbeLor;
using TTG700Reporting;
using Xunit;

namespace TTG700.Tests
{
    /// <summary>The source database (TPGE stand-in) copied into .sdf files and CSV files.</summary>
    public class ExportTests
    {
        /// <summary>
        /// Each call opens its own connection to the sdf path, fills one DataTable and closes it
        /// again, so every assertion sees what is in the file at that moment; Max Database Size is
        /// the SQL Server Compact size limit in megabytes.
        /// </summary>
        private static DataTable Query(string sdf, string sql)
        {
            SqlCeConnection cn = new SqlCeConnection("Data Source = " + sdf + ";Max Database Size = 2047;");
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = new SqlCeCommand(sql, cn);
            DataTable dt = new DataTable();
            cn.Open();
            da.Fill(dt);
            cn.Close();
            return dt;
        }

        private static void AssertSampleExport(string sdf)
        {
            // Every page of retrieveUfDfReport, numbered by the IDENTITY column in SquitterID order.
            DataTable master = Query(sdf, "SELECT ID, SquitterID, MaskName, ClassId FROM MasterData ORDER BY ID");
            // 20529 rows whose ID and SquitterID both run 1, 2, …, 20529 show the IDENTITY values
            // were assigned in SquitterID order with no gaps.
            Assert.Equal(20529, master.Rows.Count);
            Assert.Equal(Enumerable.Range(1, 20529), master.Rows.Cast<DataRow>().Select(r => (int)r["ID"]));
            Assert.Equal(Enumerable.Range(1, 20529), master.Rows.Cast<DataRow>().Select(r => (int)r["SquitterID"]));
            // Assert.Equal here compares boxed values, so it also requires ClassId to come back as
            // an int; the same holds for STARTBIT below, while LSB must be a double.
            Assert.Equal(156, master.Rows[0]["ClassId"]);

            // Fields of 56-bit classes are shifted down by 56; the others keep their start bit.
            DataTable pc = Query(sdf, "SELECT STARTBIT FROM MSMessages WHERE CLASS_ID = 27 AND COLNAME = 'PC'");
            Assert.Equal(6, pc.Rows[0][0]);
            DataTable vr = Query(sdf, "SELECT STARTBIT, LSB FROM MSMessages WHERE CLASS_ID = 159 AND COLNAME = 'Vertical Rate'");
            Assert.Equal(70, vr.Rows[0][0]);
            Assert.Equal(64.0, vr.Rows[0][1]);
            // 83 field rows in all, across every class.
            Assert.Equal(83, Query(sdf, "SELECT * FROM MSMessages").Rows.Count);

            // One row per mask whose class has fields.
            DataTable masks = Query(sdf, "SELECT * FROM MSMasks WHERE SQUITTERMP = 'UF21'");
            Assert.Single(masks.Rows);
            // 28 hex digits ("F8" plus 26 zeros) make a 112-bit mask.
            Assert.Equal("F8" + new string('0', 26), masks.Rows[0]["MASK"]);
            Assert.Equal(300, masks.Rows[0]["REGISTERNUMBER"]);
            Assert.Equal(24, Query(sdf, "SELECT * FROM MSMasks").Rows.Count);

            // Ordered by varID so the row positions are fixed; floatValue must read back as a
            // double and intValue as a 64-bit integer (42L).
            DataTable session = Query(sdf, "SELECT * FROM sessionVariables ORDER BY varID");
            Assert.Equal(3, session.Rows.Count);
            Assert.Equal(51.99, session.Rows[0]["floatValue"]);
            Assert.Equal(42L, session.Rows[2]["intValue"]);
            Assert.Equal(20, Query(sdf, "SELECT * FROM UAT_EngRprtTbl").Rows.Count);
            // NULL in an int column of the source stays NULL.
            Assert.Equal(DBNull.Value, Query(sdf, "SELECT bckgrd FROM MasterData WHERE SquitterID = 27").Rows[0][0]);
            // The same NULL rule is checked in a second table.
            Assert.Equal(DBNull.Value, Query(sdf, "SELECT MaskId FROM UAT_EngRprtTbl WHERE pk = 19").Rows[0][0]);
            Assert.Equal(12, Query(sdf, "SELECT * FROM UAT_RptColumns").Rows.Count);
        }

        [Fact]
        public void ExportData_CopiesTheSourceDatabase_AndAgainIntoTheSameFile()
        {
            // The shipped sample file is checked first, so a failure after the export points at
            // ExportData rather than at the sample.
            AssertSampleExport(SampleDatabase.Sdf);

            // The copy already holds the sample data, so getting the same counts again shows the
            // export replaces table contents instead of appending to them.
            string sdf = SampleDatabase.Copy();
            // ConnectionString and databaseFile are static, so these settings stay in place for
            // later calls in the same process.
            ReportingExportData.ConnectionString = SampleDatabase.SourceConnection;
            ReportingExportData.databaseFile = sdf;
            ReportingExportData.ExportData();
            AssertSampleExport(sdf);

            // A source that cannot be read ends the export with its error.
            ReportingExportData.ConnectionString = SampleDatabase.SourceConnection.Replace("TPGE", "NOSUCHCATALOG");
            Assert.ThrowsAny<Exception>(() => ReportingExportData.ExportData());
        }

        [Fact]
        public void ExportReport_WritesTheVisibleColumnsAndLeavesTheTable()
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("RawData");
            dt.Columns.Add("Hidden");
            dt.Rows.Add("0A3F", "x");
            // Grid columns are matched to table columns by name, and only the visible one appears
            // in the output.
            DataGridView dgd = new DataGridView();
            dgd.Columns.Add("RawData", "RawData");
            dgd.Columns.Add("Hidden", "Hidden");
            dgd.Columns["Hidden"].Visible = false;
            string file = Path.Combine(SampleDatabase.NewFolder(), "page.csv");
            UtilityCode.ExportReport(dt, dgd, file, ",", new ToolStripProgressBar());
            // Writing twice to one path still leaves two lines, so the file is overwritten, not
            // appended to.
            UtilityCode.ExportReport(dt, dgd, file, ",", new ToolStripProgressBar());
            Assert.Equal(new[] { "RawData", "0x0A3F" }, File.ReadAllLines(file));
            // The 0x prefix is added only in the written text; the DataTable cell keeps its
            // original value.
            Assert.Equal("0A3F", dt.Rows[0]["RawData"]);
        }

        [Fact]
        public void PrepareTables_ThenCreateCSVFiles()
        {
            // Under Mono (MONO_IOMAP=all) c:\temp\TTGData.sdf is a file of that name in the working
            // directory, and c:\MSCeMasks.csv is MSCeMasks.csv in its folder c:.
            string folder = SampleDatabase.NewFolder();
            // The "c:" subfolder receives the mapped c:\MSCeMasks.csv, and the Messages folder
            // under the startup path receives the CreateCSVFiles output; both must exist before
            // the writers run.
            Directory.CreateDirectory(Path.Combine(folder, "c:"));
            Directory.CreateDirectory(Path.Combine(Application.StartupPath, "Messages"));
            Environment.CurrentDirectory = folder;
            CreateMasterDetailsTables.ConnectionString = SampleDatabase.SourceConnection;
            string sdf = @"c:\temp\TTGData.sdf";

            // A failure shows a message box, so the call must come back on its own.
            Assert.True(Task.Run(() => CreateMasterDetailsTables.PrepareTables()).Wait(120000));
            DataTable master = Query(sdf, "SELECT SquitterID FROM MasterData");
            // PrepareTables leaves 500 MasterData rows, topping out at SquitterID 500, against
            // 20529 in the full export.
            Assert.Equal(500, master.Rows.Count);
            Assert.Equal(500, master.Rows.Cast<DataRow>().Max(r => (int)r["SquitterID"]));
            Assert.Equal(83, Query(sdf, "SELECT * FROM MSMessages").Rows.Count);

            CreateMasterDetailsTables.CreateCSVFiles();
            string[] masks = File.ReadAllLines(Path.Combine(Application.StartupPath, "Messages", "MSCeMasks.csv"));
            // This header has a space before PATTERN; the one written by CreateMSCemasksFile does
            // not, and both spellings are pinned exactly.
            Assert.Equal("SQUITTER,SQUITTERMP,TYPE,REGISTERNUMBER,MASK, PATTERN", masks[0]);
            // Strongest first; register 300 is written R12C; mask F8 and pattern A8 bit by bit.
            Assert.StartsWith("DF17 Airborne Position,", masks[1]);
            // The register 300 appears as 12C because 300 = 0x12C; mask and pattern are each 8 +
            // 104 = 112 bits after their M or P letter.
            Assert.Contains("UF21 Comm-A Identity Request,UF21,2,R12C,M11111000" + new string('0', 104) + ",P10101000" + new string('0', 104), masks);
            string[] messages = File.ReadAllLines(Path.Combine(Application.StartupPath, "Messages", "MSCeMessages.csv"));
            // 84 lines: a header plus one line for each of the 83 MSMessages rows.
            Assert.Equal(84, messages.Length);
            Assert.Contains("UF4 Surveillance Altitude Request,PC,6,3,D,1,,,0,7,0,Decimal,", messages);

            // Reads the masks back from the sdf and writes them to c:\MSCeMasks.csv, which here
            // lands in the folder's "c:" subfolder.
            UtilityCode.CreateMSCemasksFile(sdf);
            string[] file = File.ReadAllLines(Path.Combine(folder, "c:", "MSCeMasks.csv"));
            Assert.Equal("SQUITTER,SQUITTERMP,TYPE,REGISTERNUMBER,MASK,PATTERN", file[0]);
            Assert.Contains("UF21 Comm-A Identity Request,UF21,2,R300,M11111000" + new string('0', 104) + ",P10101000" + new string('0', 104), file);
            // 25 lines: a header and 24 mask rows.
            Assert.Equal(25, file.Length);

            // A second run replaces the file that the first wrote.
            Assert.True(Task.Run(() => CreateMasterDetailsTables.PrepareTables()).Wait(120000));
            // The counts and the PC start bit of 6 are unchanged after the second run, so rows are
            // neither doubled nor shifted a second time.
            Assert.Equal(500, Query(sdf, "SELECT SquitterID FROM MasterData").Rows.Count);
            Assert.Equal(83, Query(sdf, "SELECT * FROM MSMessages").Rows.Count);
            Assert.Equal(6, Query(sdf, "SELECT STARTBIT FROM MSMessages WHERE SQUITTER = 'UF4 Surveillance Altitude Request' AND COLNAME = 'PC'").Rows[0][0]);
        }
    }
}
