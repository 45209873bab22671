using System;
using System.IO;
using MySql.Data.MySqlClient;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Reports;
using Xunit;

namespace CreateReports.Tests
{
    // Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN and file
    // store in the registry). The rows used here belong to organization 7013.
    public class CreateReportsTests
    {
        private static void Exec(MySqlConnection conn, string sql, params object[] values)
        {
            using (var cmd = new MySqlCommand(sql, conn))
            {
                for (int i = 0; i < values.Length; i++)
                    cmd.Parameters.AddWithValue("@p" + i, values[i]);
                cmd.ExecuteNonQuery();
            }
        }

        // Runs the reports due today into their folder. Storing a file needs the organization's key in
        // the file store's encryption, which a server without a licensed key set-up does not have: the
        // report runs and its file is refused plainly, so the task reports the failure and writes no .ok.
        [Fact]
        public void CreateReports_RunsTheReportsDueToday_AndReportsTheRefusedStore()
        {
            var definition = new ReportBase { ReportTitle = "Auditors list", ReportType = ReportTypes.UserStatusUserListForAuditors, OutputFormat = ReportOutputFormats.CSV };
            string xml = definition.XMLIdentity(true);
            string otherDay = DateTime.Now.AddDays(3).DayOfWeek.ToString().Substring(0, 3).ToLowerInvariant();
            Directory.CreateDirectory(Path.Combine(SystemSettings.FilesBaseDir, "7013", "701301"));
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            {
                conn.Open();
                foreach (var t in new[] { "institutions WHERE ID=7013", "folders WHERE InstID=7013", "reports WHERE InstID=7013", "files WHERE InstID=7013" })
                    Exec(conn, "DELETE FROM " + t);
                Exec(conn, "INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID) VALUES (7013,'Reports org','','',100)");
                Exec(conn, "INSERT INTO folders (ID,InstID,ParentID,Name,FolderPath,FolderType) VALUES (701301,7013,0,'Reports','Reports',4)");
                Exec(conn, "INSERT INTO reports (InstID,ReportCategory,ReportType,ReportTitle,SaveInFolder,Schedule,Definition) VALUES " +
                     "(7013,4,0,'Auditors list','/Reports','all',@p0),(7013,4,0,'Month day list','/Reports',@p1,@p0)," +
                     "(7013,4,0,'Other weekday list','/Reports',@p2,@p0),(7013,4,0,'Unscheduled list','/Reports','',@p0)," +
                     "(7013,10,0,'Template','/Reports','all',@p0)",
                     xml, "0" + DateTime.Now.Day, otherDay);
            }

            string workDir = Path.Combine(Path.GetTempPath(), "vvdmz-createreports");
            string output = TestProgram.RunInFreshFolder(workDir, "CreateReports.exe");

            Assert.Contains("organization 'Reports org' (#7013)", output);
            Assert.Contains("2 reports were attempted and 0 succeeded", output);
            Assert.Contains("Failed to create or write report 'Auditors list' in org #7013 to folder '/Reports'", output);
            Assert.Contains("Failed to create or write report 'Month day list'", output);
            Assert.DoesNotContain("'Other weekday list' in org", output);
            Assert.DoesNotContain("'Template'", output);
            Assert.False(File.Exists(Path.Combine(workDir, "CreateReports.ok")));
        }
    }
}
