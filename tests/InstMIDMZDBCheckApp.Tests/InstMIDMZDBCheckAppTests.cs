using System;
using System.IO;
using MySql.Data.MySqlClient;
using ValvoVex.DB;
using Xunit;

namespace InstMIDMZDBCheckApp.Tests
{
    // Runs InstMIDMZDBCheckApp.exe against the vvdb_check6 database that
    // tests/ValvoVex.DB.Tests/setup.sh prepares, with the database settings an installation keeps in
    // the registry (a private Mono registry store, given to the program by MONO_REGISTRY_PATH).
    public class InstMIDMZDBCheckAppTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string RegistryStore = Path.Combine(Bin, "registry-006");

        static int Run(string args)
        {
            TestProgram.RunMono(Bin, "InstMIDMZDBCheckApp.exe", args, RegistryStore, out int exitCode);
            return exitCode;
        }

        static void WriteKey(string path, params string[] nameValues)
        {
            TestProgram.WriteRegistryKey(RegistryStore, path, nameValues);
        }

        [Fact]
        public void Check_ReportsTruncationForAColumnLongerThanTheSchemaAllows()
        {
            WriteKey(@"SOFTWARE\Standard Networks\siLock", "DSN", "vvdbcheck6", "DBEngine", "MySQL");
            WriteKey(@"SOFTWARE\ODBC\ODBC.INI\vvdbcheck6", "Server", "localhost", "Database", "vvdb_check6", "UID", "vvdbtest");
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdb_check6;Uid=vvdbtest;Pwd=;SslMode=None;"))
            {
                conn.Open();
                new DatabaseInitializer(conn).Populate(Path.Combine(Bin, "DatabaseSchema.xml"));
                foreach (string sql in new[] {
                    "ALTER TABLE folders MODIFY COLUMN Name varchar(400)",
                    "INSERT INTO folders (ID, Name) VALUES (1, REPEAT('x', 300))" })
                {
                    using (var cmd = new MySqlCommand(sql, conn)) cmd.ExecuteNonQuery();
                }
            }

            string outFile = Path.Combine(Bin, "dbcheck6-out.txt");
            File.Delete(outFile);
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile));
            Assert.Equal("Error|TruncationRequired|", File.ReadAllText(outFile));
        }

        [Fact]
        public void MissingOutfile_ShowsUsageAndExitsWith1()
        {
            Assert.Equal(1, Run("-schemafile:DatabaseSchema.xml"));
        }
    }
}
