/*
 * Checks TTG700Reporting.exe end to end. Each export test copies the sample .sdf, runs the
 * executable with a report type and an optional output path or -ip option, and reads back the CSV
 * it writes. Rows are found by their raw hex and checked against hand-worked decoded fields.
 * Loopback listeners on ports the system chooses receive the completion notice over TCP. The
 * UtilityCode helpers for the -ip option and for sending are also called directly.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using TTG700Reporting;
using Xunit;

namespace TTG700.Tests
{
    /// <summary>
    /// The report builders run through the program's own command-line export on the
    /// .sdf exported from the sample source data. Expected values were worked out from the bits of
    /// each sample message.
    /// </summary>
    public class ReportingCommandLineTests
    {
        private static string[] Export(string reportType)
        {
            // A fresh copy per call keeps one test's CSV output out of the folder another test
            // reads.
            string sdf = SampleDatabase.Copy();
            Assert.Equal(0, SampleDatabase.RunReporting(reportType, sdf));
            // With no output path the CSV is written beside the input, under the .sdf name with a
            // .csv extension.
            string[] lines = File.ReadAllLines(sdf.Replace(".sdf", ".csv"));
            Assert.Equal("timeStamp,typeName,MaskName,RawData,Data", lines[0]);
            // The header row is checked above and dropped, so callers see only data rows.
            return lines.Skip(1).ToArray();
        }

        /// <summary>A listener on a free port of this machine.</summary>
        private static TcpListener Listen(out int port)
        {
            // Port 0 lets the system pick a free port, which can only be read back once Start has
            // bound the socket.
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            port = ((IPEndPoint)listener.LocalEndpoint).Port;
            return listener;
        }

        private static string Line(string[] lines, string rawData)
        {
            // Single demands exactly one matching row. The leading ",0x" and trailing comma match
            // the whole RawData column, so a raw value that is a prefix of another cannot match
            // both.
            return lines.Single(l => l.Contains(",0x" + rawData + ","));
        }

        [Fact]
        public void DF17_DecodesPositionsIdentityAndVelocity()
        {
            string[] lines = Export("DF17");
            // Column 2 is MaskName, so every exported row must carry a DF17 mask.
            Assert.All(lines, l => Assert.StartsWith("DF17", l.Split(',')[2]));
            Assert.Contains("AA=40621D,Lat=52.257202,Lon=3.919373,Alt=38000,Ant=Ant1,OddEven=0", Line(lines, "8D40621D58C382D690C8AC2863A7"));
            // Contains on a single row checks a substring, so the decoded fields must appear
            // together in this order.
            Assert.Contains("Identity=KLM1023", Line(lines, "8D4840D6202CC371C32CE0576098"));
            // Surface pair decoded against the session reference position 51.99, 4.375.
            Assert.Contains("Lat=52.320607,Lon=4.734735,Vel=17.000", Line(lines, "8C4841753A8A35323FAEBDAC702D"));
            // Velocity: E/W 8 kt west, N/S 159 kt south, vertical rate 13 * 64 down.
            Assert.Contains("Vel=159.201130649251,Track=-177.119622447152,V/R=-832", Line(lines, "8D485020994409940838175B284F"));
            Assert.Contains("Vel=375,Track=243.984375,V/R=-2304", Line(lines, "8DA05F219B06B6AF189400CBC33F"));
        }

        [Fact]
        public void DF18_DecodesCoarseAndFinePositions()
        {
            string[] lines = Export("DF18");
            // As with DF17, every row's MaskName must be a DF18 mask.
            Assert.All(lines, l => Assert.StartsWith("DF18", l.Split(',')[2]));
            // The second coarse message is read ahead by its own odd/even bit; heading code 4 is 45 degrees.
            Assert.Contains("Lat=51.999967,Lon=4.500000,Alt=10000,Vel=112 knots <= GS < 144 knots,Track=45", lines.First(l => l.Contains("DF18 Coarse Position")));
            Assert.Contains("Lat=52.257202,Lon=3.919373,Alt=38000", Line(lines, "9040621D58C382D690C8AC2863A7"));
            Assert.Contains("Lat=52.323040,Lon=4.730473,Vel=19.000", Line(lines, "904841753AAB238733C8CD4020B1"));
        }

        [Theory]
        [InlineData("DF11", "5D4840D6A1B2C3", "AA=4840D6,CA=5,Ant=Ant1")]
        [InlineData("UF0", "00844000000000", "RL=1,AQ=1,BDS=10,Ant=GenA")]
        [InlineData("DF0", "066486B8000000", "VS=1,CC=1,SL=3,RI=9,AC=10000,Ant=Ant1")]
        [InlineData("UF16", "8080000030800160000000000000", "AA=4840D6,RL=1,AQ=0")]
        [InlineData("DF16", "804186B830000000000000000000", "VS=0,SL=2,RI=3,AC=10000,Ant=Ant1")]
        [InlineData("UF4", "21131234000000", "PC=1,RR=2,DI=3,SD=1234,Ant=GenA")]
        [InlineData("UF5", "288FABCD000000", "PC=0,RR=17,DI=7,SD=ABCD,Ant=GenA")]
        [InlineData("UF11", "59290000000000", "PR=2,CL=1,IC=5,Ant=GenA")]
        [InlineData("UF20", "A1810F0F11223344556677000000", "PC=1,RR=16,DI=1,SD=0F0F,MA=11223344556677,Ant=GenA")]
        [InlineData("UF21", "A8A0000020000000000000000000", "RR=20,DI=0,SD=0000,MA=20000000000000,Ant=GenA")]
        [InlineData("DF20", "A20926B800000000000000000000", "FS=2,DR=1,UM=9,AC=10000,Ant=Ant1")]
        [InlineData("DF21", "A8207ABC00000000000000000000", "FS=0,DR=4,UM=3,ID =1101010111100,Ant=Ant1")]
        public void ModeSReport_DecodesItsFields(string reportType, string rawData, string decoded)
        {
            // Layout columns follow the order of the layout rows, so each field is looked up alone.
            string[] fields = Line(Export(reportType), rawData).Split(',');
            // Each expected pair must equal one whole comma-split field; a near miss such as
            // "AA=4840D" would fail. The DF21 expectation keeps the space in "ID =" exactly as the
            // export writes it.
            Assert.All(decoded.Split(','), field => Assert.Contains(field, fields));
        }

        [Fact]
        public void UF_DF16_MergesBothDirectionsByTime()
        {
            string[] lines = Export("UF_DF16");
            // Uplink and downlink rows come out in time order, so the two UF16 masks precede the
            // DF16 reply.
            Assert.Equal(new[] { "UF16 ACAS", "UF16 RA Broadcast", "DF16" }, lines.Select(l => l.Split(',')[2]));
            // With an AP column the text is cut at the delimiter before AP, keeping the value in front of it
            // whole and Ant after it.
            Assert.EndsWith(",0x804186B830000000000000000000,AA=4840D6,Ant=Ant1", lines[2]);
        }

        [Fact]
        public void UAT_DecodesFramesThroughTheLayouts()
        {
            string[] lines = Export("uat");
            Assert.Equal(2, lines.Length);
            // The short frame's position, altitude, NIC and velocity all come out in one row.
            Assert.Contains("Latitude=52.000008,Longitude=4.499996,Altitude=10000,NIC=Rc < 0.1 NM,A/G State=0,N/S Velocity=164", lines[0]);
            // The long frame's 72-bit field, the last bytes of the frame, is dumped as hex.
            Assert.Contains("Auxiliary=0102030405060708AB", lines[1]);
            // The row starts with the time of day, then typeName UAT, then the mask name.
            Assert.StartsWith("T08:14:10.008028,UAT,UAT ADS-B Long,", lines[1]);
        }

        [Fact]
        public void All_MergesEveryPageSortedAndAliased()
        {
            string[] lines = Export("All");
            // 29 sample messages and 20500 Mode C replies: two pages of IDs.
            Assert.Equal(20529, lines.Length);
            // Each line starts with its timestamp, so a culture-ordered string sort of whole lines
            // is the time order the export must already have.
            Assert.Equal(lines.OrderBy(l => l, StringComparer.CurrentCulture), lines);
            // Column 1 is typeName, and the merged export must hold exactly these three kinds.
            Assert.Equal(new[] { "INTR", "UAT", "UUT" }, lines.Select(l => l.Split(',')[1]).Distinct().OrderBy(t => t));
            Assert.Contains("T08:14:09.009019,INTR,UF4,0x21131234000000,AA=4840D6,PC=1,RR=2,DI=3,SD=1234,Ant=GenA,timeStamp_Diff=3003", lines);
            // The last row in sort order is a Mode C reply, the kind that makes up most of the
            // 20529 rows.
            Assert.Equal("T08:15:20.000500,UUT,Mode C Reply,0x0A3F,Ant=Ant3", lines.Last());
        }

        [Fact]
        public void SdfAndOutputFile_WritesTheNamedFile()
        {
            string sdf = SampleDatabase.Copy();
            string folder = SampleDatabase.Folder(sdf);
            // With two arguments the second is the output path, so the CSV goes to the named file
            // and not beside the .sdf.
            Assert.Equal(0, SampleDatabase.RunReporting(sdf, folder + "\\All.csv"));
            // 20529 data rows plus the header gives 20530.
            Assert.Equal(20530, File.ReadAllLines(Path.Combine(folder, "All.csv")).Length);

            Assert.Equal(0, SampleDatabase.RunReporting("DF11", sdf, folder + "\\DF11.csv"));
            // The header plus the single DF11 sample row.
            Assert.Equal(2, File.ReadAllLines(Path.Combine(folder, "DF11.csv")).Length);
        }

        [Fact]
        public void IpOption_SendsTheCompletionNotice()
        {
            int port;
            TcpListener listener = Listen(out port);
            // The accept is started before the program runs so its connection is waiting for us;
            // Result blocks until it arrives.
            var accepted = listener.AcceptTcpClientAsync();
            string sdf = SampleDatabase.Copy();

            Assert.Equal(0, SampleDatabase.RunReporting("UF5", sdf, "-ip127.0.0.1:" + port));

            using (TcpClient client = accepted.Result)
            using (StreamReader reader = new StreamReader(client.GetStream(), Encoding.ASCII))
                Assert.StartsWith("File created succesfully at: ", reader.ReadToEnd());
            listener.Stop();
            // The -ip option does not change where the CSV goes: it is still written beside the
            // .sdf, holding the header and one UF5 row.
            Assert.Equal(2, File.ReadAllLines(sdf.Replace(".sdf", ".csv")).Length);
        }

        [Theory]
        [InlineData("XX99")]
        [InlineData("")]
        public void WrongArguments_WriteTheUsageFile(string reportType)
        {
            string usage = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReportExportingError.txt");
            // Deleting first keeps a usage file left by an earlier run from passing the checks.
            File.Delete(usage);
            // An empty report type runs with only a path that does not exist, so the path alone
            // must cause the error.
            string sdf = reportType == "" ? "/no/such/file.sdf" : SampleDatabase.Copy();

            int exitCode = reportType == "" ? SampleDatabase.RunReporting(sdf) : SampleDatabase.RunReporting(reportType, sdf);

            // Both bad report types end with exit code 255.
            Assert.Equal(255, exitCode);
            string[] text = File.ReadAllLines(usage);
            Assert.StartsWith("Command Prompt entered: ", text[1]);
            // The echoed command shows the arguments without the quotes RunReporting adds. Trim
            // drops the leading space when the report type is empty.
            Assert.EndsWith("TTG700Reporting.exe " + (reportType + " " + sdf).Trim(), text[1]);
            Assert.Contains(text, l => l.EndsWith(" [ReportType] SDFInputPath [OutputFilePath]"));
        }

        [Fact]
        public void GetIPAddressFromArgs_ReadsOnlyAWellFormedOption()
        {
            // A well-formed option yields the address and port as two strings; the .sdf argument
            // before it is ignored.
            Assert.Equal(new[] { "127.0.0.1", "2000" }, UtilityCode.getIPAddressFromArgs(new[] { "x.exe", "a.sdf", "-ip127.0.0.1:2000" }));
            // An octet of 300 is not a valid address, so both entries come back null.
            Assert.Equal(new string[2], UtilityCode.getIPAddressFromArgs(new[] { "x.exe", "-ip127.0.0.300:2000" }));
            Assert.Equal(new string[2], UtilityCode.getIPAddressFromArgs(new[] { "x.exe", "a.sdf" }));
        }

        [Fact]
        public void TCPClient_SendsToAListenerAndFailsWithoutOne()
        {
            int port;
            TcpListener listener = Listen(out port);
            var accepted = listener.AcceptTcpClientAsync();

            Assert.True(UtilityCode.TCPClient("done", "127.0.0.1", port));
            using (TcpClient client = accepted.Result)
            {
                byte[] buffer = new byte[4];
                int read = 0;
                while (read < 4) read += client.GetStream().Read(buffer, read, 4 - read);
                Assert.Equal("done", Encoding.ASCII.GetString(buffer));
            }
            listener.Stop();

            // Once the listener is stopped the connection is refused, and TCPClient reports it by
            // returning false.
            Assert.False(UtilityCode.TCPClient("done", "127.0.0.1", port));
        }
    }
}
