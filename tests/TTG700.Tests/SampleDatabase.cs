using System;
using System.Diagnostics;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TTG700.Tests
{
    /// <summary>
    /// The .sdf that ExportData makes from the sample source data (tests/data/tpge_sample.sql,
    /// loaded into the TPGE stand-in by stubs/sqlserver/start.sh), made once per run.
    /// </summary>
    public static class SampleDatabase
    {
        public const string SourceConnection = "Data Source = TESTHOST\\SQLEXPRESS; Initial Catalog=TPGE; Trusted_Connection=True;";
        public static readonly string Sdf;

        static SampleDatabase()
        {
            Sdf = Path.Combine(NewFolder(), "sample.sdf");
            ObbeLor.ReportingExportData.ConnectionString = SourceConnection;
            ObbeLor.ReportingExportData.databaseFile = Sdf;
            ObbeLor.ReportingExportData.ExportData();
        }

        public static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ttg700-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        /// <summary>A copy of the sample .sdf in a folder of its own, since the reports write to it.</summary>
        public static string Copy()
        {
            string copy = Path.Combine(NewFolder(), "capture.sdf");
            File.Copy(Sdf, copy);
            return copy;
        }

        public static string Folder(string file) { return Path.GetDirectoryName(file); }

        /// <summary>Runs TTG700Reporting.exe as its users do and returns its exit code.</summary>
        public static int RunReporting(params string[] args)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TTG700Reporting.exe");
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + exe + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")));
            info.UseShellExecute = false;
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(info))
            {
                Assert.True(p.WaitForExit(180000), "TTG700Reporting.exe did not exit");
                return p.ExitCode;
            }
        }
    }
}
