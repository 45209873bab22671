using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ConsistencyRepair;
using MySql.Data.MySqlClient;
using ValvoVex.DMZ.Core.FileSystem.Driver.CrsFile;
using Xunit;

namespace ConsistencyRepair.Tests
{
    // Form1 on the X display of setup.sh (Xvfb :14) applies the fix files that 040 ConsistencyCheck
    // writes in <NonWeb>\Scheduler: the SQL lines on the database vvdmz_cr004 (the tables of vvdmz,
    // emptied) after the password prompt, then the file store commands. The server's settings are in a
    // private Mono registry store (MONO_REGISTRY_PATH); this process has already read the shared one,
    // so the form runs in an application domain of its own, which reads the registry afresh.
    public class ConsistencyRepairTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string Root = Path.Combine(Bin, "server-004");

        static void WriteKey(string path, params string[] nameValues)
        {
            TestProgram.WriteRegistryKey(Path.Combine(Root, "registry"), path, nameValues);
        }

        static List<string> Column(MySqlConnection conn, string sql, int index = 0)
        {
            var values = new List<string>();
            using (var cmd = new MySqlCommand(sql, conn))
            using (var reader = cmd.ExecuteReader())
                while (reader.Read()) values.Add(reader.GetString(index));
            return values;
        }

        static string Scalar(MySqlConnection conn, string sql)
        {
            using (var cmd = new MySqlCommand(sql, conn)) return Convert.ToString(cmd.ExecuteScalar());
        }

        // Runs in the form's application domain: shows Form1, presses Start once the fix files are
        // listed, answers the password prompt with OK (the database user has an empty password) and
        // closes each message box, noting its caption.
        static void RunForm()
        {
            var captions = new List<string>();
            var answered = new HashSet<Form>();
            using (var form = new Form1())
            {
                var timer = new Timer { Interval = 100 };
                timer.Tick += (s, e) =>
                {
                    Form[] open = Application.OpenForms.Cast<Form>().ToArray();
                    if (open.Length == 1 && captions.Contains("Complete"))
                        form.Close();
                    foreach (Form dialog in open.Where(f => f != form && answered.Add(f)))
                    {
                        if (!(dialog is PasswordPrompt))
                            captions.Add(dialog.Text);
                        dialog.DialogResult = DialogResult.OK;
                    }
                };
                form.Shown += (s, e) =>
                {
                    timer.Start();
                    Button start = form.Controls.OfType<Button>().Single(b => b.Text == "Start");
                    form.BeginInvoke((Action)start.PerformClick);
                };
                Application.Run(form);
            }
            AppDomain.CurrentDomain.SetData("captions", string.Join("|", captions));
        }

