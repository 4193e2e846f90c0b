/*
 * Runs one of four demonstrations, chosen by the first command-line argument, with fixed or
 * command-line inputs, and prints each result to the console. Each demonstration returns exit code
 * 0. A missing or unknown argument prints the usage line and returns 1.
 */
using System;
using System.Data.SqlServerCe;

namespace Examples
{
    /// <summary>
    /// Examples.exe atgcoding | position | export CONNECTIONSTRING SDF | uat SDF FRAMEHEX
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            // With no arguments the empty string matches no case, so control falls through to the
            // usage line.
            switch (args.Length > 0 ? args[0] : "")
            {
                case "atgcoding":
                    RenvaVik.atgcoding atg = new RenvaVik.atgcoding();
                    Console.WriteLine("A3 in binary: " + atg.GetBinFormat("A3", 8));
                    // 0xF40 is 3904, which is 7500 in octal (7*512 + 5*64).
                    Console.WriteLine("Mode A 7500 (octal, packed as 0xF40) encoded: " + atg.EncodedModeAIdent(0xF40).ToString("X4"));
                    return 0;
                case "position":
                    string[] pos = new GlobalLatLong.AdsbPositionDecoder().DecodeAirborneLatLongAlt(
                        "8D40621D58C382D690C8AC2863A7", "8DD91581C81F0FDD7A0C0DDEA517");
                    Console.WriteLine("lat " + pos[0] + ", lon " + pos[1] + ", alt " + pos[2]);
                    return 0;
                case "export":
                    // TPGE source database (SQL Server connection string) -> .sdf file
                    ObbeLor.ReportingExportData.ConnectionString = args[1];
                    // ExportData takes no arguments, so its inputs go in through these two static
                    // fields, which are set first.
                    ObbeLor.ReportingExportData.databaseFile = args[2];
                    ObbeLor.ReportingExportData.ExportData();
                    Console.WriteLine("exported to " + args[2]);
                    return 0;
                case "uat":
                    // Open fails if the .sdf file does not exist, because it is not created here.
                    SqlCeConnection cn = new SqlCeConnection("Data Source = " + args[1] + ";");
                    cn.Open();
                    UATdecoding.CUatDecoder decoder = new UATdecoding.CUatDecoder();
                    // The decoder gets a connection that is already open, and the connection is
                    // closed only after the frame is decoded.
                    decoder.UatDecoderConn = cn;
                    Console.WriteLine(decoder.decodeFrameIntoString(args[2]));
                    cn.Close();
                    return 0;
            }
            Console.WriteLine("usage: Examples.exe atgcoding | position | export CONNECTIONSTRING SDF | uat SDF FRAMEHEX");
            return 1;
        }
    }
}
