using System.Collections.Generic;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    /// <summary>
    /// Runs against the local MariaDB that setup.sh starts (database vvcore_test, user
    /// vvcoretest with an empty password).
    /// </summary>
    public class DbConnTests
    {
        internal static DbConn Open(string database = "vvcore_test")
        {
            var conn = new DbConn(new SILDictionary<string, string>(string.Empty)
            {
                { "Engine", "MySQL" },
                { "Server", "localhost" },
                { "Database", database },
                { "User", "vvcoretest" },
                { "Password", "" },
                { "OptionA", "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=5;SslMode=None;" },
                { "RetryCount", "0" },
                { "RetryPause", "0" },
            });
            return conn;
        }

        [Fact]
        public void ExecutesAndReadsWithParameters()
        {
            using (var conn = Open())
            {
                Assert.True(conn.Connect(out string error), error);
                Assert.True(conn.DoExec("DROP TABLE IF EXISTS corecheck"));
                Assert.True(conn.DoExec("CREATE TABLE corecheck (ID INT, Name VARCHAR(50))"));
                Assert.True(conn.DoExec("INSERT INTO corecheck (ID, Name) VALUES (@id, @name)",
                    new Dictionary<string, object> { { "@id", 7 }, { "@name", "it's seven" } }));

                Assert.Equal(7, conn.ReadValueAsInt("SELECT ID FROM corecheck WHERE Name = @name",
                    new Dictionary<string, object> { { "@name", "it's seven" } }));
                // A value that is not a number reads as -1.
                Assert.Equal(-1, conn.ReadValueAsInt("SELECT Name FROM corecheck"));
                Assert.Equal(7, conn.ReadValueAsInt("SELECT ID FROM corecheck WHERE" + conn.BuildLikeForSQL("Name", "it's*")));
                Assert.True(conn.DoExec("DROP TABLE corecheck"));
            }
        }

        [Fact]
        public void ConnectFailsPlainlyForAMissingDatabase()
        {
            using (var conn = Open("vvcore_no_such_db"))
            {
                Assert.False(conn.Connect(out string error));
                Assert.Contains("Could not connect", error);
            }
        }

        [Theory]
        [InlineData("select Name, Size from files where Name = 'drop; delete'", true)]
        [InlineData("select Name from files where Name = 'unclosed", false)]
        [InlineData("select Name from files; delete from files", false)]
        [InlineData("select Name from files -- comment", false)]
        [InlineData("select Name from files union select Password from users", false)]
        [InlineData("update files set Name = 'x' where ID = 1", false)]
        public void ReportQueriesAreScreened(string query, bool valid)
        {
            string reason = string.Empty;
            Assert.Equal(valid, DbConn.IsValidSELECTQuery(query, ref reason));
        }
    }
}