        [Fact]
        public void Start_AppliesTheSqlLinesAndTheFileStoreCommandsOf040_ThenRemovesTheFixFiles()
        {
            if (Directory.Exists(Root)) Directory.Delete(Root, true);
            string nonWeb = Path.Combine(Root, "nonweb"), files = Path.Combine(nonWeb, "Files"), scheduler = Path.Combine(nonWeb, "Scheduler");
            WriteKey(@"SOFTWARE\Standard Networks\siLock", "DSN", "vvdmzcr004", "DBEngine", "MySQL", "NonWebBaseDir", nonWeb);
            WriteKey(@"SOFTWARE\ODBC\ODBC.INI\vvdmzcr004", "Server", "localhost", "Database", "vvdmz_cr004", "UID", "vvdmz");
            foreach (string dir in new[] { "Logs", "Scheduler", "Files/5001/6", "Files/5001/9" })
                Directory.CreateDirectory(Path.Combine(nonWeb, dir));
            // 123 has no row, 124's row is in folder 7 (no directory yet), 126 has a row and no file;
            // folder 9 has no row.
            File.WriteAllText(Path.Combine(files, "5001/6/123"), "orphan");
            File.WriteAllText(Path.Combine(files, "5001/6/124"), "misplaced");
            foreach (string f in new[] { "123", "124" })
                File.SetLastWriteTime(Path.Combine(files, "5001/6", f), DateTime.Now.AddDays(-2));

            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz_cr004;Uid=vvdmz;Pwd=;SslMode=None;"))
            {
                conn.Open();
                var sqls = new List<string>();
                foreach (string table in Column(conn, "SELECT table_name FROM information_schema.tables WHERE table_schema='vvdmz_cr004'"))
                    sqls.Add("DROP TABLE `" + table + "`");
                // Each table as SHOW CREATE TABLE gives it: that opens the table as other statements do, so
                // MariaDB recovers a MyISAM table that a server stop left marked (CREATE TABLE ... LIKE refuses it).
                foreach (string table in Column(conn, "SELECT table_name FROM information_schema.tables WHERE table_schema='vvdmz' AND table_type='BASE TABLE'"))
                    sqls.Add(Column(conn, "SHOW CREATE TABLE vvdmz.`" + table + "`", 1)[0]);
                sqls.Add("INSERT INTO institutions (ID,Name,BaseURL,NoteSig,SchemeID) VALUES (5001,'Repair org','','',100)");
                sqls.Add("INSERT INTO folders (ID,InstID,FolderType,Name,ParentID) VALUES (6,5001,4,'Distribution',0),(7,5001,4,'Other',0)");
                sqls.Add("INSERT INTO files (ID,InstID,FolderID,OriginalFilename,FileSize,UploadStamp,OriginalFileTypeID,CurrentFileTypeID,Thumbnail) VALUES " +
                         "(124,5001,7,'misplaced.txt',9,TIMESTAMPADD(DAY,-2,NOW()),31,31,0),(126,5001,6,'gone.txt',7,TIMESTAMPADD(DAY,-2,NOW()),31,31,0)");
                foreach (string sql in sqls)
                {
                    using (var cmd = new MySqlCommand(sql, conn)) cmd.ExecuteNonQuery();
                }
                TestProgram.RunMono(scheduler, "ConsistencyCheck.exe", "", Path.Combine(Root, "registry"), out _);
                Assert.Contains("move \"5001|6|124\" \"5001|7|124\"", File.ReadAllText(Path.Combine(scheduler, "ConsistencyCheck.CRS")));
                Assert.Contains("DELETE FROM files WHERE ID='126';", File.ReadAllText(Path.Combine(scheduler, "ConsistencyCheck.SQL")));
                // A blank line in the file-store commands is passed over; a move of a file that is no longer
                // there fails, and its error box (no caption) comes before Complete.
                File.AppendAllText(Path.Combine(scheduler, "ConsistencyCheck.CRS"), "\r\n\r\nmove \"5001|6|125\" \"5001|7|125\"\r\n");

                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
                if (Environment.GetEnvironmentVariable("DISPLAY") == null)
                    Environment.SetEnvironmentVariable("DISPLAY", ":14");
                AppDomain domain = AppDomain.CreateDomain("ConsistencyRepair", null, new AppDomainSetup { ApplicationBase = Bin });
                try
                {
                    domain.DoCallBack(RunForm);
                    Assert.Equal("|Complete", domain.GetData("captions"));
                }
                finally
                {
                    AppDomain.Unload(domain);
                }

                Assert.Equal("124:7", Scalar(conn, "SELECT GROUP_CONCAT(ID, ':', FolderID) FROM files"));
                Assert.Equal("misplaced", File.ReadAllText(Path.Combine(files, "5001/7/124")));
                Assert.False(File.Exists(Path.Combine(files, "5001/6/124")));
                Assert.False(File.Exists(Path.Combine(files, "5001/6/123")));
                Assert.False(Directory.Exists(Path.Combine(files, "5001/9")));
                Assert.False(File.Exists(Path.Combine(scheduler, "ConsistencyCheck.SQL")));
                Assert.False(File.Exists(Path.Combine(scheduler, "ConsistencyCheck.CRS")));
            }
        }
    }
}
