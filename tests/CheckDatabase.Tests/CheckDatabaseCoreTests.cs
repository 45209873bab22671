using System;
using System.Collections.Generic;
using System.IO;
using CheckDatabase;
using Microsoft.Win32;
using MySql.Data.MySqlClient;
using ValvoVex.DMZ.Core;
using Xunit;
using static ValvoVex.DB.DbSchema;

namespace CheckDatabase.Tests
{
    // The wizard's check and fix, through CheckDatabaseCore, against the database vvdmz_chk007 that
    // setup.sh creates. The program takes its database from the registry's DSN; this test process
    // shares the server's registry, so the core is given the settings of a DSN of its own (an ODBC
    // key, read by SystemSettings as the program reads its DSN). DatabaseSchema.xml is read from the
    // current directory, as in the program.
    public class CheckDatabaseCoreTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

        class CheckDatabaseCoreOnDsn : CheckDatabaseCore
        {
            public CheckDatabaseCoreOnDsn(string dsn)
            {
                m_settings = SystemSettings.DatabaseSettings(dsn, null);
            }
        }

        static string Scalar(MySqlConnection conn, string sql)
        {
            using (var cmd = new MySqlCommand(sql, conn)) return Convert.ToString(cmd.ExecuteScalar());
        }

        [Fact]
        public void Check_ListsRowsLongerThanTheSchemaAllows_AndFixTruncatesOneToTheSchemaLength()
        {
            using (RegistryKey odbc = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ODBC\ODBC.INI\vvdmzchk007"))
            {
                odbc.SetValue("Server", "localhost");
                odbc.SetValue("Database", "vvdmz_chk007");
                odbc.SetValue("UID", "vvdmz");
            }
            Directory.SetCurrentDirectory(Bin);

            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz_chk007;Uid=vvdmz;Pwd=;SslMode=None;"))
            {
                conn.Open();
                // folders.Name is varchar(255) in DatabaseSchema.xml; this database's column is wider.
                foreach (string sql in new[] {
                    "DROP TABLE IF EXISTS folders",
                    "CREATE TABLE folders (ID int NOT NULL PRIMARY KEY, InstID int DEFAULT 0, Name varchar(400), Description varchar(255))",
                    "INSERT INTO folders VALUES (1, 7, CONCAT(REPEAT('a', 250), REPEAT('b', 50)), 'long'), (2, 7, 'short', 'ok'), (3, 7, REPEAT('c', 280), 'long too')" })
                {
                    using (var cmd = new MySqlCommand(sql, conn)) cmd.ExecuteNonQuery();
                }

                var core = new CheckDatabaseCoreOnDsn("vvdmzchk007");
                var issues = new List<Tuple<DbTable, DbTableColumn, string, string>>();
                core.DataLengthExceedsLimitEvent += (s, e) =>
                    issues.Add(Tuple.Create(e.Table, e.Column, e.Record.Find(kvp => kvp.Key.ToLower() == "id").Value, e.Data));

                Assert.False(core.CheckLongDatabaseRecords());
                Assert.Equal(new[] { "folders.Name#1", "folders.Name#3" },
                    issues.ConvertAll(i => i.Item1.TableName + "." + i.Item2.Name + "#" + i.Item3).ToArray());

                var first = issues[0];
                Assert.Equal(255, first.Item2.CharLen);
                Assert.True(core.FixLongDatabaseRecord(first.Item1, first.Item2, first.Item3, first.Item4, first.Item2.CharLen));
                Assert.Equal(new string('a', 250) + new string('b', 5), Scalar(conn, "SELECT Name FROM folders WHERE ID=1"));
                Assert.Equal("280", Scalar(conn, "SELECT LENGTH(Name) FROM folders WHERE ID=3"));

                issues.Clear();
                Assert.False(core.CheckLongDatabaseRecords());
                Assert.Equal("3", Assert.Single(issues).Item3);
            }
        }
    }
}
