using System.Collections.Generic;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ValvoVex.DMZ.ClassLib.Tests
{
    // Needs the server that setup.sh prepares (MariaDB, database vvdmz_libtest, DSN vvdmz_libtest in the registry).
    public class SILDBWrapTests
    {
        static SILGlobals Connect()
        {
            var globs = new SILGlobals("ClassLibTests");
            globs.InitGlobals(null);
            globs.TheDSN = "vvdmz_libtest";
            globs.InitVariables(false);
            Assert.True(globs.DBConnected());
            globs.objWrap.DoUpdateQuery("CREATE TABLE IF NOT EXISTS classlib_probe (ID INT PRIMARY KEY, Name VARCHAR(64), Stamp DATETIME)");
            globs.objWrap.DoUpdateQuery("DELETE FROM classlib_probe");
            return globs;
        }

        [Fact]
        public void InsertReadUpdate_PassValuesAsParameters()
        {
            var globs = Connect();
            var wrap = globs.objWrap;
            string table = "classlib_probe";
            var values = new SILDictionary<string, string>(string.Empty) { { "ID", "1" }, { "Name", "O'Brien \\ x" } };
            var raw = new SILDictionary<string, string>(string.Empty) { { "Stamp", wrap.NiceNow() } };
            Assert.Equal(40, wrap.DoInsertQuery(ref table, ref values, ref raw));

            Assert.Equal("O'Brien \\ x", wrap.GetValue("SELECT Name FROM classlib_probe WHERE ID=1", "Name"));
            Assert.True(wrap.Exists("SELECT 1 FROM classlib_probe WHERE Name=" + wrap.QuoteForSQL("O'Brien \\ x")));
            Assert.Equal("", wrap.GetValue("SELECT Name FROM classlib_probe WHERE ID=2", "Name"));
            Assert.Null(wrap.DoReadQueryRow("SELECT * FROM classlib_probe WHERE ID=2"));

            Assert.True(wrap.DoUpdateQuery("UPDATE classlib_probe SET Name=@n WHERE ID=1", new Dictionary<string, object> { { "@n", "new" } }));
            Assert.Equal(1, wrap.LastUpdateAffectedRows);
            Assert.Equal("new", wrap.DoReadQueryRow("SELECT * FROM classlib_probe WHERE ID=1")["Name"]);
            globs.CleanupVariables();
            Assert.False(globs.DBConnected());
        }

        [Fact]
        public void FailedQueries_AnswerAsTheCallersExpect()
        {
            var globs = Connect();
            var wrap = globs.objWrap;
            Assert.Equal(SILDBWrap.ERROR_VALUE, wrap.GetValue("SELECT Nope FROM no_such_table", "Nope", false));
            Assert.False(wrap.DoUpdateQuery("UPDATE no_such_table SET x=1"));
            ADORecordset rs = null;
            Assert.False(wrap.DoReadQuery("SELECT * FROM no_such_table", ref rs, true, false));
            string table = "classlib_probe";
            var dup = new SILDictionary<string, string>(string.Empty) { { "ID", "7" } };
            SILDictionary<string, string> none = null;
            Assert.Equal(40, wrap.DoInsertQuery(ref table, ref dup, ref none));
            Assert.Equal(10, wrap.DoInsertQuery(ref table, ref dup, ref none));
            Assert.Throws<SILException>(() => new SqlUpdateBuilder(wrap, "classlib_probe").AddColumnValue("Name", "all").Execute());
            globs.CleanupVariables();
        }

        [Fact]
        public void BasicBuilder_SelectsCountsAndLimits()
        {
            var globs = Connect();
            var wrap = globs.objWrap;
            for (int i = 1; i <= 5; i++)
                wrap.DoUpdateQuery("INSERT INTO classlib_probe (ID,Name) VALUES (" + i + ",'n" + (i % 2) + "')");
            var b = new SQLBasicBuilder(wrap, "classlib_probe", true)
                .AddColumnToSelect("classlib_probe", "ID")
                .AddAndColumnEqualsToWhere("Name", "n1")
                .AddColumnToOrderBy("ID", SQLBasicBuilder.OrderDirection.Descending)
                .SetLimit(2);
            Assert.Equal(3, b.CountQuery(""));
            using (var rs = b.SelectQuery())
            {
                Assert.Equal("5", rs["ID"].Value.ToString());
                rs.MoveNext();
                Assert.Equal("3", rs["ID"].Value.ToString());
                rs.MoveNext();
                Assert.True(rs.EOF);
            }
            globs.CleanupVariables();
        }
    }
}
