using System;
using System.IO;
using MySql.Data.MySqlClient;
using ValvoVex.DB;
using Xunit;

namespace InstDBCheckApp.Tests
{
    // Runs InstDBCheckApp.exe against the vvdb_check database that tests/ValvoVex.DB.Tests/setup.sh
    // prepares, through the Automation provider plug-in and the settings an installation keeps in
    // the registry (a private Mono registry store, given to the program by MONO_REGISTRY_PATH).
    public partial class InstDBCheckAppTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string RegistryStore = Path.Combine(Bin, "registry-053");

        static int Run(string args)
        {
            TestProgram.RunMono(Bin, "InstDBCheckApp.exe", args, RegistryStore, out int exitCode);
            return exitCode;
        }

        static void WriteKey(string path, params string[] nameValues)
        {
            TestProgram.WriteRegistryKey(RegistryStore, path, nameValues);
        }

        static void WriteAutomationSettings(string user = "vvdbtest")
        {
            WriteKey(@"Software\ZenbeZo\ValvoVexCentral", "Dialect", "MYSQL", "StatsDSN", "DSN=vvdbcheck;");
            WriteKey(@"SOFTWARE\ODBC\ODBC.INI\vvdbcheck", "Server", "localhost", "Database", "vvdb_check", "UID", user, "PWD", "");
        }

        [Fact]
        public void Check_ReportsTruncationForAColumnLongerThanTheSchemaAllows()
        {
            WriteAutomationSettings();
            string schemaFile = Path.Combine(Bin, "DatabaseSchema.xml");
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdb_check;Uid=vvdbtest;Pwd=;SslMode=None;"))
            {
                conn.Open();
                new DatabaseInitializer(conn).Populate(schemaFile);
                foreach (string sql in new[] {
                    "ALTER TABLE users MODIFY COLUMN RealName varchar(400)",
                    "INSERT INTO users (Username, RealName) VALUES ('longname', REPEAT('x', 300))" })
                {
                    using (var cmd = new MySqlCommand(sql, conn)) cmd.ExecuteNonQuery();
                }
            }

            string outFile = Path.Combine(Bin, "dbcheck-out.txt");
            File.Delete(outFile);
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile + " -application:automation"));
            Assert.Equal("Error|TruncationRequired|", File.ReadAllText(outFile));
        }

        [Fact]
        public void Check_ReportsARefusedLoginAsACredentialsIssue()
        {
            WriteAutomationSettings("vvdbnouser");
            string outFile = Path.Combine(Bin, "dbcheck-cred-out.txt");
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile + " -application:automation"));
            Assert.StartsWith("Error|Credentials|", File.ReadAllText(outFile));
        }

        [Fact]
        public void Check_TakesNoPasswordFromTheOldUserValue()
        {
            WriteKey(@"Software\ZenbeZo\ValvoVexCentral", "Dialect", "MYSQL", "StatsDSN", "DSN=vvdbcheck;");
            WriteKey(@"SOFTWARE\ODBC\ODBC.INI\vvdbcheck", "Server", "localhost", "Database", "vvdb_check", "User", "vvdbtest");
            string outFile = Path.Combine(Bin, "dbcheck-olduser-out.txt");
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile + " -application:automation"));
            Assert.DoesNotContain("Credentials", File.ReadAllText(outFile));
        }

        [Fact]
        public void MissingOutfile_ShowsUsageAndExitsWith1()
        {
            Assert.Equal(1, Run("-schemafile:DatabaseSchema.xml"));
        }
    }
}
