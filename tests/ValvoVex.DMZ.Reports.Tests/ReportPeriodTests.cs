using System.Data;
using ValvoVex.DMZ.Application.Contracts.Reports;
using Xunit;

namespace ValvoVex.DMZ.Reports.Tests
{
    public partial class ReportBaseTests
    {
        // The by-month and by-week reports name their period through ips_Concat3, which 043 creates in the
        // server database vvdmz that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares; org 7030 is this test's.
        [Fact]
        public void ByMonthAndByWeekReportsNameTheirPeriod()
        {
            using (var conn = Open("vvdmz", "vvdmz"))
            {
                Assert.True(conn.Connect(out string error), error);
                foreach (var sql in new[]
                {
                    "DELETE FROM log WHERE InstID = 7030",
                    "DELETE FROM institutions WHERE ID = 7030",
                    "INSERT INTO institutions (ID, Name, BaseURL, NoteSig, SchemeID) VALUES (7030, 'Org Periods', '', '', 100)",
                    "INSERT INTO log (InstID, Username, LogTime, Action, XferSize, Error) VALUES " +
                        "(7030, 'u7030', '2026-01-05 10:00:00', 'file_upload', 1048576, 0), " +
                        "(7030, 'u7030', '2026-02-10 10:00:00', 'file_upload', 1048576, 0)",
                })
                {
                    Assert.True(conn.DoExec(sql), sql);
                }

                foreach (var (type, first, second) in new[] { (ReportTypes.FileTransferByMonth, "2026-01", "2026-02"), (ReportTypes.FileTransferByWeek, "2026-01", "2026-06") })
                {
                    var report = new ReportBase { ReportType = type, OrgID = 7030, OutputFormat = ReportOutputFormats.CSV };
                    report.AttachValvoVexTech(conn);
                    DataTable table = report.CreateReportAsDataTable("", true);
                    Assert.True(table != null, report.Error);
                    Assert.True(report.FormatReport(table, out string csv));
                    var lines = csv.Split(new[] { "\r\n" }, System.StringSplitOptions.None);
                    Assert.Equal(3, lines.Length);
                    Assert.StartsWith("\"" + first + "\",\"Org Periods\",\"Upload\",\"1\"", lines[1]);
                    Assert.StartsWith("\"" + second + "\",\"Org Periods\",", lines[2]);
                }
            }
        }
    }
}
