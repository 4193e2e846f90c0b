/*
 * Decodes UF, DF and UAT messages from a SQL Server Compact file into columns, shown a page at a
 * time in a virtual grid or written to CSV. fillRangesArray splits MasterData into ID-range pages
 * whose SQL fragments each report query appends. Each PopulateReport* method queries one message
 * kind for one page; its Report* partner adds decoded columns, then binds the table to the grid
 * through dtReport and dtGrid or folds its rows into dtMerged. Exports run on the
 * BackgroundWorker, walking every page in merge mode while MergeDataTables streams rows through
 * swAll. Command-line arguments run that export unattended and exit.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Data;
using System.Data.SqlServerCe;
using System.Data.SqlClient;
using SearchEngine;
using System.Net;
using System.Net.Sockets;
using RenvaVik;
using GlobalLatLong;

namespace TTG700Reporting
{
    /// <summary>
    /// Holds all report state in fields shared by the UI handlers and the export worker: the
    /// database path, the page fragments, the lookup tables built when a file is opened, and the
    /// tables the grid reads. A file must be prepared before any report runs, because the decoders
    /// read dtMessages, VelocityClassID, dtOE and dvCoarseGroundSpeed.
    /// </summary>
    public class Reporting : Form
    {
        /// <summary>
        /// Filter panel placed in the upper split panel; each report hands it dgdReport, and its
        /// SearchCommited event reruns a row filter against dtReport.
        /// </summary>
        FilterUI filter = new FilterUI();
        /// <summary>
        /// Rows per page. The page labels and the ID fragments in fillRangesArray both step by this
        /// amount, so 20000 gives pages 1 to 20000, 20001 to 40000 and so on.
        /// </summary>
        private const int rangeSize = 20000;
        /// <summary>
        /// Set when any command-line argument is given. It stops page changes from redrawing the
        /// grid, makes the worker take reportTypeArgument instead of the checked list item, and
        /// makes completion exit the process.
        /// </summary>
        private bool ConsoleApp = false;
        /// <summary>
        /// True only after Connect succeeds; completion sends its status message and closes client
        /// only when this is set.
        /// </summary>
        private bool IsConnected = false;
        /// <summary>
        /// Socket for the optional -ip notification; opened in the constructor and closed in
        /// bw_RunWorkerCompleted.
        /// </summary>
        private TcpClient client = null;

        // Earth flat projections
        private GlobalLatLong.AdsbPositionDecoder glb = new GlobalLatLong.AdsbPositionDecoder();

        // Report Types
        private string databaseFile = string.Empty;
        /// <summary>
        /// CSV target in console mode; in interactive mode the worker takes
        /// saveFileDialog1.FileName instead.
        /// </summary>
        private string outputFile = string.Empty;
        /// <summary>
        /// Names accepted for the report-type argument. Their order matches the items of
        /// checkedListReportOptions and the case numbers in ShowReport and WriteToAlldata, so index
        /// 15 is UAT and index 16 runs every kind; reordering one of these without the others
        /// changes which report runs.
        /// </summary>
        private string[] reportTypes = { "DF17", "DF11", "UF0", "DF0", "UF16", "DF16", "UF_DF16", "DF18", "UF4", "UF5", "UF11", "UF20", "UF21", "DF20", "DF21", "UAT", "All" };
        /// <summary>
        /// Index into reportTypes taken from the command line; the constructor sets it to the index
        /// of All when the arguments name no type.
        /// </summary>
        private int reportTypeArgument = 0;

        // Delimiter
        private string DLM = ",";

        // Data Tables
        DataTable dtReport = new DataTable();
        /// <summary>
        /// Table the virtual grid reads cell by cell. It is a copy of dtReport after a report, a
        /// filtered copy after a search, and dtReport itself after an empty search.
        /// </summary>
        DataTable dtGrid = new DataTable();
        /// <summary>
        /// Five string columns (TimeStamp, typeName, MaskName, RawData, Data) that collect every
        /// kind's rows for the All report and for exports; the columns are added once in
        /// Reporting_Load.
        /// </summary>
        DataTable dtMerged = new DataTable();
        /// <summary>
        /// MSMessages field layouts for the velocity class ids, loaded when a file is opened and
        /// filtered field by field in getdecodedValues.
        /// </summary>
        DataTable dtMessages = new DataTable();
        /// <summary>
        /// Class ids whose layout coding mentions velocity, vertical rate, dba or airspeed;
        /// ReportDF17_1 sends rows of these classes to getdecodedValues.
        /// </summary>
        List<int> VelocityClassID = new List<int>();
        /// <summary>
        /// One row per AA and Ant pair, with Odd and Even slots holding the latest raw message of
        /// each parity for position decoding; rebuilt per file and emptied at each DF17/DF18 page
        /// query.
        /// </summary>
        DataTable dtOE = null;
        /// <summary>
        /// View passed to UtilityCode.DecodeAirborneCoarse for class 334 rows; loaded when a file
        /// is opened.
        /// </summary>
        DataView dvCoarseGroundSpeed = null;

        // Page size
        int rowInEdit = -1;
        /// <summary>
        /// SQL fragments, one per page, of the form " AND ID &gt;= a AND ID &lt;= b ";
        /// mnuRanges.SelectedIndex picks the one a report uses.
        /// </summary>
        ArrayList ranges = new ArrayList();
        /// <summary>
        /// Total MasterData row count, not a page count; it bounds the last page label and appears
        /// as the Scenario figure in lblRows.
        /// </summary>
        int pages = 0;
   
        /// <summary>
        /// Builds the form, docks the filter panel, and when arguments are present tries four
        /// command-line forms: SDF only, type and SDF, SDF and output, or type, SDF and output. A
        /// matching form prepares the database and starts the export; no match, or an exception,
        /// writes the usage file and exits with code -1.
        /// </summary>
        public Reporting()
        {
            InitializeComponent();
            splitContainer2.Panel1.Controls.Add(filter);
            filter.Dock = DockStyle.Fill;
            filter.SearchCommited += new FilterUI.OnSearchCommited(filter_SearchCommited);

            // Element 0 is the executable path, so Length > 1 means at least one user argument,
            // and the form checks below count that path too.
            string[] args = System.Environment.GetCommandLineArgs();
            bool Success = false;
            try
            {
                if (args.Length > 1)
                {
                    ConsoleApp = true;
                    // When the returned array has exactly two non-empty entries they are used as
                    // address and port, a connection is tried, and the last argument is dropped,
                    // so the -ip option must be the final argument for the counts below to see
                    // only the remaining ones.
                    string[] localhost = UtilityCode.getIPAddressFromArgs(args);
                    if ((localhost.Length == 2) && (localhost[0] != null) && (localhost[1] != null) && (localhost[0] != "") && (localhost[1] != ""))
                    {
                        client = new System.Net.Sockets.TcpClient();

                        // A failed parse or connect only leaves IsConnected false; the export
                        // still runs, and the finally block trims the last argument either way.
                        // Example: exe, x.sdf and an -ip option shrink to exe and x.sdf, the
                        // two-argument form.
                        try
                        {
                            IPEndPoint serverAddress =
                               new IPEndPoint(IPAddress.Parse(localhost[0]), Convert.ToInt32(localhost[1]));

                            client.Connect(serverAddress);
                            IsConnected = true;
                        }
                        catch (Exception) { IsConnected = false; }
                        finally { Array.Resize(ref args, args.Length - 1); }
                    }

                    // Only SDF path
                    if (args.Length == 2)
                    {
                        // Two elements: the executable and an existing SDF. The report type is All
                        // and the CSV goes beside the database.
                        if (File.Exists(args[1]))
                        {
                            databaseFile = args[1];
                            reportTypeArgument = getReportTypeArgument("All");
                            UtilityCode.addTimeStamp_DiffColumnToDatabase(databaseFile);
                            // These four steps precede the export in every form:
                            // UtilityCode.addTimeStamp_DiffColumnToDatabase runs ahead of any
                            // query that selects timeStamp_Diff, and the velocity layouts, coarse
                            // speed view and odd/even slots are loaded before the decoders read
                            // them.
                            dtMessages = getMSVelocityDataTable();
                            dvCoarseGroundSpeed = UtilityCode.getDecodeCoarseGroundSpeedDataView();
                            PopulateOEDataTable();
                            // Example: "C:\Temp\MySDF.sdf" becomes "c:\temp\mysdf.csv", since the
                            // whole path is lowercased before the replace.
                            outputFile = databaseFile.ToLower().Replace(".sdf", ".csv");
                            Success = true;
                            ExportCSVFromConsoleApp();
                        }
                    }

                    // Report Type and SDF path
                    if (args.Length == 3)
                    {
                        // Three elements with a known type name first, then an existing SDF; the
                        // CSV goes beside the database. getReportTypeArgument returns -1 for an
                        // unknown name, which fails this test.
                        if (getReportTypeArgument(args[1]) >= 0 && File.Exists(args[2]))
                        {
                            reportTypeArgument = getReportTypeArgument(args[1]);
                            databaseFile = args[2];
                            UtilityCode.addTimeStamp_DiffColumnToDatabase(databaseFile);
                            dtMessages = getMSVelocityDataTable();
                            dvCoarseGroundSpeed = UtilityCode.getDecodeCoarseGroundSpeedDataView();
                            PopulateOEDataTable();
                            outputFile = databaseFile.ToLower().Replace(".sdf", ".csv");
                            Success = true;
                            ExportCSVFromConsoleApp();
                        }
                    }

                    // Sdf path and output file
                    if (args.Length == 3)
                    {
                        // Three elements read as SDF and output path. The directory test checks
                        // only the text before the first backslash, so c:\OutputFolder\MyCSV.csv
                        // tests c:. An output path with no backslash makes IndexOf return -1,
                        // Substring throw, and the outer catch write the usage file.
                        if (File.Exists(args[1]) && Directory.Exists(args[2].Substring(0, args[2].IndexOf("\\"))))
                        {
                            reportTypeArgument = getReportTypeArgument("All");
                            databaseFile = args[1];
                            outputFile = args[2];
                            UtilityCode.addTimeStamp_DiffColumnToDatabase(databaseFile);
                            dtMessages = getMSVelocityDataTable();
                            dvCoarseGroundSpeed = UtilityCode.getDecodeCoarseGroundSpeedDataView();
                            PopulateOEDataTable();
                            Success = true;
                            ExportCSVFromConsoleApp();
                        }
                    }

                    // Type, sdf path and output file
                    if (args.Length == 4)
                    {
                        // Four elements: type, existing SDF and output path, with the same
                        // before-the-first-backslash directory test on the output path.
                        if (getReportTypeArgument(args[1]) >= 0 && File.Exists(args[2]) && Directory.Exists(args[3].Substring(0, args[3].IndexOf("\\"))))
                        {
                            reportTypeArgument = getReportTypeArgument(args[1]);
                            databaseFile = args[2];
                            outputFile = args[3];
                            UtilityCode.addTimeStamp_DiffColumnToDatabase(databaseFile);
                            dtMessages = getMSVelocityDataTable();
                            dvCoarseGroundSpeed = UtilityCode.getDecodeCoarseGroundSpeedDataView();
                            PopulateOEDataTable();
                            Success = true;
                            ExportCSVFromConsoleApp();
                        }
                    }

                    // No form matched, for example a missing SDF or an unknown type name, so the
                    // usage file is written and the process exits.
                    if (!Success)
                        writeToErrorException(args);
                }
            }
            catch (Exception)
            {
                // Any exception from preparation, such as an output path without a backslash, ends
                // in the usage file and exit code -1; outside console mode it is ignored.
                if (ConsoleApp)
                    writeToErrorException(args);
            }
            finally { }
        }

        /// <summary>
        /// Keeps the filter disabled until a report gives it a grid, hides its sort and close
        /// controls, and creates dtMerged's columns.
        /// </summary>
        private void Reporting_Load(object sender, EventArgs e)
        {
            filter.Enabled = false;
            filter.chkAllowSort.Visible = false;
            filter.btnClose.Visible = false;

            // Runs once per form load; MergeDataTables and the All report rely on these five
            // columns, and adding them a second time would throw a duplicate-name exception.
            addColumnsTodtMerged();
        }

        /// <summary>
        /// Once the window exists, selects the report type in the list, builds the page ranges,
        /// opens the output writer and starts the worker, whose completion handler exits in console
        /// mode.
        /// </summary>
        private void ExportCSVFromConsoleApp()
        {
            // Called from the constructor, the export waits for the window: the worker reports
            // through BeginInvoke, and Reporting_Load adds dtMerged's columns. A failure still ends
            // in the error file, as in the constructor.
            if (!IsHandleCreated)
            {
                Shown += delegate { try { ExportCSVFromConsoleApp(); } catch (Exception) { writeToErrorException(Environment.GetCommandLineArgs()); } };
                return;
            }
            // Select the report type Argument
            checkedListReportOptions.SelectedIndex = reportTypeArgument;

            // Init Ranges Array according all data
            fillRangesArray();

            // Total records
            lblRows.Refresh();

            // Overwrites any existing file. While swAll is set, every row MergeDataTables adds is
            // written through it immediately.
            swAll = new StreamWriter(outputFile, false);
            dgdReport.Visible = false;
            // fillRangesArray has already raised mnuRanges_SelectedIndexChanged, which skips
            // ShowReport in console mode, so the worker is the only producer of rows.
            bw.RunWorkerAsync();
        }

        /// <summary>
        /// A case-insensitive lookup that returns the name's index in reportTypes, or -1 when
        /// unknown. Example: "uat" gives 15.
        /// </summary>
        private int getReportTypeArgument(string inputType)
        {
            int typeOrder = -1;
            for (int x = 0; x <= reportTypes.Length - 1; x++)
            {
                if (inputType.ToUpper() == reportTypes[x].ToUpper())
                {
                    typeOrder = x;
                    break;
                }
            }


            return typeOrder;
        }

        /// <summary>
        /// Writes a usage text to ReportExportingError.txt in the startup folder, replacing any
        /// earlier one, then ends the process; it borrows the swAll field for the writer.
        /// </summary>
        private void writeToErrorException(string[] args)
        {
            swAll = new StreamWriter(Application.StartupPath + "\\ReportExportingError.txt", false);
            string comPrompt = string.Empty;
            // Rebuilds the command line for the message. Example: exe, DF17 and x.sdf become "exe
            // DF17 x.sdf" after the trailing space is trimmed.
            foreach (string value in args) comPrompt += value + " ";

            swAll.WriteLine("An unexpected error ocurred generating the report. Please, review the command prompt arguments entered.");
            swAll.WriteLine("Command Prompt entered: " + comPrompt.Trim());
            swAll.WriteLine("");
            swAll.WriteLine("The syntax of this command is:");
            swAll.WriteLine(Application.ExecutablePath + " [ReportType] SDFInputPath [OutputFilePath]");
            swAll.WriteLine("");
            swAll.WriteLine("Examples:");
            swAll.WriteLine(Application.ExecutablePath + " c:\\temp\\MySDF.sdf");
            swAll.WriteLine(Application.ExecutablePath + " UAT c:\\temp\\MySDF.sdf");
            swAll.WriteLine(Application.ExecutablePath + " DF17 c:\\temp\\MySDF.sdf c:\\OutputFolder\\MyCSV.csv");
            swAll.WriteLine(Application.ExecutablePath + " c:\\temp\\MySDF.sdf c:\\OutputFolder\\MyCSV.csv");
            swAll.WriteLine(Application.ExecutablePath + " c:\\temp\\MySDF.sdf -ip127.0.0.1:2000");
            swAll.WriteLine("");
            swAll.WriteLine("Notes:");
            swAll.WriteLine("For Server notification when the process finishes, add at the end of the command pront -ip[IPAddress:Port]");
            swAll.WriteLine("Example: -ip127.0.0.1:2000 (NOT SPACES ALLOWED FOR THIS OPTION)");
            swAll.Close();
            // The process ends here with code -1, so neither the worker nor the form runs
            // afterwards.
            Environment.Exit(-1);
        }

        /// <summary>
        /// Creates dtMerged's string columns in the order WriteToAlldata's header names them, since
        /// ExportAllData writes a row's values in column order.
        /// </summary>
        private void addColumnsTodtMerged()
        {
            dtMerged.Columns.Add("TimeStamp", Type.GetType("System.String"));
            dtMerged.Columns.Add("typeName", Type.GetType("System.String"));
            dtMerged.Columns.Add("MaskName", Type.GetType("System.String"));
            dtMerged.Columns.Add("RawData", Type.GetType("System.String"));
            dtMerged.Columns.Add("Data", Type.GetType("System.String"));
        }

        /// <summary>
        /// Builds dtOE from the distinct AA and Ant pairs among MasterData rows of nine position
        /// class ids, then adds empty Odd and Even columns. ReportDF17_1 finds a row's slot by AA
        /// and Ant only, so one slot serves every position class of that pair.
        /// </summary>
        private void PopulateOEDataTable()
        {
            dtOE = new DataTable();
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            SqlCeDataAdapter daCe = new SqlCeDataAdapter();
            cmCe.CommandText = "SELECT AA, Ant FROM MasterData WHERE ClassId = 156 OR ClassId = 158 OR ClassId = 335 OR ClassId = 351 OR ClassId = 327 OR ClassId = 328 OR ClassId = 334 OR ClassId = 53 OR ClassId = 54 GROUP BY AA, Ant";
            daCe.SelectCommand = cmCe;
            dtOE.Rows.Clear();
            cnCe.Open();
            daCe.Fill(dtOE);
            cnCe.Close();
            // Added after Fill, so the adapter's schema is only AA and Ant; every row starts with
            // DBNull in both slots, which ReportDF17_1 reads as no message stored yet.
            dtOE.Columns.Add("Odd", Type.GetType("System.String"));
            dtOE.Columns.Add("Even", Type.GetType("System.String"));
        }

        
        /// <summary>
        /// Rebuilds the page list from the current database row count; it runs when a file opens
        /// and before a console export.
        /// </summary>
        private void fillRangesArray()
        {
            mnuRanges.Items.Clear();
            ranges.Clear();
            pages = getTotalRows();

            // The x == 0 test guarantees one page even for an empty table. Example: 0 rows give a
            // single label "1 to 0" with the fragment ID >= 1 AND ID <= 20000.
            for (int x = 0; x < pages || x == 0; x += rangeSize)
            {
                string top = string.Empty;
                    // Only the label is clamped to the row count; the ID fragment keeps the full
                    // page width. Example: 45000 rows give a last fragment ending at ID <= 60000.
                    if ((x + rangeSize) > pages)
                        top = pages.ToString();
                    else
                    {
                        top = (x + rangeSize).ToString();
                    }
                mnuRanges.Items.Add((x + 1).ToString() + " to " + top);
                // Each fragment starts with " AND" and ends with a space because the report
                // queries paste it straight between their WHERE condition and "order by". Example:
                // 45000 rows give "1 to 20000", "20001 to 40000" and "40001 to 45000". The labels
                // count rows while the fragments filter by ID, so the two agree when IDs run from
                // 1 to the row count.
                ranges.Add(" AND ID >= " + (x + 1) + " AND ID <= " + (x + rangeSize) + " ");
                // Setting index 0 after the first fragment is added lets
                // mnuRanges_SelectedIndexChanged find ranges[0] when it fires; in interactive mode
                // that shows page 1 of the current report.
                mnuRanges.SelectedIndex = 0;

            }
        }

        /// <summary>
        /// Runs when the filter panel commits a search: a non-empty RowFilter expression builds a
        /// filtered copy of dtReport for the grid, and an empty one restores the full table.
        /// </summary>
        private void filter_SearchCommited(string Filter, string Sort)
        {
            if (Filter != string.Empty)
            {
                DataView fDVA = new DataView(dtReport);
                fDVA.RowFilter = Filter;
                dtGrid = fDVA.ToTable();
                dgdReport.RowCount = fDVA.Count;
            }
            else
                if (dtReport.Rows.Count != dtGrid.Rows.Count)
                {
                    // The restore shares dtReport rather than copying it, and is skipped when the
                    // row counts already match.
                    dtGrid = dtReport;
                    dgdReport.RowCount = dtReport.Rows.Count;
                }
            // Example: page 2 of 3 with 20000 grid rows and 45000 database rows reads Page: 2 of
            // 3, Page Size: 20000 rows, Scenario: 45000 rows.
            lblRows.Text = "Page: " + (mnuRanges.SelectedIndex + 1) + " of " + mnuRanges.Items.Count + " -  Page Size: " + dgdReport.Rows.Count + " rows -  Scenario: " + pages.ToString() + " rows";
            // The grid runs in virtual mode, so repainting makes it request every visible cell
            // again from the new dtGrid.
            dgdReport.Invalidate();
        }
        /// <summary>
        /// Prepares a newly chosen database the same way the command line does, then rebuilds the
        /// pages; choosing Cancel leaves everything as it was.
        /// </summary>
        private void mnuMainFileOpen_Click(object sender, EventArgs e)
        {
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                lblRows.Text = "Opening File...";
                // Clears the grid and unchecks every report before the old tables are replaced.
                checkedListReportOptionsClear();
                // get the SQL database
                databaseFile = openFileDialog1.FileName;

                // create Time_stamp_diff Field
                UtilityCode.addTimeStamp_DiffColumnToDatabase(databaseFile);
                dtMessages = getMSVelocityDataTable();
                dvCoarseGroundSpeed = UtilityCode.getDecodeCoarseGroundSpeedDataView();
                PopulateOEDataTable();
                // With no list selection, when fillRangesArray's page selection reaches
                // ShowReport, index -1 makes it check All and show page 1 of the merged report.
                checkedListReportOptions.SelectedIndex = -1;

                // Init Ranges Array
                fillRangesArray();

                // Total records
                lblRows.Refresh();
            }
            else
            {
                return;
            }
        }

        private void mnuMainFileExit_Click(object sender, EventArgs e)
        {
            Application.Exit();
        }

        private void mnuMainViewShow_Click(object sender, EventArgs e)
        {
            // The item toggles itself on click, so the filter panel follows its checked state.
            if (mnuMainViewShow.Checked) splitContainer2.Panel1Collapsed = false;
            else splitContainer2.Panel1Collapsed = true;
            
        }

        /// <summary>
        /// Enables the Export submenu items by page count each time the menu is clicked: none with
        /// no pages (no file opened yet), only the current page with one page, both with more.
        /// </summary>
        private void mnuMainExport_Click(object sender, EventArgs e)
        {
            if (ranges != null && ranges.Count == 0)
            {
                mnuExportCurrentPage.Enabled = false;
                mnuExportAllData.Enabled = false;
            }
            else
                if (ranges != null && ranges.Count ==1)
                {
                    mnuExportCurrentPage.Enabled = true;
                    mnuExportAllData.Enabled = false;
                }
            else
                {
                    mnuExportCurrentPage.Enabled = true;
                    mnuExportAllData.Enabled = true;
                }
                
        }

        /// <summary>
        /// Writes the rows currently in dtGrid, so an active filter limits the output;
        /// UtilityCode.ExportReport also receives the grid and the progress bar.
        /// </summary>
        private void mnuExportCurrentPage_Click(object sender, EventArgs e)
        {
            if (dtReport.Rows.Count <= 0)
            {
                MessageBox.Show("There is not data available for Exportation.", "Reporting", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            else
            {
                saveFileDialog1.Title = "Export Report";
                saveFileDialog1.Filter = "CSV file|*.csv";
                // The suggested name carries the current time as
                // year_month_day_hour_minute_second.
                saveFileDialog1.FileName = "TTGData_" + DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss") + ".csv";
                string fileName = saveFileDialog1.FileName;
                // User presses Ok
                if (saveFileDialog1.ShowDialog() == DialogResult.OK)
                {
                    // Widens the progress bar to the left panel and lets the window repaint before
                    // the export starts.
                    statusProgressBar.Width = splitContainer1.Panel1.Width - 3;
                    Application.DoEvents();
                    UtilityCode.ExportReport(dtGrid, dgdReport, saveFileDialog1.FileName, DLM, statusProgressBar);
                }
            }
        }

        /// <summary>
        /// Writer shared by the merged-format export: set just before the worker starts, read by
        /// MergeDataTables after every merged row, and closed and cleared at the end of
        /// WriteToAlldata so later on-screen All reports write nothing.
        /// </summary>
        StreamWriter swAll = null;
        /// <summary>
        /// Exports every page of the checked report kind, or All when nothing is checked, in the
        /// five-column merged format on the worker thread.
        /// </summary>
        private void mnuExportAllData_Click(object sender, EventArgs e)
        {
            saveFileDialog1.Title = "Export Report";
            saveFileDialog1.Filter = "CSV file|*.csv";
            saveFileDialog1.FileName = "TTGData_" + DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss") + ".csv";
            string fileName = saveFileDialog1.FileName;
            // User presses Ok
            if (saveFileDialog1.ShowDialog() == DialogResult.OK)
            {
                if (File.Exists(saveFileDialog1.FileName))
                    File.Delete(saveFileDialog1.FileName);

                // Opened before the worker starts so that MergeDataTables, running on the worker,
                // finds swAll set.
                swAll = new StreamWriter(saveFileDialog1.FileName, false);
                // Hidden while exporting; ToggleControls shows it again when the worker completes.
                dgdReport.Visible = false;
                bw.RunWorkerAsync();
            }
        }

        /// <summary>
        /// The menu item is created with Visible false in InitializeComponent.
        /// </summary>
        private void mnuExportTimeChannelDiff_Click(object sender, EventArgs e)
        {
            UtilityCode.getTimeDiffDataTable(databaseFile);
        }

        /// <summary>
        /// Reloads the current report for the newly chosen page; in console mode the worker reads
        /// the fragments itself, so nothing is shown.
        /// </summary>
        private void mnuRanges_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Lets the drop-down close and repaint before the report query blocks the UI thread.
            Application.DoEvents();
            if (!ConsoleApp)
                ShowReport(true);
        }

        /// <summary>
        /// Makes the list act as a single choice: checking one item unchecks the rest and shows
        /// that report, and a report that cannot be shown cancels the check. ItemCheck fires before
        /// the state changes, so e.NewValue is the pending state.
        /// </summary>
        private void checkedListReportOptions_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            
            // deselect all the other options
            if (e.NewValue == CheckState.Checked)
            {
                // Each SetItemChecked call re-enters this handler with NewValue Unchecked for an
                // item that was checked, which clears the grid before the new report fills it.
                for (int x = 0; x < checkedListReportOptions.Items.Count; x++)
                    if (e.Index != x)
                        checkedListReportOptions.SetItemChecked(x, false);
                    
                    // Runs once after the loop, despite the indentation; ShowReport reads the
                    // list's SelectedIndex, which a click has set to the clicked item.
                    if (!ShowReport(e.NewValue == CheckState.Checked))
                    {
                        // Setting NewValue here keeps the clicked item from becoming checked.
                        e.NewValue = CheckState.Unchecked;
                        checkedListReportOptionsClear();
                    }
            }
            else
            {
                // Unchecking the shown report empties the grid but leaves dtReport and dtGrid as
                // they were.
                dgdReport.Rows.Clear();
                dgdReport.Columns.Clear();
            }
        }

        private void checkedListReportOptions_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Empties the grid's rows and columns and unchecks every item; each uncheck of a checked
        /// item raises ItemCheck, whose unchecked branch clears the grid again.
        /// </summary>
        private void checkedListReportOptionsClear()
        {
            dgdReport.Rows.Clear();
            dgdReport.Columns.Clear();
            for (int x = 0; x <= checkedListReportOptions.Items.Count - 1; x++)
                checkedListReportOptions.SetItemChecked(x, false);
        }
        /// <summary>
        /// Virtual-mode callback: the grid stores no values and asks for each visible cell,
        /// answered from dtGrid.
        /// </summary>
        private void dgdReport_CellValueNeeded(object sender, DataGridViewCellValueEventArgs e)
        {
            // Returns with no value when dtGrid is empty or the row index equals RowCount, the
            // position a new-row placeholder would use.
            if (dtGrid.Rows.Count <= 0 || e.RowIndex == dgdReport.RowCount)
                return;

            DataRow dr = null;
            if (e.RowIndex == rowInEdit)
                dr = dtGrid.Rows[e.RowIndex];
            else
                dr = dtGrid.Rows[e.RowIndex];
            rowInEdit = e.RowIndex;

            // Grid column i reads dtGrid column i, so grid columns must be added in the table's
            // order, hidden ones included; the report methods add them by looping over the table's
            // columns.
            e.Value = dr[dgdReport.Columns[e.ColumnIndex].Index].ToString();
        }


        /// <summary>
        /// Clears the grid and rebuilds it for the selected list item and page. Returns false when
        /// no database file exists or the index matches no case; an exception shows a message and
        /// still returns true. fillRangesArray must have run, since the page fragment comes from
        /// ranges at mnuRanges.SelectedIndex.
        /// </summary>
        private bool ShowReport(bool Checked)
        {
            bool success = true;
            try
            {
                this.Cursor = Cursors.WaitCursor;
                if (databaseFile == string.Empty || !File.Exists(databaseFile))
                {
                    MessageBox.Show("Open a database file in order to get the Report.", "Reporting", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                    checkedListReportOptionsClear();
                    return false;
                }
                this.Text = "TTG 7000 Reporting Utility - Database file: " + databaseFile;
                int selectedIndex = checkedListReportOptions.SelectedIndex;
                // No item selected, as after opening a file: fall back to the last item, All.
                if (selectedIndex == -1)
                {
                    // Detaching the handler stops the check below from re-entering
                    // checkedListReportOptions_ItemCheck, which would call ShowReport again.
                    checkedListReportOptions.ItemCheck -= new System.Windows.Forms.ItemCheckEventHandler(this.checkedListReportOptions_ItemCheck);
                    checkedListReportOptions.SetItemChecked(checkedListReportOptions.Items.Count - 1, true);
                    checkedListReportOptions.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListReportOptions_ItemCheck);
                    selectedIndex = checkedListReportOptions.Items.Count - 1;
                }
                dgdReport.Rows.Clear();
                dgdReport.Columns.Clear();
                dgdReport.Visible = true;
                // The current page's ID fragment; a page index of -1 here throws, and the catch
                // below reports it in a message box.
                string strArrange = ranges[mnuRanges.SelectedIndex].ToString();

                switch (selectedIndex)
                {
                    // Cases 0 to 15 show one kind with ShowGrid true, so the Report* method builds
                    // the grid columns and sets dtReport and dtGrid; the filter is then pointed at
                    // the refreshed grid.
                    case 0:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF17_1(true, 17, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 1:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF11_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 2:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF0_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 3:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF0_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 4:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF16_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 5:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF16_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 6:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF_DF16_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    // DF18 uses the DF17 decoder; the second argument is the defaulttplffs value
                    // the query matches.
                    case 7:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF17_1(true, 18, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    // Cases 8 to 12 share one method; the name passed is matched against the first
                    // five MaskName characters and also selects the field layout.
                    case 8:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF5_1(true, "UF4", strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 9:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF5_1(true, "UF5", strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 10:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF5_1(true, "UF11", strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 11:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF5_1(true, "UF20", strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 12:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridUF5_1(true, "UF21", strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 13:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF20_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    case 14:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportGridDF21_1(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    // UAT rows get their columns from the UAT decoder template instead of a fixed
                    // list.
                    case 15:
                        {
                            dgdReport.Columns.Clear();
                            PopulateReportUAT(true, strArrange);
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    // Merges every kind, plus the rows of PopulateReportGridOther, into dtMerged
                    // with ShowGrid false, then shows the merged table.
                    case 16:
                        {
                            dgdReport.Columns.Clear();
                            // The merge methods append, so rows from an earlier page or run are
                            // removed first.
                            dtMerged.Rows.Clear();
                            PopulateReportGridDF17_1(false, 17, strArrange);
                            PopulateReportGridDF17_1(false, 18, strArrange);
                            PopulateReportGridDF11_1(false, strArrange);
                            PopulateReportGridUF0_1(false, strArrange);
                            PopulateReportGridDF0_1(false, strArrange);
                            PopulateReportGridUF16_1(false, strArrange);
                            PopulateReportGridDF16_1(false, strArrange);
                            PopulateReportGridUF5_1(false, "UF4", strArrange);
                            PopulateReportGridUF5_1(false, "UF5", strArrange);
                            PopulateReportGridUF5_1(false, "UF11", strArrange);
                            PopulateReportGridUF5_1(false, "UF20", strArrange);
                            PopulateReportGridUF5_1(false, "UF21", strArrange);
                            PopulateReportGridDF20_1(false, strArrange);
                            PopulateReportGridDF21_1(false, strArrange);
                            // This kind has no single-kind case; it only contributes to merged
                            // output.
                            PopulateReportGridOther(false, strArrange);
                            PopulateReportUAT(false, strArrange);

                            // Set the DIRECTION ALIAS
                            foreach (DataRow row in dtMerged.Rows)
                            {
                                // Replaces typeName with a short direction alias; the first
                                // matching test wins and names matching none stay unchanged.
                                // Example: a name holding both UUT and UAT fails the first test
                                // and becomes UAT, while the second test maps to INTR. Writing
                                // Typename resolves case-insensitively to the typeName column.
                                if (row["typeName"].ToString().Contains("UUT") && !row["typeName"].ToString().Contains("UAT"))
                                    row["Typename"] = "UUT";
                                else
                                    if (row["typeName"].ToString().Contains("TTG"))
                                        row["Typename"] = "INTR";
                                    else
                                        if (row["typeName"].ToString().Contains("UAT"))
                                            row["Typename"] = "UAT";
                            }

                            // Sort Data By Timestamp
                            DataView svMerged = new DataView(dtMerged);
                            // TimeStamp is a string column, so this orders by text; the sort names
                            // the column case-insensitively, and ToTable returns a new table with
                            // the same five columns.
                            svMerged.Sort = "timeStamp ASC";
                            dtMerged = svMerged.ToTable();

                            // Add the columns to the dgdReport Grid
                            for (int x = 0; x <= dtMerged.Columns.Count - 1; x++)
                            {
                                dgdReport.Columns.Add(dtMerged.Columns[x].ColumnName, dtMerged.Columns[x].ColumnName);
                            }
                            dgdReport.RowCount = dtMerged.Rows.Count;
                            // dtReport keeps the merged table while dtGrid gets a copy, so
                            // filtering replaces dtGrid without touching dtReport.
                            dtReport = dtMerged;
                            dtGrid = dtMerged.Copy();
                            dgdReport.Columns["Data"].Width = 300;
                            filter.DataGridView = dgdReport;
                            filter.SetCriteriasGridColumns();
                            filter.Enabled = true;
                            break;
                        }
                    // Any index beyond 16 leaves the grid empty and returns false.
                    default:
                        {
                            success = false;
                            dgdReport.Rows.Clear();
                            break;
                        }
                }

                lblRows.Text = "Page: " + (mnuRanges.SelectedIndex + 1) + " of " + mnuRanges.Items.Count + " -  Page Size: " + dgdReport.Rows.Count + " rows -  Scenario: " + pages.ToString() + " rows";
            }
            catch (Exception ex)
            {
                // success stays true here, so checkedListReportOptions_ItemCheck keeps the item
                // checked after a failed load.
                MessageBox.Show("Unable to open the report.\n" + ex.Message, "Reporting", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
            finally
            {
                // Restores the cursor whether the report loaded, failed or returned early.
                this.Cursor = Cursors.Default;
            }
            return success;
        }

        /// <summary>
        /// Loads one page of DF17 or DF18 messages, chosen by defaulttplffs, records each position
        /// message's odd/even flag, empties the dtOE slots and hands the table to ReportDF17_1.
        /// Unlike the other queries it also selects ID, which HideGridColumns hides.
        /// </summary>
        private void PopulateReportGridDF17_1(bool ShowGrid, int DFType, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            // The page fragment starts with AND, so it extends the WHERE condition before order
            // by; ordering by timestamp makes the odd/even pairing in ReportDF17_1 follow message
            // time.
            strSQL = "select masterdata.ID, masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, size, ClassTypeId,  defaulttplffs, ClassId, timeStamp_Diff " +
                     " from masterdata " +
                     " where defaulttplffs = " + DFType + " " + range + " order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();
            // Int32 column; rows outside the position classes below keep DBNull.
            dt.Columns.Add("OddEven", Type.GetType("System.Int32"));
            foreach (DataRow row in dt.Rows)
            {
                // Bit indexes are zero-based: index 53 is the 54th bit of the binary string, index
                // 63 the 64th for class 334. Example: a 54th bit of 1 marks the row odd (1),
                // otherwise even (0).
                if (((int)row["ClassId"] == 156) || ((int)row["ClassId"] == 158) || ((int)row["ClassId"] == 335) || ((int)row["ClassId"] == 351) || ((int)row["ClassId"] == 327) || ((int)row["ClassId"] == 328))
                {
                    String strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                    int intBit = Convert.ToInt32(strBin.Substring(53, 1));
                    row["OddEven"] = intBit;
                }
                else
                    if ((int)row["ClassId"] == 334)
                    {
                        String strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                        int intBit = Convert.ToInt32(strBin.Substring(63, 1));
                        row["OddEven"] = intBit;
                    }
            }

            // Clean the dtOE
            if (dtOE.Columns.Count > 2)
            {
                // Slots are emptied on every call, so positions are never paired with messages
                // from another page or an earlier report.
                foreach (DataRow row in dtOE.Rows)
                {
                    row["Odd"] = DBNull.Value;
                    row["Even"] = DBNull.Value;
                }
            }

            // The same table goes to ReportDF17_1, which adds the decoded columns in place.
            ReportDF17_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Adds Identity, Lat, Lon, Alt, Vel, Track and V/R columns to a DF17/DF18 page and fills
        /// them by class id: position classes are paired with a message of the other parity and
        /// decoded, velocity classes go through getdecodedValues, and classes 157 and 329 give an
        /// identity string. The connection stays open through the loop because position rows query
        /// later messages.
        /// </summary>
        private void ReportDF17_1(System.Data.DataTable dt, System.Windows.Forms.DataGridView dgdData, bool ShowGrid)
        {
            // Get session variables: DD, LL
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            // Session variables 1 and 2 give the latitude and longitude passed to surface
            // decoding; a missing one stays 0. Their floatValue must be a double for the casts
            // below to succeed.
            strSQL = "select * from sessionVariables where varid <= 2";
            cmCe.CommandText = strSQL;
            cnCe.Open();
            SqlCeDataReader drSes = cmCe.ExecuteReader();
            double dLat = 0;
            double dLon = 0;
            while (drSes.Read())
            {
                if ((int)drSes["varId"] == 1) dLat = (double)drSes["floatValue"];
                if ((int)drSes["varId"] == 2) dLon = (double)drSes["floatValue"];
            }
            drSes.Close();

            cmCe.CommandText = strSQL;

            // Create Data COlumns
            dt.Columns.Add("Identity", Type.GetType("System.String"));
            dt.Columns.Add("Lat", Type.GetType("System.String"));
            dt.Columns.Add("Lon", Type.GetType("System.String"));
            dt.Columns.Add("Alt", Type.GetType("System.String"));
            dt.Columns.Add("Vel", Type.GetType("System.String"));
            dt.Columns.Add("Track", Type.GetType("System.String"));
            dt.Columns.Add("V/R", Type.GetType("System.String"));
            // Moving OddEven to the end and then timeStamp_Diff leaves timeStamp_Diff last with
            // OddEven just before it.
            dt.Columns["OddEven"].SetOrdinal(dt.Columns.Count - 1);
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            // Report 1: ADS-B
            int Everything = 0;
            string TypeName = string.Empty;
            foreach (DataRow row in dt.Rows)
            {
                Everything++;
                // Position class ids share one branch; every other id falls to default.
                switch ((int)row["ClassId"])
                {
                    case 156:
                    case 158:
                    case 335:
                    case 351:
                    case 334:
                    case 327:
                    case 328:
                        {
                            int intOdd = 0;
                            string Searching = string.Empty;
                            if ((int)row["OddEven"] == 0) intOdd = 1; else intOdd = 0;
                            string[] decodedValues = new string[5];
                            bool decoded = false;
                            Searching = "";
                            // Searching row from data table
                            DataView dvfilter = new DataView(dtOE);
                            // Finds the dtOE slot for this row's AA and Ant; with no slot, decoded
                            // stays false and the row gets no position.
                            dvfilter.RowFilter = "AA = '" + row["AA"].ToString() + "' AND Ant = '" + row["Ant"].ToString() + "'";
                            if (dvfilter.Count > 0)
                            {
                                // Both slots empty means this pair has no stored message yet, so
                                // the database is searched ahead for a message of the other
                                // parity.
                                if ((dvfilter[0]["Odd"] == DBNull.Value) && (dvfilter[0]["Even"] == DBNull.Value))
                                {
                                    // Later messages of the same class, aircraft and antenna with
                                    // a higher ID, a greater timeStamp and non-empty Data; the
                                    // query reuses cmCe on the connection still open.
                                    strSQL = "SELECT * FROM MasterData WHERE ID > " + row["ID"] + " AND ClassId = " + (int)row["ClassId"] + " AND Data <> '' AND AA = '" + row["AA"].ToString() + "' AND Ant = '" + row["Ant"].ToString() + "'  AND timeStamp > '" + row["timeStamp"].ToString() + "'";
                                    cmCe.CommandText = strSQL;
                                    SqlCeDataReader drInner = cmCe.ExecuteReader();
                                    int intOddEvenDB = (int)row["OddEven"];                                    
                                    // The current message goes into its own slot before the
                                    // look-ahead reads.
                                    if ((int)row["OddEven"] == 1)
                                        dvfilter[0]["Odd"] = row["Data"].ToString();
                                    else
                                        dvfilter[0]["Even"] = row["Data"].ToString();
                                    
                                    // The loop stops right after storing the first message whose
                                    // flag differs. Example: current odd, then odd, odd, even: the
                                    // Odd slot ends with the last of those two odd rows, the Even
                                    // slot with the even one. If no later row exists, decoded
                                    // stays false and this row gets no position.
                                    while ((drInner.Read()) && (intOddEvenDB == (int)row["OddEven"]))
                                    {
                                        decoded = true;
                                        Searching = "x";
                                        string strBinDB = UtilityCode.HexStringToBinaryString(drInner["Data"].ToString());
                                        intOddEvenDB = Convert.ToInt32(strBinDB.Substring((int)row["ClassId"] == 334 ? 63 : 53, 1));
                                        if (intOddEvenDB == 1)
                                        {
                                            dvfilter[0]["Odd"] = drInner["Data"].ToString();
                                        }
                                        else
                                        {
                                            dvfilter[0]["Even"] = drInner["Data"].ToString();
                                        }
                                    }
                                    drInner.Close();
                                }
                                else
                                {
                                    // A slot already holds something: this message replaces the
                                    // older one in its parity's slot, and decoding is tried with
                                    // whatever the other slot holds.
                                    decoded = true;
                                    Searching = "x";
                                    if ((int)row["OddEven"] == 0)
                                    {
                                        dvfilter[0]["Even"] = row["Data"].ToString();
                                    }
                                    else
                                    {
                                        dvfilter[0]["Odd"] = row["Data"].ToString();
                                    }
                                }
                            }
                            if (decoded)
                            {
                                if (Searching != "")
                                {
                                    // Decoding needs both slots. Example: the first odd message of
                                    // an aircraft with no later even one leaves Even empty, so the
                                    // decoded columns get no value.
                                    if (((dvfilter[0]["Odd"] != DBNull.Value) && (dvfilter[0]["Even"] != DBNull.Value)))
                                    {
                                        switch ((int)row["ClassId"])
                                        {
                                            // Airborne classes: the message of the current row's
                                            // parity is passed first, followed by the other one.
                                            case 156:
                                            case 335:
                                            case 327:
                                                {
                                                    if ((int)row["OddEven"] == 1) decodedValues = glb.DecodeAirborneLatLongAlt((string)dvfilter[0]["Odd"], (string)dvfilter[0]["Even"]);
                                                    else decodedValues = glb.DecodeAirborneLatLongAlt((string)dvfilter[0]["Even"], (string)dvfilter[0]["Odd"]);
                                                    break;
                                                }
                                            // Surface classes also take dLat and dLon; their third
                                            // result is a speed, stored in Vel below.
                                            case 158:
                                            case 351:
                                            case 328:
                                                {
                                                    if ((int)row["OddEven"] == 1) decodedValues = glb.DecodeSurfaceLatLongAlt((string)dvfilter[0]["Odd"], (string)dvfilter[0]["Even"], dLat, dLon);
                                                    else decodedValues = glb.DecodeSurfaceLatLongAlt((string)dvfilter[0]["Even"], (string)dvfilter[0]["Odd"], dLat, dLon);
                                                    break;
                                                }
                                            // Class 334 always passes Odd first, whatever the
                                            // current row's parity, plus the coarse ground-speed
                                            // view; its fourth and fifth results fill Vel and
                                            // Track below.
                                            case 334:
                                                {
                                                    decodedValues = UtilityCode.DecodeAirborneCoarse((string)dvfilter[0]["Odd"], (string)dvfilter[0]["Even"], dvCoarseGroundSpeed);
                                                    break;
                                                }
                                        }
                                    }
                                }
                            }
                            else
                            { }

                            // When nothing was decoded these come from the fresh five-entry array,
                            // so they hold no decoded text.
                            row["Lat"] = decodedValues[0];
                            row["Lon"] = decodedValues[1];

                            // Surface classes put the third value into Vel; all other position
                            // classes, 334 included, put it into Alt.
                            switch ((int)row["ClassId"])
                            {
                                case 158:
                                case 351:
                                case 328: { row["Vel"] = decodedValues[2]; break; }
                                default: { row["Alt"] = decodedValues[2]; break; }
                            }
                            if ((int)row["ClassId"] == 334)
                            {
                                row["Vel"] = decodedValues[3];
                                row["Track"] = decodedValues[4];
                            }
                            break;
                        }
                    default:
                        {
                            // Velocity-type classes, from the ids loaded with dtMessages:
                            // getdecodedValues returns speed, track and vertical rate as text.
                            if (VelocityClassID.Contains((int)row["ClassId"]))
                            {
                                string[] Values = getdecodedValues(row["Data"].ToString(), (int)row["ClassId"]);
                                row["Vel"] = Values[0];
                                row["Track"] = Values[1];
                                row["V/R"] = Values[2];
                            }
                            else
                                if (((int)row["ClassId"] == 157) || ((int)row["ClassId"] == 329))
                                {
                                    // Takes 48 bits from zero-based index 40 and reads them as
                                    // eight 6-bit character codes mapped by
                                    // UtilityCode.getIdentity; leading and trailing spaces are
                                    // trimmed.
                                    String strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString()).Substring(40, 48);
                                    string Identity = "";
                                    // Offsets 0, 6, up to 42 give the eight groups; a group 000001
                                    // is passed as 1.
                                    for (int xWhile = 0; xWhile < 48; xWhile += 6)
                                    {
                                        string strID = strBin.Substring(xWhile, 6);
                                        Identity += ((char)UtilityCode.getIdentity(Convert.ToInt32(strID, 2))).ToString();
                                    }
                                    row["Identity"] = Identity.Trim();
                                }
                            break;
                        }
                }
            }
            cnCe.Close();

            // ShowGrid true binds the table to the grid, adding columns in table order for the
            // virtual-mode lookup; false folds the rows into dtMerged instead.
            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                // HideGridColumns expects an ID column, which only this report's query selects.
                HideGridColumns();
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Hides bookkeeping columns of the DF17/DF18 grid and widens MaskName; the other reports
        /// hide their columns inline and do not select ID, so this method fits only this report.
        /// </summary>
        private void HideGridColumns()
        {
            dgdReport.Columns["ID"].Visible = false;
            dgdReport.Columns["MaskName"].Width = 200;
            dgdReport.Columns["SquitterID"].Visible = false;
            dgdReport.Columns["OddEven"].Visible = true;
            dgdReport.Columns["typeName"].Visible = false;
            dgdReport.Columns["size"].Visible = false;
            dgdReport.Columns["ClassTypeId"].Visible = false;
            dgdReport.Columns["defaulttplffs"].Visible = false;
            dgdReport.Columns["ClassId"].Visible = false;

        }
        /// <summary>
        /// Loads one page of messages whose MaskName is exactly DF11 for ReportDF11_1; the other
        /// PopulateReportGrid* methods follow the same query-then-decode shape with their own WHERE
        /// condition.
        /// </summary>
        private void PopulateReportGridDF11_1(bool ShowGrid,string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            // timeStamp_Diff is selected here as in every kind except UAT; the Report* method
            // moves it to the last column.
            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where maskname = 'DF11'  " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportDF11_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Adds one CA column holding a number from 0 to 7 taken from the first byte of Data, then
        /// binds or merges.
        /// </summary>
        private void ReportDF11_1(System.Data.DataTable dt, System.Windows.Forms.DataGridView dgdData, bool ShowGrid)
        {
            // Create Data COlumns
            dt.Columns.Add("CA", Type.GetType("System.String"));
            // Moved after CA is added, so timeStamp_Diff stays the last column.
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            // Each row needs at least two characters of Data; a shorter value throws, which
            // ShowReport shows in a message box and the export worker turns into a cancelled run.
            foreach (DataRow row in dt.Rows)
            {
                // Only the first two hex digits are converted, and Substring(5) keeps the last
                // three of their eight bits. Example: bits 01011101 leave 101, so CA = 5.
                String strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString().Substring(0, 2));
                strBin = strBin.Substring(5);
                row["CA"] = Convert.ToInt32(strBin, 2);
            }

            // This block, repeated in the other Report* methods, adds grid columns in table order,
            // sets the row count, keeps dtReport and hands the grid a copy; hidden columns stay in
            // both the table and the grid's column order.
            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of messages whose MaskName is exactly UF0 for ReportUF0_1.
        /// </summary>
        private void PopulateReportGridUF0_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where maskname = 'UF0'  " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportUF0_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Adds RL, AQ and BDS fields read from fixed bit positions of Data.
        /// </summary>
        private void ReportUF0_1(DataTable dt, DataGridView dgdData, bool ShowGrid)
        {
            // Create Data COlumns
            dt.Columns.Add("RL", Type.GetType("System.String"));//9
            dt.Columns.Add("AQ", Type.GetType("System.String"));//14
            dt.Columns.Add("BDS", Type.GetType("System.String"));//15-22
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                // Substring indexes are zero-based, so the "//9" style notes beside the columns
                // count bits from 1. Example: BDS bits 00010000 give 16, written "10" by X2.
                string strRL = strBin.Substring(8, 1);
                // Single bits are parsed as decimal text, giving 0 or 1.
                row["RL"] = Convert.ToInt32(strRL);
                string strAQ = strBin.Substring(13, 1);
                row["AQ"] = Convert.ToInt32(strAQ);
                string strBDS = strBin.Substring(14, 8);
                int intBDS = Convert.ToInt32(strBDS, 2);
                row["BDS"] = intBDS.ToString("X2");
            }

            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of messages whose MaskName is exactly DF0 for ReportDF0_1.
        /// </summary>
        private void PopulateReportGridDF0_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff,size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where maskname = 'DF0'  " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportDF0_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Decodes VS, CC, SL, RI and the 13-bit AC altitude field from fixed bit positions; SL and
        /// RI become integers, while VS and CC keep the single bit character.
        /// </summary>
        private void ReportDF0_1(DataTable dt, DataGridView dgdData, bool ShowGrid)
        {
            // Create Data COlumns
            dt.Columns.Add("VS", Type.GetType("System.String"));//6
            dt.Columns.Add("CC", Type.GetType("System.String"));//7
            dt.Columns.Add("SL", Type.GetType("System.String"));//9-11
            dt.Columns.Add("RI", Type.GetType("System.String"));//14-17
            dt.Columns.Add("AC", Type.GetType("System.String"));//20-32
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                string strVS = strBin.Substring(5, 1);
                // Column names resolve case-insensitively, so vs writes the VS column.
                row["vs"] = strVS;
                string strCC = strBin.Substring(6, 1);
                row["CC"] = strCC;
                string strSL = strBin.Substring(8, 3);
                int intSL = Convert.ToInt32(strSL, 2);
                row["SL"] = intSL;
                string strRI = strBin.Substring(13, 4);
                int intRI = Convert.ToInt32(strRI, 2);
                row["RI"] = intRI;
                // Zero-based bits 19 to 31 form the AC field. Example: a field with only its 0x10
                // bit set has the 0x40 bit clear and goes to BinaryAltitude.
                string val = strBin.Substring(19, 13); //AC
                ushort sVal = Convert.ToUInt16(val, 2);
                // 0x40 and 0x10 test the M and Q bits of the 13-bit Mode S altitude code. With M
                // set the altitude cell stays empty; with Q clear ConvertQBitZeroToAltitude
                // converts the code, otherwise BinaryAltitude does, and the "0" format rounds
                // either result to a whole number.
                if ((sVal & 0x40) == 0)
                {
                    if ((sVal & 0x10) == 0)
                        row["AC"] = UtilityCode.ConvertQBitZeroToAltitude(Convert.ToUInt16(val, 2)).ToString("0");
                    else
                        row["AC"] = UtilityCode.BinaryAltitude(sVal).ToString("0");
                }

            }

            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of messages whose first five MaskName characters are UF16 and a space;
        /// SQL substring counts from 1.
        /// </summary>
        private void PopulateReportGridUF16_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where substring(maskname, 1, 5) = 'UF16 '  " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportUF16_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Decodes UF16 messages with field layouts from MSMessages instead of fixed positions: one
        /// string column per distinct field name, then each row is cut up by the layout rows of its
        /// own class id.
        /// </summary>
        private void ReportUF16_1(DataTable dt, DataGridView dgdData, bool ShowGrid)
        {
            DataTable dtMSMessages = new DataTable();

            dtMSMessages = getUF_DF16MSMessagesDataTableColumns("UF");
            // Moved to the end before the field columns are added, so the decoded fields follow it
            // in the grid.
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);
            // Create Data Columns
            foreach (DataRow row in dtMSMessages.Rows)
            {
                // A field name shared by several classes gets one column; SPARE and UF fields get
                // none.
                if (!ColumnExist(dt, row["ColName"].ToString()) && ((row["ColName"].ToString() != "SPARE")) && (row["ColName"].ToString() != "UF") )

                    dt.Columns.Add(row["ColName"].ToString(), Type.GetType("System.String"));
        
            }

            DataView dvMSMessages = new DataView(dtMSMessages);
            int intStartBit = 0;
            int intMaxBits = 0;
            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                // Only this row's class layout applies; a row whose class has no layout rows keeps
                // empty field columns.
                dvMSMessages.RowFilter = "ClassId = " + row["ClassId"];
                foreach (DataRowView rDr in dvMSMessages)
                {
                    intStartBit = (int)rDr["StartBit"];
                    intMaxBits = (int)rDr["MaxBits"];
                    // D and L fields become numbers, H fields go through atgcoding.GetHexFormat,
                    // and any other format keeps the raw bit text. Example: a D field with bits
                    // 101 stores 5, an unlisted format stores 101 as text.
                    if ((rDr["Format"].ToString() == "D") || (rDr["Format"].ToString() == "L"))
                    {
                        // StartBit in the layout rows counts from 1, hence the -1. Example:
                        // StartBit 9 with MaxBits 4 reads Substring(8, 4). StartBit + MaxBits - 1
                        // must not exceed the bit string length.
                        long Value = Convert.ToInt64(strBin.Substring(intStartBit - 1, intMaxBits), 2);
                        row[rDr["ColName"].ToString()] = Value;
                    }
                    else
                        if (rDr["Format"].ToString() == "H")
                        {
                            atgcoding atgFormatHex = new atgcoding();
                            row[rDr["ColName"].ToString()] = atgFormatHex.GetHexFormat(strBin.Substring(intStartBit - 1, intMaxBits));
                        }
                        else
                            row[rDr["ColName"].ToString()] = strBin.Substring(intStartBit - 1, intMaxBits);
                }
            }
            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }
        /// <summary>
        /// Loads one page of DF16 messages: defaulttplffs 16 with a ClassTypeId of 10, 1, 9 or 24.
        /// </summary>
        private void PopulateReportGridDF16_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where defaulttplffs = 16 AND ClassTypeId IN (10, 1, 9, 24) " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportDF16_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Decodes DF16 with the class 50 layout, limited to fields starting before bit 33; works
        /// like ReportUF16_1 except that an AC field is decoded as an altitude.
        /// </summary>
        private void ReportDF16_1(DataTable dt, DataGridView dgdData, bool ShowGrid)
        {
            DataTable dtMSMessages = new DataTable();
            dtMSMessages = getUF_DF16MSMessagesDataTableColumns("DF");
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);
            // Create Data Columns
            foreach (DataRow row in dtMSMessages.Rows)
            {
                if (!ColumnExist(dt, row["ColName"].ToString()) && ((row["ColName"].ToString() != "SPARE")) && (row["ColName"].ToString() != "UF"))

                    dt.Columns.Add(row["ColName"].ToString(), Type.GetType("System.String"));
            }

            DataView dvMSMessages = new DataView(dtMSMessages);
            int intStartBit = 0;
            int intMaxBits = 0;
            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                dvMSMessages.RowFilter = "ClassId = " + row["ClassId"];
                foreach (DataRowView rDr in dvMSMessages)
                {
                    intStartBit = (int)rDr["StartBit"];
                    intMaxBits = (int)rDr["MaxBits"];
                    if ((rDr["Format"].ToString() == "D") || (rDr["Format"].ToString() == "L"))
                    {
                        long Value = Convert.ToInt64(strBin.Substring(intStartBit - 1, intMaxBits), 2);
                        // For AC the plain number computed above is set aside; the altitude rules
                        // of ReportDF0_1 apply, and with the M bit set the cell stays empty.
                        if (rDr["ColName"].ToString() == "AC")
                        {
                            // Reads the fixed zero-based bits 19 to 31, not the layout's StartBit
                            // and MaxBits.
                            string val = strBin.Substring(19, 13);
                            ushort sVal = Convert.ToUInt16(val, 2);
                            if ((sVal & 0x40) == 0)
                            {
                                if ((sVal & 0x10) == 0)
                                    row[rDr["ColName"].ToString()] = UtilityCode.ConvertQBitZeroToAltitude(Convert.ToUInt16(val, 2)).ToString("0");
                                else
                                    row[rDr["ColName"].ToString()] = UtilityCode.BinaryAltitude(sVal).ToString("0");
                            }
                        }
                        else
                            row[rDr["ColName"].ToString()] = Value;
                    }
                    else
                        if (rDr["Format"].ToString() == "H")
                        {
                            atgcoding atgFormatHex = new atgcoding();
                            row[rDr["ColName"].ToString()] = atgFormatHex.GetHexFormat(strBin.Substring(intStartBit - 1, intMaxBits));
                        }
                        else
                            row[rDr["ColName"].ToString()] = strBin.Substring(intStartBit - 1, intMaxBits);
                }
            }
            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads UF16 and DF16 rows of one page together, using the union of the two conditions
        /// above.
        /// </summary>
        private void PopulateReportGridUF_DF16_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where (substring(maskname, 1, 5) = 'UF16 ' OR (defaulttplffs = 16 AND ClassTypeId IN (10, 1, 9, 24)) )" +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportUF_DF16_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Decodes the combined UF16/DF16 page with the layouts of classes 46, 52 and 50 together;
        /// each row still uses only its own class's layout.
        /// </summary>
        private void ReportUF_DF16_1(DataTable dt, DataGridView dgdData, bool ShowGrid)
        {
            DataTable dtMSMessages = new DataTable();

            // The layout query orders class 46 first, then 52, then 50, which fixes the order in
            // which the field columns are added.
            dtMSMessages = getUF_DF16MSMessagesDataTableColumns("UF_DF");
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);
            // Create Data Columns
            foreach (DataRow row in dtMSMessages.Rows)
            {
                if (!ColumnExist(dt, row["ColName"].ToString()) && ((row["ColName"].ToString() != "SPARE")) && (row["ColName"].ToString() != "UF"))

                    dt.Columns.Add(row["ColName"].ToString(), Type.GetType("System.String"));
            }

            DataView dvMSMessages = new DataView(dtMSMessages);
            int intStartBit = 0;
            int intMaxBits = 0;
            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                dvMSMessages.RowFilter = "ClassId = " + row["ClassId"];
                foreach (DataRowView rDr in dvMSMessages)
                {
                    intStartBit = (int)rDr["StartBit"];
                    intMaxBits = (int)rDr["MaxBits"];
                    if ((rDr["Format"].ToString() == "D") || (rDr["Format"].ToString() == "L"))
                    {
                        long Value = Convert.ToInt64(strBin.Substring(intStartBit - 1, intMaxBits), 2);
                        if (rDr["ColName"].ToString() == "AC")
                        {
                            // Here AC is read at the layout's position, unlike ReportDF16_1.
                            string val = strBin.Substring(intStartBit-1, intMaxBits);
                            ushort sVal = Convert.ToUInt16(val, 2);
                            if ((sVal & 0x40) == 0)
                            {
                                if ((sVal & 0x10) == 0)
                                    row[rDr["ColName"].ToString()] = UtilityCode.ConvertQBitZeroToAltitude(Convert.ToUInt16(val, 2)).ToString("0");
                                else
                                    row[rDr["ColName"].ToString()] = UtilityCode.BinaryAltitude(sVal).ToString("0");
                            }
                        }
                        else
                            row[rDr["ColName"].ToString()] = Value;
                    }
                    else
                        if (rDr["Format"].ToString() == "H")
                        {
                            atgcoding atgFormatHex = new atgcoding();
                            row[rDr["ColName"].ToString()] = atgFormatHex.GetHexFormat(strBin.Substring(intStartBit - 1, intMaxBits));
                        }
                        else
                            row[rDr["ColName"].ToString()] = strBin.Substring(intStartBit - 1, intMaxBits);
                }
            }
            // Merge mode returns early; otherwise the table is bound to the grid as in the other
            // Report* methods.
            if (!ShowGrid)
            {
                MergeDataTables(dt);
                return;
            }
            
            // Add the columns to the dgdReport Grid
            for (int x = 0; x <= dt.Columns.Count - 1; x++)
            {
                dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
            }
            dgdReport.RowCount = dt.Rows.Count;
            dtReport = dt;
            dtGrid = dt.Copy();
            dgdData.Columns["SquitterID"].Visible = false;
            dgdData.Columns["typeName"].Visible = false;
            dgdData.Columns["size"].Visible = false;
            dgdData.Columns["ClassTypeId"].Visible = false;
            dgdData.Columns["defaulttplffs"].Visible = false;
            dgdData.Columns["ClassId"].Visible = false;
        }

        /// <summary>
        /// Loads one page of a UF4, UF5, UF11, UF20 or UF21 kind; the UF argument is both the SQL
        /// match on the first five MaskName characters and the layout key.
        /// </summary>
        private void PopulateReportGridUF5_1(bool ShowGrid, string UF, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                     " where substring(maskname, 1, 5) = '" + UF + "'  " +
                             range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportUF4_5_1(dt, dgdReport, ShowGrid, UF);
        }

        /// <summary>
        /// Decodes the chosen uplink kind with its MSMessages layout, cutting fields the same way
        /// as ReportUF16_1.
        /// </summary>
        private void ReportUF4_5_1(DataTable dt, DataGridView dgdData, bool ShowGrid, string UF)
        {
            DataTable dtMSMessages = new DataTable();
            // Only the five names the callers pass have a layout query; any other name leaves the
            // query text empty.
            dtMSMessages = getUF5MSMessagesDataTableColumns(UF);


            // Create Data Columns
            foreach (DataRow row in dtMSMessages.Rows)
            {
                if (!ColumnExist(dt, row["ColName"].ToString()) && ((row["ColName"].ToString() != "SPARE")) && (row["ColName"].ToString() != "UF"))

                    dt.Columns.Add(row["ColName"].ToString(), Type.GetType("System.String"));
            }

            // Moved after the field columns are added, so here timeStamp_Diff ends up last, unlike
            // the UF16 and DF16 reports.
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            DataView dvMSMessages = new DataView(dtMSMessages);
            int intStartBit = 0;
            int intMaxBits = 0;
            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                dvMSMessages.RowFilter = "ClassId = " + row["ClassId"];
                foreach (DataRowView rDr in dvMSMessages)
                {
                    intStartBit = (int)rDr["StartBit"];
                    intMaxBits = (int)rDr["MaxBits"];
                    if ((rDr["Format"].ToString() == "D") || (rDr["Format"].ToString() == "L"))
                    {
                        long Value = Convert.ToInt64(strBin.Substring(intStartBit - 1, intMaxBits), 2);
                        row[rDr["ColName"].ToString()] = Value;
                    }
                    else
                        if (rDr["Format"].ToString() == "H")
                        {
                            atgcoding atgFormatHex = new atgcoding();
                            row[rDr["ColName"].ToString()] = atgFormatHex.GetHexFormat(strBin.Substring(intStartBit - 1, intMaxBits));
                        }
                        else
                            row[rDr["ColName"].ToString()] = strBin.Substring(intStartBit - 1, intMaxBits);
                }
            }
            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of messages whose MaskName is exactly DF20 for ReportDF20_1.
        /// </summary>
        private void PopulateReportGridDF20_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff,size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                     " where maskname = 'DF20'  " +
                     range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportDF20_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Decodes FS, DR, UM and the AC altitude of DF20 from fixed bits, using the altitude rules
        /// of ReportDF0_1.
        /// </summary>
        private void ReportDF20_1(System.Data.DataTable dt, System.Windows.Forms.DataGridView dgdData, bool ShowGrid)
        {
            // Create Data COlumns
            dt.Columns.Add("FS", Type.GetType("System.String"));//6
            dt.Columns.Add("DR", Type.GetType("System.String"));//8
            dt.Columns.Add("UM", Type.GetType("System.String"));//14
            dt.Columns.Add("AC", Type.GetType("System.String"));//20-32
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                // Zero-based bit ranges: FS 5 to 7, DR 8 to 12, UM 13 to 18. Example: FS bits 101
                // give 5; fs resolves case-insensitively to the FS column.
                string strFS = strBin.Substring(5, 3);
                int intFS = Convert.ToInt32(strFS, 2);
                row["fs"] = intFS;
                string strDR = strBin.Substring(8, 5);
                int intDR = Convert.ToInt32(strDR, 2);
                row["DR"] = intDR;
                string strUM = strBin.Substring(13, 6);
                int intUM = Convert.ToInt32(strUM, 2);
                row["UM"] = intUM;
                string val = strBin.Substring(19, 13); //AC
                ushort sVal = Convert.ToUInt16(val, 2);
                if ((sVal & 0x40) == 0)
                {
                    if ((sVal & 0x10) == 0)
                        row["AC"] = UtilityCode.ConvertQBitZeroToAltitude(Convert.ToUInt16(val, 2)).ToString("0");
                    else
                        row["AC"] = UtilityCode.BinaryAltitude(sVal).ToString("0");
                }
            }

            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of messages whose MaskName is exactly DF21 for ReportDF21_1.
        /// </summary>
        private void PopulateReportGridDF21_1(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff,size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                     " where maskname = 'DF21'  " +
                     range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            ReportDF21_1(dt, dgdReport, ShowGrid);
        }

        /// <summary>
        /// Like ReportDF20_1, but the 13 bits after UM are kept as a bit string in a column whose
        /// name is ID followed by a space.
        /// </summary>
        private void ReportDF21_1(System.Data.DataTable dt, System.Windows.Forms.DataGridView dgdData, bool ShowGrid)
        {
            // Create Data COlumns
            dt.Columns.Add("FS", Type.GetType("System.String"));//6
            dt.Columns.Add("DR", Type.GetType("System.String"));//8
            dt.Columns.Add("UM", Type.GetType("System.String"));//14
            // The trailing space keeps this column distinct from the ID name that MergeDataTables
            // skips, so its value reaches the merged Data text.
            dt.Columns.Add("ID ", Type.GetType("System.String"));//20-32
            dt.Columns["timeStamp_Diff"].SetOrdinal(dt.Columns.Count - 1);

            foreach (DataRow row in dt.Rows)
            {
                string strBin = UtilityCode.HexStringToBinaryString(row["Data"].ToString());
                string strFS = strBin.Substring(5, 3);
                int intFS = Convert.ToInt32(strFS, 2);
                row["fs"] = intFS;
                string strDR = strBin.Substring(8, 5);
                int intDR = Convert.ToInt32(strDR, 2);
                row["DR"] = intDR;
                string strUM = strBin.Substring(13, 6);
                int intUM = Convert.ToInt32(strUM, 2);
                row["UM"] = intUM;
                string strID = strBin.Substring(19, 13); //ID
                row["ID "] = strID;
            }

            if (ShowGrid)
            { // Add the columns to the dgdReport Grid
                for (int x = 0; x <= dt.Columns.Count - 1; x++)
                {
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
                }
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }

        /// <summary>
        /// Loads one page of rows matched by a list of ClassTypeId and ClassId conditions or
        /// defaulttplffs 19; the rows are merged without decoding, and with ShowGrid true nothing
        /// happens.
        /// </summary>
        private void PopulateReportGridOther(bool ShowGrid, string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, timeStamp_Diff, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                     "where " + 
	                    "((ClassTypeId >= 14 AND ClassTypeId <= 22) OR " + 
	                    "ClassTypeId = 0 OR " + 
	                    "((ClassTypeId = 2) and ((ClassId = 22) or (ClassId = 23)or (ClassId = 315) ))  or " + 
	                    "defaulttplffs = 19 or " +
	                    "((ClassTypeId = 1) and (classid = 316)) or " +
	                    "((ClassTypeId = 11) and (classid = 313)) or " +
	                    "((ClassTypeId = 8) and (classid = 314)) OR ClassTypeId = 24 OR (ClassTypeId >= 5 AND  ClassTypeId <= 7)) " + range + " order by masterdata.timestamp ";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();
            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            cnCe.Close();

            // No Report* step here, so merged rows carry only plain selected columns such as AA,
            // Ant and timeStamp_Diff in their Data text.
            if (!ShowGrid)
            {
                MergeDataTables(dt);
            }
        }
        
        /// <summary>
        /// Loads one page of rows whose typeName contains UAT surrounded by spaces and, when any
        /// are found, hands them to ReportUAT together with the still-open connection.
        /// </summary>
        private void PopulateReportUAT(bool ShowGrid,string range)
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;

            // This query does not select timeStamp_Diff, so UAT rows carry no time difference in
            // merged output.
            strSQL = "select masterdata.SquitterID, typeName, MaskName, AA, Ant, data, timeStamp, size, ClassTypeId,  defaulttplffs, ClassId from masterdata " +
                    " where PATINDEX('% UAT %', typeName) <> 0 " +
                    range + "order by masterdata.timestamp";

            cmCe.CommandText = strSQL;
            // Create Data COlumns
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            
            // An empty page closes the connection and returns at once, leaving the grid, dtReport
            // and dtGrid untouched.
            if (dt.Rows.Count <= 0)
            {
                cnCe.Close();
                return;
            }
            
            // The open connection passes on; getUATDecodedDataTable closes it.
            ReportUAT(dt, dgdReport, ShowGrid,cnCe);
        }

        /// <summary>
        /// Decodes the UAT rows, then binds or merges them; in grid mode the decoder step has
        /// already added the grid columns, so only the row count, tables and hidden columns are set
        /// here.
        /// </summary>
        private void ReportUAT(DataTable dt, DataGridView dgdData, bool ShowGrid,SqlCeConnection cnCe)
        {
            
            dt = getUATDecodedDataTable(dt, cnCe,ShowGrid);

            if (ShowGrid)
            {
                dgdReport.RowCount = dt.Rows.Count;
                dtReport = dt;
                dtGrid = dt.Copy();
                dgdData.Columns["SquitterID"].Visible = false;
                dgdData.Columns["typeName"].Visible = false;
                dgdData.Columns["size"].Visible = false;
                dgdData.Columns["ClassTypeId"].Visible = false;
                dgdData.Columns["defaulttplffs"].Visible = false;
                dgdData.Columns["ClassId"].Visible = false;
                // Address, Ant/Gen and TimeStamp are template columns; they are hidden here and
                // skipped by MergeDataTables.
                dgdData.Columns["Address"].Visible = false;
                dgdData.Columns["Ant/Gen"].Visible = false;
                dgdData.Columns["TimeStamp"].Visible = false;
            }
            else
            {
                MergeDataTables(dt);
            }
        }
        /// <summary>
        /// Widens the UAT page with the decoder's report columns and fills them row by row: the
        /// decoder appends to its template table, and the last template row is copied into the
        /// matching source row by column name.
        /// </summary>
        private DataTable getUATDecodedDataTable(DataTable dt, SqlCeConnection cnCe, bool ShowGrid)
        {
            UATdecoding.CUatDecoder decoder= new UATdecoding.CUatDecoder();
            decoder.UatDecoderConn = cnCe;
            DataTable template = decoder.getReportTable();
            foreach (DataColumn dcRes in template.Columns)
            {
                bool lNoExiste = true;
                for (int i = 0; i <= dt.Columns.Count - 1; i++)
                {
                    // Names compare with ==, so case counts; a template column differing only by
                    // case from an existing one counts as new.
                    if (dcRes.ColumnName == dt.Columns[i].ColumnName)
                    {
                        lNoExiste = false; break;
                    }
                }
                if (lNoExiste) dt.Columns.Add(dcRes.ColumnName, Type.GetType("System.String"));
            }
            // Add the columns to the dgdReport Grid
            if (ShowGrid)
            {
            // Grid columns are added before decoding, in the widened table's order, so the
            // virtual-mode lookup lines up.
            for (int x = 0; x <= dt.Columns.Count - 1; x++)
                    dgdReport.Columns.Add(dt.Columns[x].ColumnName, dt.Columns[x].ColumnName);
            }

            foreach (DataRow row in dt.Rows)
            {
                try
                {
                    // Timestamp, mask name, antenna and raw hex go in, and the template is passed
                    // by reference for the decoder to append to.
                    decoder.decodeFrameIntoReport(row["timeStamp"].ToString(), row["MaskName"].ToString(), row["Ant"].ToString(), row["data"].ToString(), ref template);
                    // An empty template after a call ends the whole loop, leaving every later row
                    // undecoded.
                    if (template.Rows.Count > 0)
                    {
                        for (int i = 0; i <= template.Columns.Count - 1; i++)
                            row[template.Columns[i].ColumnName] = template.Rows[template.Rows.Count - 1][i].ToString();
                    }
                    else
                    {
                        break;
                        }
                    }
                    catch (Exception ex)
                    {
                        // A row that fails to decode is left as it was and the loop moves on.
                        string strEx = ex.Message;
                    }
                }
                
            
            // Closes the connection received from PopulateReportUAT.
            if (cnCe.State == System.Data.ConnectionState.Open) cnCe.Close();
            return dt;
        }

        /// <summary>
        /// Case-sensitive name test used before adding layout columns, so a field name repeated
        /// across classes is added once.
        /// </summary>
        private bool ColumnExist(DataTable dt,string colName)
        {
            bool exist = false;
                foreach (DataColumn col in dt.Columns)
                {
                    if (col.ColumnName == colName)
                    {
                        exist = true;
                        break;
                    }
                }

            return exist;
        }

        /// <summary>
        /// Builds the layout table (class id, field name, start bit, bit count, format) for UF16
        /// (classes 46 and 52), DF16 (class 50, fields starting before bit 33) or, for any other
        /// argument, all three classes.
        /// </summary>
        private DataTable getUF_DF16MSMessagesDataTableColumns(string TypeName)
        {
            // Create data columns
            DataTable dt = new DataTable();
            dt.Columns.Add("ClassId", Type.GetType("System.Int32"));
            dt.Columns.Add("ColName", Type.GetType("System.String"));
            dt.Columns.Add("StartBit", Type.GetType("System.Int32"));
            dt.Columns.Add("MaxBits", Type.GetType("System.Int32"));
            dt.Columns.Add("Format", Type.GetType("System.String"));
            // Populate data rows
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            if (TypeName == "UF")
            {
                strSQL = "select * from MSMessages WHERE (COLNAME <> 'UF' AND COLNAME <> 'SPARE') AND (CLASS_ID = 46 OR CLASS_ID = 52)";
            }
            else
                if (TypeName == "DF")
                {
                    strSQL = "select * from MSMessages WHERE (COLNAME <> 'DF' AND COLNAME <> 'SPARE') AND (CLASS_ID = 50 AND STARTBIT < 33)";
                }
                else
                {
                    //UF_DF
                    strSQL = "select *, case class_id when 46 then 1 when 52 then 2 else 3 end  as sortfield from MSMessages WHERE (COLNAME <> 'UF'  AND COLNAME <> 'DF' AND COLNAME <> 'SPARE') AND (CLASS_ID = 46 OR CLASS_ID = 52 OR CLASS_ID = 50) ORDER BY sortfield";
                }

            cmCe.CommandText = strSQL;
            cnCe.Open();
            SqlCeDataReader cnCedr = cmCe.ExecuteReader();
            while (cnCedr.Read())
            {
                DataRow drRow = dt.NewRow();
                drRow["ClassId"] = (int)cnCedr["CLASS_ID"];
                // A MU- prefix is removed, so MU-XX and XX share one column.
                drRow["ColName"] = cnCedr["COLNAME"].ToString().Replace("MU-","");
                // The text values convert into the Int32 columns on assignment.
                drRow["StartBit"] = cnCedr["StartBit"].ToString();
                drRow["MaxBits"] = cnCedr["MaxBits"].ToString();
                drRow["Format"] = cnCedr["Format"].ToString().Trim();
                dt.Rows.Add(drRow);
            }
            cnCedr.Close();
            cnCe.Close();
            return dt;
        }

        /// <summary>
        /// Same layout table for UF4, UF5, UF11, UF20 and UF21, each mapped to one MSMessages class
        /// id; UF and AP fields, for UF11 also SPARE, and rows with a negative start bit are left
        /// out.
        /// </summary>
        private DataTable getUF5MSMessagesDataTableColumns(string TypeName)
        {
            // Create data columns
            DataTable dt = new DataTable();
            dt.Columns.Add("ClassId", Type.GetType("System.Int32"));
            dt.Columns.Add("ColName", Type.GetType("System.String"));
            dt.Columns.Add("StartBit", Type.GetType("System.Int32"));
            dt.Columns.Add("MaxBits", Type.GetType("System.Int32"));
            dt.Columns.Add("Format", Type.GetType("System.String"));
            // Populate data rows
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = string.Empty;
            switch (TypeName)
            {
                case "UF5": strSQL = "select * from MSMessages WHERE (STARTBIT > -1 AND COLNAME <> 'UF' AND COLNAME <> 'AP') AND (CLASS_ID = 28)";
                    break;
                case "UF4": strSQL = "select * from MSMessages WHERE (STARTBIT > -1 AND COLNAME <> 'UF' AND COLNAME <> 'AP') AND (CLASS_ID = 27)";
                    break;
                case "UF11": strSQL = "select * from MSMessages WHERE (STARTBIT > -1 AND COLNAME <> 'UF'  AND COLNAME <> 'AP' AND COLNAME <> 'SPARE') AND (CLASS_ID = 29)";
                    break;
                case "UF20": strSQL = "select * from MSMessages WHERE (STARTBIT > -1 AND COLNAME <> 'UF' AND COLNAME <> 'AP') AND (CLASS_ID = 51)";
                    break;
                case "UF21": strSQL = "select * from MSMessages WHERE (STARTBIT > -1 AND COLNAME <> 'UF'  AND COLNAME <> 'AP') AND (CLASS_ID = 48)";
                    break;
            }

            cmCe.CommandText = strSQL;
            cnCe.Open();
            SqlCeDataReader cnCedr = cmCe.ExecuteReader();
            while (cnCedr.Read())
            {
                DataRow drRow = dt.NewRow();
                drRow["ClassId"] = (int)cnCedr["CLASS_ID"];
                drRow["ColName"] = cnCedr["COLNAME"].ToString().Replace("MU-", "");
                drRow["StartBit"] = cnCedr["StartBit"].ToString();
                drRow["MaxBits"] = cnCedr["MaxBits"].ToString();
                drRow["Format"] = cnCedr["Format"].ToString().Trim();
                dt.Rows.Add(drRow);
            }
            cnCedr.Close();
            cnCe.Close();
            return dt;
        }

        /// <summary>
        /// Turns each row of a decoded page into one dtMerged row: time, type and mask name, raw
        /// hex, and a Data text of name=value pairs, then writes it to swAll when an export is
        /// running.
        /// </summary>
        private void MergeDataTables(DataTable dtSource)
        {
            foreach (DataRow rowSource in dtSource.Rows)
            {
                DataRow newRow = dtMerged.NewRow();
                newRow["TimeStamp"] = rowSource["timeStamp"];
                newRow["typeName"] = rowSource["typeName"];
                newRow["MaskName"] = rowSource["MaskName"];
                newRow["RawData"] = rowSource["Data"];

                string strDataColumns = string.Empty;
                string strDataTime = string.Empty;
                for (int x = 0; x <= dtSource.Columns.Count - 1; x++)
                {
                    // Bookkeeping columns and the ones already copied stay out of the Data text.
                    if ((dtSource.Columns[x].ColumnName != "SquitterID") &&
                        (dtSource.Columns[x].ColumnName != "timeStamp") &&
                        (dtSource.Columns[x].ColumnName != "typeName") &&
                        (dtSource.Columns[x].ColumnName != "ID") &&
                        (dtSource.Columns[x].ColumnName != "MaskName") &&
                        (dtSource.Columns[x].ColumnName != "Data") &&
                        (dtSource.Columns[x].ColumnName != "size") &&
                        (dtSource.Columns[x].ColumnName != "ClassTypeId") &&
                        (dtSource.Columns[x].ColumnName != "defaulttplffs") &&
                        (dtSource.Columns[x].ColumnName != "ClassId"))
                    {// Filter out

                        // Empty values stay out too; DBNull converts to an empty string, so unset
                        // decoded columns vanish. Address, TimeStamp and Ant/Gen come from the UAT
                        // template.
                        if ((rowSource[dtSource.Columns[x].ColumnName] != null) &&
                            (rowSource[dtSource.Columns[x].ColumnName].ToString() != string.Empty) &&
                            (dtSource.Columns[x].ColumnName != "Address") &&
                            (dtSource.Columns[x].ColumnName != "TimeStamp") &&
                            (dtSource.Columns[x].ColumnName != "Ant/Gen"))
                        { 
                            // Ant, OddEven and timeStamp_Diff are collected apart and appended
                            // after the decoded fields. Example: a DF11 row gives
                            // "AA=ABC,CA=5,Ant=1,timeStamp_Diff=12" once the trailing delimiter is
                            // cut.
                            if ((dtSource.Columns[x].ColumnName == "Ant") || (dtSource.Columns[x].ColumnName == "OddEven") || (dtSource.Columns[x].ColumnName == "timeStamp_Diff"))
                                strDataTime += dtSource.Columns[x].ColumnName + "=" + rowSource[dtSource.Columns[x].ColumnName] + DLM;
                            else
                                strDataColumns += dtSource.Columns[x].ColumnName + "=" + rowSource[dtSource.Columns[x].ColumnName] + DLM;
                        }
                    }
                }
                
                

                // When the pairs include AA and a later AP field, everything from AP on is cut,
                // keeping the comma before it. Example: AA=ABC,X=1,AP=FF,Y=2, becomes AA=ABC,X=1,
                // before the Ant, OddEven and timeStamp_Diff pairs are added.
                if (strDataColumns.IndexOf("AA=") >= 0)
                    if (strDataColumns.IndexOf(",AP=") > 0)
                        strDataColumns = strDataColumns.Substring(0, strDataColumns.IndexOf(",AP") + 1);
                strDataColumns += strDataTime;
                // The last character is the trailing delimiter; a row with no pairs keeps an empty
                // Data.
                if (strDataColumns != string.Empty)
                    newRow["Data"] = strDataColumns.Substring(0, strDataColumns.Length - 1);
                else
                    newRow["Data"] = strDataColumns;

                dtMerged.Rows.Add(newRow);

                // Writing each row here means an export holds only one page's rows in memory.
                if (swAll != null)
                    ExportAllData(swAll, dtMerged, newRow);
            }
        }

        private void InitProgresBar(DataTable dt)
        {
           
        }

        /// <summary>
        /// Runs on the worker thread; cancellation and failure both reach RunWorkerCompleted
        /// through e.Cancel.
        /// </summary>
        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            WriteToAlldata(e);
        }

        /// <summary>
        /// In console mode, reports the outcome to the TCP server when connected and exits;
        /// interactively, restores the controls, sets the status text and reloads the current page,
        /// since the export cleared the tables.
        /// </summary>
        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (ConsoleApp)
            {  
                if (IsConnected)
                {
                    // e.Cancelled is true when WriteToAlldata set e.Cancel, which happens on
                    // cancellation and on any exception caught in its try block.
                    if (!e.Cancelled)
                        UtilityCode.sendDataToTcpServer("File created succesfully at: " + DateTime.Now.ToString(), client);
                    else
                        UtilityCode.sendDataToTcpServer("File creation error.", client);

                    client.Close();
                }

                // Console runs end here whatever the outcome.
                Application.Exit();
            }
            else
            {
                ToggleControls(true);
                if (e.Cancelled)
                    lblRows.Text = "Export cancelled...";
                else
                    lblRows.Text = "Export completed...";

                ShowReport(true);
            }
        }

        
        /// <summary>
        /// Counts all MasterData rows; a null result leaves 0.
        /// </summary>
        private int getTotalRows()
        {
            int rows = 0;

            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            cmCe.CommandText = "select count(*) from masterdata";
            cnCe.Open();
            object objScalar = cmCe.ExecuteScalar();
            cnCe.Close();
            if (objScalar != null)
                rows = (int)objScalar;
            return rows;
        }

        /// <summary>
        /// Writes one dtMerged row as a line of DLM-joined values in column order, after replacing
        /// typeName with its direction alias and prefixing RawData with 0x.
        /// </summary>
        private void ExportAllData(StreamWriter sw, DataTable dt, DataRow row)
        {
            string rowValue = string.Empty;
            foreach (DataColumn column in dt.Columns)
            {
                // Names bookkeeping columns to leave out of the line.
                if (column.ColumnName == "SquitterID" || column.ColumnName == "ID" || column.ColumnName == "OddEven" || column.ColumnName == "size" || column.ColumnName == "ClassTypeId" || column.ColumnName == "defaulttplffs" || column.ColumnName == "ClassId") continue;
                // Runs for each column, but the alias is settled on the first pass, before
                // typeName is written; the same first-match rules as in ShowReport apply.
                if (row["typeName"].ToString().Contains("UUT") && !row["typeName"].ToString().Contains("UAT"))
                    row["Typename"] = "UUT";
                else
                    if (row["typeName"].ToString().Contains("TTG"))
                        row["Typename"] = "INTR";
                    else
                        if (row["typeName"].ToString().Contains("UAT"))
                            row["Typename"] = "UAT";
                // The prefix is written into the row itself, so dtMerged keeps it. Example: ABC123
                // becomes 0xABC123.
                if (column.ColumnName == "RawData")
                    row[column.ColumnName] = "0x" + row[column.ColumnName];
                rowValue += row[column.ColumnName] + DLM;
            }
            // Drops the trailing delimiter.
            sw.WriteLine(rowValue.Substring(0, rowValue.Length - 1));
        }


        /// <summary>
        /// Worker body for every export. For each page it runs the chosen kind in merge mode, so
        /// rows reach the file through MergeDataTables and swAll; afterwards it reads the file
        /// back, sorts the lines and rewrites it with a header. Any exception, including the one
        /// thrown on cancellation, marks the run cancelled.
        /// </summary>
        public void WriteToAlldata(DoWorkEventArgs e)
        {
            Application.DoEvents();
            DateTime dtInit = DateTime.Now;

            try
            {
                dtReport.Rows.Clear();

                // Get the report Type selected
                int reportType;
                if (!ConsoleApp)
                {
                    // Interactive exports use the first checked item, or All when nothing is
                    // checked.
                    reportType = checkedListReportOptions.Items.Count - 1;
                    for (int x = 0; x <= checkedListReportOptions.Items.Count - 1; x++)
                    {
                        if (checkedListReportOptions.GetItemChecked(x))
                        {
                            reportType = x;
                            break;
                        }
                    }
                }
                else
                {
                    reportType = reportTypeArgument;
                }
                
                

                // One pass per page fragment; the tables are cleared at the start of each pass so
                // only the current page is held.
                for (int x = 0; x <= ranges.Count - 1; x++)
                {
                    dtGrid.Rows.Clear();
                    dtMerged.Rows.Clear();

                    string strArrange = ranges[x].ToString();
                    // UI updates go through BeginInvoke because this loop runs on the worker
                    // thread.
                    this.BeginInvoke((EventHandler)delegate
                        {
                            ToggleControls(false);
                            statusProgressBar.Minimum = 0;
                            // Three steps are added beyond the page count, so the bar never
                            // reaches its maximum during the page loop.
                            statusProgressBar.Maximum = ranges.Count+3;
                            statusProgressBar.Value = x;
                            lblRows.Text = "Exporting Page: " + (x+1) + " of " + ranges.Count;
                        });

                    switch (reportType)
                    {
                        case 0:
                            {
                                PopulateReportGridDF17_1(false, 17, strArrange);
                                // Cancellation is checked only between kinds, so a running query
                                // finishes first; the throw jumps to the catch, which sets
                                // e.Cancel.
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 1:
                            {
                                PopulateReportGridDF11_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 2:
                            {
                                PopulateReportGridUF0_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 3:
                            {
                                PopulateReportGridDF0_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 4:
                            {
                                PopulateReportGridUF16_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 5:
                            {
                                PopulateReportGridDF16_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 6:
                            {
                                PopulateReportGridUF_DF16_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 7:
                            {
                                PopulateReportGridDF17_1(false, 18, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 8:
                            {
                                PopulateReportGridUF5_1(false, "UF4", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 9:
                            {
                                PopulateReportGridUF5_1(false, "UF5", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 10:
                            {
                                PopulateReportGridUF5_1(false, "UF11", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 11:
                            {
                                PopulateReportGridUF5_1(false, "UF20", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 12:
                            {
                                PopulateReportGridUF5_1(false, "UF21", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 13:
                            {
                                PopulateReportGridDF20_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 14:
                            {
                                PopulateReportGridDF21_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 15:
                            {
                                PopulateReportUAT(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                        case 16:
                            {
                                PopulateReportGridDF17_1(false, 17, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF17_1(false, 18, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF11_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF0_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF0_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF16_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF16_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF5_1(false, "UF4", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF5_1(false, "UF5", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF5_1(false, "UF11", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF5_1(false, "UF20", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridUF5_1(false, "UF21", strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF20_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridDF21_1(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportGridOther(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                PopulateReportUAT(false, strArrange);
                                if (bw.CancellationPending) throw new Exception();
                                break;
                            }
                    }

                }

                // Closing flushes every merged row before the file is read back.
                swAll.Close();

                this.BeginInvoke((EventHandler)delegate
                {

                    lblRows.Text = "Writing file...";
                });

                dtReport.Rows.Clear();
                dtGrid.Rows.Clear();
                dtMerged.Rows.Clear();

                string strFileName = string.Empty;
                if (!ConsoleApp)
                    strFileName = saveFileDialog1.FileName;
                else
                    strFileName = outputFile;

                // Each line begins with its timestamp text, so sorting whole lines with the
                // default string comparer orders them by that text, then by the fields after it.
                string[] AllData = File.ReadAllLines(strFileName);
                Array.Sort(AllData);

                swAll = new StreamWriter(strFileName, false);
                // The header goes in before the sorted lines so it stays first, and its names
                // follow dtMerged's column order.
                swAll.WriteLine("timeStamp,typeName,MaskName,RawData,Data");
                foreach (string line in AllData)
                    swAll.WriteLine(line);
            }
            catch (Exception)
            {
                // The partly written file is left in place.
                e.Cancel = true;
            }
            finally
            {
                // Closing and clearing swAll stops later merges, such as the All report shown
                // after completion, from writing to the file.
                swAll.Close();
                swAll = null; 

                this.BeginInvoke((EventHandler)delegate
                {
                    lblRows.Text = "";
                    statusProgressBar.Value = 0;
                });
            }

            TimeSpan spent = System.DateTime.Now.Subtract(dtInit);
        }

        /// <summary>
        /// Joins the header texts of the visible grid columns with DLM; returns an empty string
        /// when the grid has no columns.
        /// </summary>
        private string getHeader()
        {
            string strHeader = string.Empty;
            if (dgdReport != null && dgdReport.Columns.Count > 0)
            {
                for (int x = 0; x <= dgdReport.Columns.Count - 1; x++)
                {
                    if (dgdReport.Columns[x].Visible)
                        strHeader += dgdReport.Columns[x].HeaderText + DLM;
                }
                strHeader = strHeader.Substring(0, strHeader.Length - 1);
            }
            return strHeader;
        }

        /// <summary>
        /// Passing false locks the menus, the page list and the report list and hides the grid
        /// while showing the progress bar and cancel button; true reverses it. Exceptions are
        /// swallowed.
        /// </summary>
        private void ToggleControls(bool value)
        {
            try
            {
                mnuMainFileOpen.Enabled = value;
                mnuRanges.Enabled = value;
                mnuMainExport.Enabled = value;
                checkedListReportOptions.Enabled = value;
                statusProgressBar.Visible = !value;
                btnCancelExport.Visible = !value;
                dgdReport.Visible = value;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// After confirmation, asks the worker to stop; WriteToAlldata sees CancellationPending
        /// once the current kind finishes.
        /// </summary>
        private void btnCancelExport_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure that you want to cancel ?", "Exporting Data",MessageBoxButtons.YesNo,MessageBoxIcon.Asterisk) == DialogResult.Yes)
            {
                bw.CancelAsync();
                btnCancelExport.Visible = false;
            }
        }

        /// <summary>
        /// Finds the class ids whose coding mentions velocity, verticalrate, dba or Airspeed,
        /// stores them in VelocityClassID, and returns every MSMessages row of those classes. With
        /// no match VelocityClassID keeps its earlier contents and the empty table is returned.
        /// </summary>
        private DataTable getMSVelocityDataTable()
        {
            SqlCeConnection cnCe = new SqlCeConnection();
            cnCe.ConnectionString = "Data Source = " + databaseFile + ";Max Database Size = 2047;";
            SqlCeCommand cmCe = new SqlCeCommand();
            cmCe.Connection = cnCe;
            string strSQL = "SELECT CLASS_ID FROM MSMessages WHERE PATINDEX('%velocity%', coding) > 0 OR PATINDEX('%verticalrate%', coding) > 0 OR PATINDEX('%dba%', coding) > 0 OR PATINDEX('%Airspeed%', coding) > 0 GROUP BY CLASS_ID";

            cmCe.CommandText = strSQL;
            DataTable dt = new DataTable();

            SqlCeDataAdapter da = new SqlCeDataAdapter();
            da.SelectCommand = cmCe;
            cnCe.Open();
            da.Fill(dt);
            if (dt.Rows.Count > 0)
            {
                VelocityClassID.Clear();
                foreach (DataRow row in dt.Rows)
                    VelocityClassID.Add(Convert.ToInt32(row["CLASS_ID"]));

                string strInValues = " ("; ;
                for (int x = 0; x <= VelocityClassID.Count - 1; x++)
                    strInValues = strInValues + VelocityClassID[x].ToString() + ", ";
                // Removes the final ", " before closing the list. Example: ids 159 and 160 give "
                // (159, 160)".
                strInValues = strInValues.Substring(0, strInValues.Length - 2) + ")";

                // Clearing rows keeps the CLASS_ID column; the second Fill adds the remaining
                // MSMessages columns.
                dt.Rows.Clear();
                strSQL = "SELECT * FROM MSMessages WHERE CLASS_ID IN " + strInValues;
                cmCe.CommandText = strSQL;
                da.Fill(dt);
                cnCe.Close();
            
            }
            cnCe.Close();
            return dt;
        }
        
        /// <summary>
        /// Turns one velocity-type message into speed, track and vertical rate text using the
        /// layout rows in dtMessages. The first class group reads east/west and north/south
        /// components and converts them to speed and track; the second reads a heading and an
        /// airspeed directly. For any other class id all three entries stay null.
        /// </summary>
        private string[] getdecodedValues(string RawData, int ClassId)
        {
            string[] Results = new string[3];
            string strBin = UtilityCode.HexStringToBinaryString(RawData);
            
            double intHE = 0;
            double intHN = 0;
            double intVR = 0;
            string Value = "";
            bool success = true;
            bool noData = false;
            bool noDataVR = false;
            double Speed = 0;
            double Track = 0;
            DataView dvMessage = new DataView(dtMessages);
            switch (ClassId)
            {
                case 159:
                case 160:
                case 338:
                case 353:
                case 330:
                case 331:
                case 357:
                case 358:
                    {

                        // Each field is found by a LIKE match on its layout name; a missing field
                        // leaves its number at 0.
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Vertical Rate%' AND CODING LIKE '%VerticalRate%'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            intVR = Convert.ToInt32(Value, 2);
                            intVR = SubtractOneAndTimesByLSBDecoding(Convert.ToUInt32(intVR.ToString()), Convert.ToDouble(dvMessage[0]["LSB"].ToString()), Convert.ToByte(dvMessage[0]["MAXBITS"]), Convert.ToDouble(dvMessage[0]["LOW"].ToString()), Convert.ToDouble(dvMessage[0]["HIGH"].ToString()), ref success);
                        }
                        // An all-zero 9-bit field means no vertical rate; Value is the text just
                        // extracted.
                        if (Value == "000000000")
                        {
                            noDataVR = true;
                        }
                        
                        dvMessage.RowFilter = "";
                        // When the layout has no sign-bit row, zero-based bit 68 is used; the
                        // east/west and north/south direction bits fall back to 45 and 56 the same
                        // way.
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Sign Bit%'";
                        if (dvMessage.Count > 0)
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                        else
                            Value = strBin.Substring(68, 1);
                        byte VR_SignBit;
                        // A failed parse leaves 0, which counts as a positive sign.
                        if (byte.TryParse(Value, out VR_SignBit)) { }
                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%E/W Velocity%'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            intHE = Convert.ToInt32(Value, 2);
                            // Example: a raw east/west value of 101 with LSB 1 gives (101 - 1) × 1
                            // = 100.
                            intHE = SubtractOneAndTimesByLSBDecoding(Convert.ToUInt32(intHE.ToString()), Convert.ToDouble(dvMessage[0]["LSB"].ToString()), Convert.ToByte(dvMessage[0]["MAXBITS"]), Convert.ToDouble(dvMessage[0]["LOW"].ToString()), Convert.ToDouble(dvMessage[0]["HIGH"].ToString()), ref success);
                        }
                            
                        // An all-zero 10-bit component means no velocity data; either component
                        // can set noData.
                        if (Value == "0000000000")
                        {
                            noData = true;
                        }

                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Direction E/W%'";
                        if (dvMessage.Count > 0)
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                        else
                            Value = strBin.Substring(45, 1);
                        byte HE_direction;
                        if (byte.TryParse(Value, out HE_direction)) { }
                       
                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%N/S Velocity%'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            intHN = Convert.ToInt32(Value, 2);
                            intHN = SubtractOneAndTimesByLSBDecoding(Convert.ToUInt32(intHN.ToString()), Convert.ToDouble(dvMessage[0]["LSB"].ToString()), Convert.ToByte(dvMessage[0]["MAXBITS"]), Convert.ToDouble(dvMessage[0]["LOW"].ToString()), Convert.ToDouble(dvMessage[0]["HIGH"].ToString()), ref success);
                        }
                        
                        if (Value == "0000000000")
                        {
                            noData = true;
                        }

                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Direction N/S%'";
                        if (dvMessage.Count > 0)
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                        else
                            Value = strBin.Substring(56, 1);
                        byte HN_direction;
                        if (byte.TryParse(Value, out HN_direction)) { }

                        if (noData)
                        {
                            Results[0] = "No data";
                            Results[1] = "No data";
                        }
                        else
                        {
                            atgcoding atg = new atgcoding();
                            // Direction bit 1 makes a component negative before the polar
                            // conversion. Example: east/west 100 with direction 1 and north/south
                            // 0 enter as -100 and 0.
                            intHE = HE_direction == 1 ? intHE * -1 : intHE;
                            intHN = HN_direction == 1 ? intHN * -1 : intHN;
                            atg.GetPolarFromRect(intHE, intHN, ref Speed, ref Track);
                            Results[0] = Speed.ToString();
                            // Track is treated as radians here. Example: π/2 gives 90 degrees.
                            Track = Track * 180 / Math.PI;
                            Results[1] = Track.ToString();
                        }

                        if (noDataVR)
                        {
                            Results[2] = "No data";
                        }
                        else
                        {
                            intVR = VR_SignBit == 1 ? intVR * -1 : intVR;
                            Results[2] = intVR.ToString();
                        }
                        break;
                    }
                // Second group: heading and airspeed fields instead of velocity components.
                case 161:
                case 162:
                case 340:
                case 354:
                case 332:
                case 333:
                case 359:
                case 360:
                    {
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Vertical Rate%'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            intVR = Convert.ToInt32(Value, 2);
                            intVR = SubtractOneAndTimesByLSBDecoding(Convert.ToUInt32(intVR.ToString()), Convert.ToDouble(dvMessage[0]["LSB"].ToString()), Convert.ToByte(dvMessage[0]["MAXBITS"]), Convert.ToDouble(dvMessage[0]["LOW"].ToString()), Convert.ToDouble(dvMessage[0]["HIGH"].ToString()), ref success);
                        }
                        if (Value == "000000000")
                        {
                            noDataVR = true;
                        }
                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND COLNAME LIKE '%Sign Bit%'";
                        if (dvMessage.Count > 0)
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                        else
                            Value = strBin.Substring(68, 1);
                        byte VR_SignBit;
                        if (byte.TryParse(Value, out VR_SignBit)) { }

                        dvMessage.RowFilter = "";
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND CODING = 'MHDG'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            // Heading is the raw value times LSB with no subtract-one step.
                            // Example: raw 100 with LSB 0.5 gives 50.
                            Track = Convert.ToInt32(Value, 2) * Convert.ToDouble(dvMessage[0]["LSB"].ToString());
                        }
                        
                        dvMessage.RowFilter = "";
                        // Airspeed uses the subtract-one rule of SubtractOneAndTimesByLSBDecoding.
                        dvMessage.RowFilter = "CLASS_ID = " + ClassId + " AND CODING = 'Airspeed'";
                        if (dvMessage.Count > 0)
                        {
                            Value = strBin.Substring(Convert.ToInt32(dvMessage[0]["STARTBIT"]) - 1, Convert.ToInt32(dvMessage[0]["MAXBITS"]));
                            Speed = Convert.ToInt32(Value, 2);
                            Speed = SubtractOneAndTimesByLSBDecoding(Convert.ToUInt32(Speed.ToString()), Convert.ToDouble(dvMessage[0]["LSB"].ToString()), Convert.ToByte(dvMessage[0]["MAXBITS"]), Convert.ToDouble(dvMessage[0]["LOW"].ToString()), Convert.ToDouble(dvMessage[0]["HIGH"].ToString()), ref success);
                        }

                        // Value holds the last field extracted, normally the airspeed, so an
                        // all-zero airspeed field marks speed and track as no data.
                        if (Value == "0000000000")
                        {
                            Results[0] = "No data";
                            Results[1] = "No data";
                        }
                        else
                        {
                            Results[0] = Speed.ToString();
                            Results[1] = Track.ToString();
                        }

                        if (noDataVR)
                        {
                            Results[2] = "No data";
                        }
                        else
                        {
                            intVR = VR_SignBit == 1 ? intVR * -1 : intVR;
                            Results[2] = intVR.ToString();
                        }
                        break;
                    }

            }
            return Results;
        }

        /// <summary>
        /// Raw 0 stays 0; any other raw value gives (raw - 1) * lsb, truncated toward zero by the
        /// uint cast. Example: raw 11 with lsb 64 gives 640, and raw 3 with lsb 0.5 gives 1.
        /// maxbits, low and high do not affect the result, and with status false the result is 0.
        /// </summary>
        public uint SubtractOneAndTimesByLSBDecoding(uint data, double lsb, byte maxbits, double low, double high, ref bool status)
        {
            uint retData;
            if (status)
            {
                double dData = data;

                if (dData != 0)
                {
                    retData = (uint)((dData - 1) * lsb);
                    status = true;
                }
                else
                {
                    retData = 0;
                    status = true;
                }
            }
            else
                retData = 0;

            return retData;
        }

        /// <summary>
        /// Disposes the designer's component container along with the form.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates and lays out the controls. The report list's items follow reportTypes' order,
        /// dgdReport runs in virtual mode with values served by dgdReport_CellValueNeeded, bw
        /// supports cancellation and runs WriteToAlldata, the filter panel starts collapsed, and
        /// the time/channel export item starts hidden.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Reporting));
            this.mnuMain = new System.Windows.Forms.MenuStrip();
            this.mnuMainFile = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuMainFileOpen = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.mnuMainFileExit = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuMainView = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuMainViewShow = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuMainExport = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuExportCurrentPage = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuExportAllData = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuExportTimeChannelDiff = new System.Windows.Forms.ToolStripMenuItem();
            this.mnuPages = new System.Windows.Forms.ToolStripTextBox();
            this.mnuRanges = new System.Windows.Forms.ToolStripComboBox();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.statusProgressBar = new System.Windows.Forms.ToolStripProgressBar();
            this.checkedListReportOptions = new System.Windows.Forms.CheckedListBox();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.splitContainer3 = new System.Windows.Forms.SplitContainer();
            this.dgdReport = new System.Windows.Forms.DataGridView();
            this.btnCancelExport = new System.Windows.Forms.Button();
            this.lblRows = new System.Windows.Forms.Label();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.bw = new System.ComponentModel.BackgroundWorker();
            this.mnuMain.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.splitContainer3.Panel1.SuspendLayout();
            this.splitContainer3.Panel2.SuspendLayout();
            this.splitContainer3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dgdReport)).BeginInit();
            this.SuspendLayout();
            // 
            // mnuMain
            // 
            this.mnuMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuMainFile,
            this.mnuMainView,
            this.mnuMainExport,
            this.mnuPages,
            this.mnuRanges});
            this.mnuMain.Location = new System.Drawing.Point(0, 0);
            this.mnuMain.Name = "mnuMain";
            this.mnuMain.Size = new System.Drawing.Size(946, 27);
            this.mnuMain.TabIndex = 0;
            this.mnuMain.Text = "menuStrip1";
            // 
            // mnuMainFile
            // 
            this.mnuMainFile.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuMainFileOpen,
            this.toolStripSeparator1,
            this.mnuMainFileExit});
            this.mnuMainFile.Name = "mnuMainFile";
            this.mnuMainFile.Size = new System.Drawing.Size(37, 23);
            this.mnuMainFile.Text = "File";
            // 
            // mnuMainFileOpen
            // 
            this.mnuMainFileOpen.Name = "mnuMainFileOpen";
            this.mnuMainFileOpen.Size = new System.Drawing.Size(152, 22);
            this.mnuMainFileOpen.Text = "Open...";
            this.mnuMainFileOpen.Click += new System.EventHandler(this.mnuMainFileOpen_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(149, 6);
            // 
            // mnuMainFileExit
            // 
            this.mnuMainFileExit.Name = "mnuMainFileExit";
            this.mnuMainFileExit.Size = new System.Drawing.Size(152, 22);
            this.mnuMainFileExit.Text = "Exit";
            this.mnuMainFileExit.Click += new System.EventHandler(this.mnuMainFileExit_Click);
            // 
            // mnuMainView
            // 
            this.mnuMainView.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuMainViewShow});
            this.mnuMainView.Name = "mnuMainView";
            this.mnuMainView.Size = new System.Drawing.Size(44, 23);
            this.mnuMainView.Text = "View";
            // 
            // mnuMainViewShow
            // 
            this.mnuMainViewShow.CheckOnClick = true;
            this.mnuMainViewShow.Name = "mnuMainViewShow";
            this.mnuMainViewShow.Size = new System.Drawing.Size(162, 22);
            this.mnuMainViewShow.Text = "Show/Hide Filter";
            this.mnuMainViewShow.Click += new System.EventHandler(this.mnuMainViewShow_Click);
            // 
            // mnuMainExport
            // 
            this.mnuMainExport.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.mnuExportCurrentPage,
            this.mnuExportAllData,
            this.mnuExportTimeChannelDiff});
            this.mnuMainExport.Name = "mnuMainExport";
            this.mnuMainExport.Size = new System.Drawing.Size(52, 23);
            this.mnuMainExport.Text = "Export";
            this.mnuMainExport.Click += new System.EventHandler(this.mnuMainExport_Click);
            // 
            // mnuExportCurrentPage
            // 
            this.mnuExportCurrentPage.Name = "mnuExportCurrentPage";
            this.mnuExportCurrentPage.Size = new System.Drawing.Size(243, 22);
            this.mnuExportCurrentPage.Text = "Export Current Page";
            this.mnuExportCurrentPage.Click += new System.EventHandler(this.mnuExportCurrentPage_Click);
            // 
            // mnuExportAllData
            // 
            this.mnuExportAllData.Name = "mnuExportAllData";
            this.mnuExportAllData.Size = new System.Drawing.Size(243, 22);
            this.mnuExportAllData.Text = "Export All Scenario Data";
            this.mnuExportAllData.ToolTipText = "The output format is as 'All' report option.";
            this.mnuExportAllData.Click += new System.EventHandler(this.mnuExportAllData_Click);
            // 
            // mnuExportTimeChannelDiff
            // 
            this.mnuExportTimeChannelDiff.Name = "mnuExportTimeChannelDiff";
            this.mnuExportTimeChannelDiff.Size = new System.Drawing.Size(243, 22);
            this.mnuExportTimeChannelDiff.Text = "Export Time/Channel Difference";
            this.mnuExportTimeChannelDiff.Visible = false;
            this.mnuExportTimeChannelDiff.Click += new System.EventHandler(this.mnuExportTimeChannelDiff_Click);
            // 
            // mnuPages
            // 
            this.mnuPages.BackColor = System.Drawing.SystemColors.ControlLightLight;
            this.mnuPages.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.mnuPages.Name = "mnuPages";
            this.mnuPages.ReadOnly = true;
            this.mnuPages.Size = new System.Drawing.Size(45, 23);
            this.mnuPages.Text = "Pages:";
            this.mnuPages.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right;
            // 
            // mnuRanges
            // 
            this.mnuRanges.Name = "mnuRanges";
            this.mnuRanges.Size = new System.Drawing.Size(121, 23);
            this.mnuRanges.SelectedIndexChanged += new System.EventHandler(this.mnuRanges_SelectedIndexChanged);
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            this.openFileDialog1.Filter = "SQL Server Mobile|*.sdf|All files|*.*";
            this.openFileDialog1.Title = "Open source databse file";
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.Location = new System.Drawing.Point(0, 27);
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.statusStrip1);
            this.splitContainer1.Panel1.Controls.Add(this.checkedListReportOptions);
            this.splitContainer1.Panel1.Padding = new System.Windows.Forms.Padding(3);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.splitContainer2);
            this.splitContainer1.Size = new System.Drawing.Size(946, 409);
            this.splitContainer1.SplitterDistance = 151;
            this.splitContainer1.SplitterWidth = 3;
            this.splitContainer1.TabIndex = 1;
            // 
            // statusStrip1
            // 
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.statusProgressBar});
            this.statusStrip1.Location = new System.Drawing.Point(3, 384);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(145, 22);
            this.statusStrip1.TabIndex = 1;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // statusProgressBar
            // 
            this.statusProgressBar.ForeColor = System.Drawing.Color.Blue;
            this.statusProgressBar.Name = "statusProgressBar";
            this.statusProgressBar.Size = new System.Drawing.Size(120, 16);
            this.statusProgressBar.Step = 1;
            this.statusProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.statusProgressBar.Visible = false;
            // 
            // checkedListReportOptions
            // 
            this.checkedListReportOptions.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.checkedListReportOptions.CheckOnClick = true;
            this.checkedListReportOptions.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkedListReportOptions.FormattingEnabled = true;
            this.checkedListReportOptions.Items.AddRange(new object[] {
            "DF 17 Extended Squitters",
            "DF 11",
            "UF 0",
            "DF 0",
            "UF 16",
            "DF 16",
            "UF_DF 16",
            "DF 18",
            "UF 4",
            "UF 5",
            "UF 11",
            "UF 20",
            "UF 21",
            "DF 20",
            "DF 21",
            "UAT",
            "All"});
            this.checkedListReportOptions.Location = new System.Drawing.Point(3, 3);
            this.checkedListReportOptions.Name = "checkedListReportOptions";
            this.checkedListReportOptions.Size = new System.Drawing.Size(145, 403);
            this.checkedListReportOptions.TabIndex = 0;
            this.checkedListReportOptions.ThreeDCheckBoxes = true;
            this.checkedListReportOptions.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.checkedListReportOptions_ItemCheck);
            this.checkedListReportOptions.SelectedIndexChanged += new System.EventHandler(this.checkedListReportOptions_SelectedIndexChanged);
            // 
            // splitContainer2
            // 
            this.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer2.Location = new System.Drawing.Point(0, 0);
            this.splitContainer2.Name = "splitContainer2";
            this.splitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.splitContainer2.Panel1Collapsed = true;
            // 
            // splitContainer2.Panel2
            // 
            this.splitContainer2.Panel2.Controls.Add(this.splitContainer3);
            this.splitContainer2.Size = new System.Drawing.Size(792, 409);
            this.splitContainer2.SplitterDistance = 100;
            this.splitContainer2.TabIndex = 1;
            // 
            // splitContainer3
            // 
            this.splitContainer3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer3.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainer3.IsSplitterFixed = true;
            this.splitContainer3.Location = new System.Drawing.Point(0, 0);
            this.splitContainer3.Name = "splitContainer3";
            this.splitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer3.Panel1
            // 
            this.splitContainer3.Panel1.Controls.Add(this.dgdReport);
            // 
            // splitContainer3.Panel2
            // 
            this.splitContainer3.Panel2.Controls.Add(this.btnCancelExport);
            this.splitContainer3.Panel2.Controls.Add(this.lblRows);
            this.splitContainer3.Size = new System.Drawing.Size(792, 409);
            this.splitContainer3.SplitterDistance = 383;
            this.splitContainer3.SplitterWidth = 1;
            this.splitContainer3.TabIndex = 2;
            // 
            // dgdReport
            // 
            this.dgdReport.AllowUserToAddRows = false;
            this.dgdReport.AllowUserToDeleteRows = false;
            this.dgdReport.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.dgdReport.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgdReport.Dock = System.Windows.Forms.DockStyle.Fill;
            this.dgdReport.Location = new System.Drawing.Point(0, 0);
            this.dgdReport.Name = "dgdReport";
            this.dgdReport.ReadOnly = true;
            this.dgdReport.RowHeadersWidth = 27;
            this.dgdReport.Size = new System.Drawing.Size(792, 383);
            this.dgdReport.TabIndex = 0;
            this.dgdReport.VirtualMode = true;
            this.dgdReport.CellValueNeeded += new System.Windows.Forms.DataGridViewCellValueEventHandler(this.dgdReport_CellValueNeeded);
            // 
            // btnCancelExport
            // 
            this.btnCancelExport.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnCancelExport.Location = new System.Drawing.Point(695, 0);
            this.btnCancelExport.Name = "btnCancelExport";
            this.btnCancelExport.Size = new System.Drawing.Size(97, 25);
            this.btnCancelExport.TabIndex = 2;
            this.btnCancelExport.Text = "Cancel Export";
            this.btnCancelExport.UseVisualStyleBackColor = true;
            this.btnCancelExport.Visible = false;
            this.btnCancelExport.Click += new System.EventHandler(this.btnCancelExport_Click);
            // 
            // lblRows
            // 
            this.lblRows.AutoSize = true;
            this.lblRows.Location = new System.Drawing.Point(3, 6);
            this.lblRows.Name = "lblRows";
            this.lblRows.Size = new System.Drawing.Size(0, 13);
            this.lblRows.TabIndex = 0;
            this.lblRows.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // bw
            // 
            this.bw.WorkerReportsProgress = true;
            this.bw.WorkerSupportsCancellation = true;
            this.bw.DoWork += new System.ComponentModel.DoWorkEventHandler(this.bw_DoWork);
            this.bw.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.bw_RunWorkerCompleted);
            // 
            // Reporting
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(946, 436);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.mnuMain);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.mnuMain;
            this.Name = "Reporting";
            this.Text = "TTG 7000 Reporting Utility (v2.78)";
            this.Load += new System.EventHandler(this.Reporting_Load);
            this.mnuMain.ResumeLayout(false);
            this.mnuMain.PerformLayout();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.splitContainer2.Panel2.ResumeLayout(false);
            this.splitContainer2.ResumeLayout(false);
            this.splitContainer3.Panel1.ResumeLayout(false);
            this.splitContainer3.Panel2.ResumeLayout(false);
            this.splitContainer3.Panel2.PerformLayout();
            this.splitContainer3.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dgdReport)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.MenuStrip mnuMain;
        private System.Windows.Forms.ToolStripMenuItem mnuMainFile;
        private System.Windows.Forms.ToolStripMenuItem mnuMainFileOpen;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.ToolStripMenuItem mnuMainFileExit;
        private System.Windows.Forms.SplitContainer splitContainer1;
        /// <summary>
        /// Virtual-mode grid: it holds columns and a row count only, with cell values coming from
        /// dtGrid.
        /// </summary>
        private System.Windows.Forms.DataGridView dgdReport;
        private System.Windows.Forms.CheckedListBox checkedListReportOptions;
        private System.Windows.Forms.ToolStripMenuItem mnuMainExport;
        private System.Windows.Forms.SaveFileDialog saveFileDialog1;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripProgressBar statusProgressBar;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private System.Windows.Forms.ToolStripMenuItem mnuMainView;
        private System.Windows.Forms.ToolStripMenuItem mnuMainViewShow;
        private System.Windows.Forms.SplitContainer splitContainer3;
        private System.Windows.Forms.Label lblRows;
        /// <summary>
        /// Worker for all exports; its cancellation flag is read between report kinds.
        /// </summary>
        private System.ComponentModel.BackgroundWorker bw;
        /// <summary>
        /// Page picker; its selected index chooses the fragment in ranges.
        /// </summary>
        private System.Windows.Forms.ToolStripComboBox mnuRanges;
        private System.Windows.Forms.ToolStripTextBox mnuPages;
        private System.Windows.Forms.ToolStripMenuItem mnuExportAllData;
        private System.Windows.Forms.ToolStripMenuItem mnuExportCurrentPage;
        private System.Windows.Forms.Button btnCancelExport;
        private System.Windows.Forms.ToolStripMenuItem mnuExportTimeChannelDiff;
    }
}
