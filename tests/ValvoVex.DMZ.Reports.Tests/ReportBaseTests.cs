using System.Data;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ValvoVex.DMZ.Reports.Tests
{
    /// <summary>
    /// The reports run against the local MariaDB that setup.sh prepares (database vvreports_test,
    /// user vvreports with an empty password); the test creates the tables the report reads.
    /// </summary>
    public partial class ReportBaseTests
    {
        private static DbConn Open(string database = "vvreports_test", string user = "vvreports")
        {
            return new DbConn(new SILDictionary<string, string>(string.Empty)
            {
                { "Engine", "MySQL" },
                { "Server", "localhost" },
                { "Database", database },
                { "User", user },
                { "Password", "" },
                { "OptionA", "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=5;SslMode=None;" },
                { "RetryCount", "0" },
                { "RetryPause", "0" },
            });
        }

        [Fact]
        public void ATypeGivesItsCategoryAndNameAndTheDefinitionReadsBack()
        {
            var report = new ReportBase { ReportType = ReportTypes.FileTransferByUserByMonth, OrgID = 4, OutputFormat = ReportOutputFormats.CSV };
            Assert.Equal(ReportCategories.FileTransfer, report.ReportCategory);
            Assert.Equal("File Transfer - By User, By Month", report.ReportName);

            var loaded = new ReportBase();
            Assert.True(loaded.LoadFromXML(report.XMLIdentity(true)));
            Assert.Equal(ReportTypes.FileTransferByUserByMonth, loaded.ReportType);
            Assert.Equal(ReportOutputFormats.CSV, loaded.OutputFormat);
            Assert.Equal(4, loaded.OrgID);

            var securityTypes = ReportBase.ReportTypesAsXML(ReportCategories.Security);
            Assert.Contains("SecurityLockedOutUsersCurrent", securityTypes);
            Assert.DoesNotContain("FileTransfer", securityTypes);
        }

        [Fact]
        public void FileTransfersByUserAreCountedAndWrittenAsCsv()
        {
            using (var conn = Open())
            {
                Assert.True(conn.Connect(out string error), error);
                foreach (var sql in new[]
                {
                    "DROP TABLE IF EXISTS log, institutions, users",
                    "CREATE TABLE institutions (ID INT, Name VARCHAR(50))",
                    "CREATE TABLE users (Username VARCHAR(50), LoginName VARCHAR(50), RealName VARCHAR(50))",
                    "CREATE TABLE log (ID INT AUTO_INCREMENT PRIMARY KEY, InstID INT, Username VARCHAR(50), LogTime DATETIME, " +
                        "Action VARCHAR(20), XferSize BIGINT, Error INT, AgentBrand VARCHAR(50), IPAddress VARCHAR(50))",
                    "INSERT INTO institutions VALUES (4, 'Org Four'), (5, 'Org Five')",
                    "INSERT INTO users VALUES ('u1', 'alice', 'Alice A'), ('u2', 'bob', '=Bob')",
                    "INSERT INTO log (InstID, Username, LogTime, Action, XferSize, Error) VALUES " +
                        "(4, 'u1', '2026-01-05 10:00:00', 'file_upload', 1048576, 0), " +
                        "(4, 'u1', '2026-01-06 10:00:00', 'file_upload', 2097152, 0), " +
                        "(4, 'u2', '2026-01-06 11:00:00', 'file_download', 1048576, 0), " +
                        "(4, 'u2', '2026-01-06 12:00:00', 'file_download', 1048576, 1), " +
                        "(5, 'u1', '2026-01-06 12:00:00', 'file_upload', 1048576, 0)",
                })
                {
                    Assert.True(conn.DoExec(sql), sql);
                }

                var report = new ReportBase { ReportType = ReportTypes.FileTransferByUser, OrgID = 4, OutputFormat = ReportOutputFormats.CSV };
                report.AttachValvoVexTech(conn);
                DataTable table = report.CreateReportAsDataTable("Username", true);
                Assert.True(report.FormatReport(table, out string csv));

                var lines = csv.Split(new[] { "\r\n" }, System.StringSplitOptions.None);
                Assert.Equal(3, lines.Length);
                Assert.StartsWith("\"OrgName\",\"Username\",\"Realname\",\"Action\",\"Transfers\"", lines[0]);
                // Failed transfers and other organisations are left out; a value starting like a
                // formula is escaped.
                Assert.StartsWith("\"Org Four\",\"alice\",\"Alice A\",\"Upload\",\"2\"", lines[1]);
                Assert.StartsWith("\"Org Four\",\"bob\",\"'=Bob\",\"Download\",\"1\"", lines[2]);

                // Sorted on a column that holds database nulls (a user the users table lacks has no
                // real name): the nulls come first ascending and last descending.
                Assert.True(conn.DoExec("INSERT INTO log (InstID, Username, LogTime, Action, XferSize, Error) VALUES (4, 'u3', '2026-01-07 10:00:00', 'file_upload', 1048576, 0)"));
                foreach (var (ascending, order) in new[] { (true, "u3 bob alice"), (false, "alice bob u3") })
                {
                    table = report.CreateReportAsDataTable("Realname", ascending);
                    Assert.True(table != null, report.Error);
                    Assert.Equal(order, string.Join(" ", System.Linq.Enumerable.Select(table.Select(), r => r["Username"])));
                }
            }
        }

        // A report by activity names each log action through logniceaction25.xsl, the view 068 ships and the
        // server set-up copies to <WebBaseDir>/templates; org 7031 is this test's.
        [Fact]
        public void ByActivityReportsNameEachAction()
        {
            using (var conn = Open("vvdmz", "vvdmz"))
            {
                Assert.True(conn.Connect(out string error), error);
                foreach (var sql in new[]
                {
                    "DELETE FROM log WHERE InstID = 7031",
                    "DELETE FROM institutions WHERE ID = 7031",
                    "INSERT INTO institutions (ID, Name, BaseURL, NoteSig, SchemeID) VALUES (7031, 'Org Actions', '', '', 100)",
                    "INSERT INTO log (InstID, Username, LogTime, Action, Error) VALUES " +
                        "(7031, 'Automation', '2026-01-05 10:00:00', 'user_suspended', 0), (7031, 'Automation', '2026-01-06 10:00:00', 'user_delete', 0)",
                })
                {
                    Assert.True(conn.DoExec(sql), sql);
                }

                var report = new ReportBase { ReportType = ReportTypes.UserMaintenanceByActivity, OrgID = 7031, OutputFormat = ReportOutputFormats.CSV };
                report.AttachValvoVexTech(conn);
                DataTable table = report.CreateReportAsDataTable("", true);
                Assert.True(table != null, report.Error);
                Assert.True(report.FormatReport(table, out string csv));
                Assert.Contains("\"Org Actions\",\"user_delete\",\"Delete User\",\"1\"", csv);
                Assert.Contains("\"Org Actions\",\"user_suspended\",\"Suspend User\",\"1\"", csv);
            }
        }

        // The storage report including subfolders totals each organization's folders of a type 1xx with the
        // files of its folders of type xx, one statement per type pair; organization 4's own 107 folder counts.
        [Fact]
        public void StorageIncludingSubfoldersTotalsOnlyItsOrganization()
        {
            using (var conn = Open())
            {
                Assert.True(conn.Connect(out string error), error);
                foreach (var sql in new[]
                {
                    "DROP TABLE IF EXISTS folders, files, institutions",
                    "CREATE TABLE institutions (ID INT, Name VARCHAR(50))",
                    "CREATE TABLE folders (ID INT, InstID INT, ParentID INT, FolderPath VARCHAR(256), FolderType INT)",
                    "CREATE TABLE files (ID INT, InstID INT, FolderID INT, FileSize BIGINT)",
                    "INSERT INTO institutions VALUES (4, 'Org Four'), (7, 'Org Seven')",
                    "INSERT INTO folders VALUES (1, 4, 0, '/Four', 107), (2, 4, 1, '/Four/a', 7), (3, 7, 0, '/Seven', 107), (4, 7, 3, '/Seven/a', 7)",
                    "INSERT INTO files VALUES (1, 4, 2, 1048576), (2, 7, 4, 1048576)",
                })
                {
                    Assert.True(conn.DoExec(sql), sql);
                }

                var report = new ReportBase { ReportType = ReportTypes.StorageByFolderIncludingSubFolders, OrgID = 4, OutputFormat = ReportOutputFormats.CSV };
                report.AttachValvoVexTech(conn);
                DataTable table = report.CreateReportAsDataTable("", true);
                Assert.True(table != null, report.Error);
                Assert.True(report.FormatReport(table, out string csv));
                var lines = csv.Split(new[] { "\r\n" }, System.StringSplitOptions.None);
                Assert.Equal(3, lines.Length);
                Assert.StartsWith("\"Org Four\",\"/Four\",\"1\"", lines[1]);
                Assert.StartsWith("\"Org Four\",\"/Four/a\",\"1\"", lines[2]);
            }
        }

        // Org 7930 is these tests'; its name holds markup characters.
        private static void AddMarkupOrg(DbConn conn)
        {
            Assert.True(conn.DoExec("DELETE FROM institutions WHERE ID = 7930"));
            Assert.True(conn.DoExec("INSERT INTO institutions (ID, Name, BaseURL, NoteSig, SchemeID) VALUES (7930, '<i>Smith</i> & Sons', '', '', 100)"));
        }

        [Fact]
        public void HtmlReportsEncodeTheOrganizationName()
        {
            using (var conn = Open("vvdmz", "vvdmz"))
            {
                Assert.True(conn.Connect(out string error), error);
                AddMarkupOrg(conn);
                foreach (var format in new[] { ReportOutputFormats.HTMLNAKED, ReportOutputFormats.HTMLSTYLED })
                {
                    var report = new ReportBase { OrgID = 7930, OutputFormat = format };
                    report.AttachValvoVexTech(conn);
                    var table = new DataTable();
                    table.Columns.Add("Files", typeof(int));
                    table.Rows.Add(1);
                    Assert.True(report.FormatReport(table, out string html));
                    Assert.Contains("<h1>&lt;i&gt;Smith&lt;/i&gt; &amp; Sons", html);
                    Assert.DoesNotContain("<i>", html);
                }
            }
        }

        // A custom report's macros stand for their plain values, a name with & or ' included.
        [Fact]
        public void CustomReportMacrosTakeTheirPlainValues()
        {
            using (var conn = Open("vvdmz", "vvdmz"))
            {
                Assert.True(conn.Connect(out string error), error);
                AddMarkupOrg(conn);
                var report = new ReportBase
                {
                    ReportType = ReportTypes.CustomCustom,
                    OrgID = 7930,
                    ReportTitle = "Bob's orgs",
                    OutputFormat = ReportOutputFormats.CSV,
                    Custom_Fields = "institutions.ID, '[ReportTitle] ([yyyy])' AS Title",
                    Custom_Tables = "institutions",
                    Custom_Criteria = "institutions.Name = '[OrgName]'",
                };
                report.AttachValvoVexTech(conn);
                DataTable table = report.CreateReportAsDataTable("", true);
                Assert.True(table != null, report.Error);
                Assert.Equal(1, table.Rows.Count);
                Assert.Equal("Bob's orgs (" + System.DateTime.Now.Year + ")", table.Rows[0]["Title"]);
            }
        }
    }
}
