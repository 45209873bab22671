using System;
using System.IO;
using MySql.Data.MySqlClient;
using Xunit;

namespace ClaimWork.Tests
{
    // Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz from 043,
    // which also creates the stored procedure ips_ClaimSchedWork). This node is 0 (no Resil\DMZNode).
    public class ClaimWorkTests
    {
        private static object Exec(string sql)
        {
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            using (var cmd = new MySqlCommand(sql, conn))
            {
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        private static int Run(params string[] args)
        {
            TestProgram.RunMono(null, "ClaimWork.exe", string.Join(" ", args), out int exitCode);
            return exitCode;
        }

        [Fact]
        public void ClaimWork_ClaimsAFreePeriodForThisNode()
        {
            Exec("DELETE FROM schedwork WHERE TaskName='cw042free'");
            Assert.Equal(0, Run("/task=cw042free", "/period=3"));
            Assert.Equal("0", Exec("SELECT CONCAT(NodeID) FROM schedwork WHERE TaskName='cw042free' AND Period=2 AND ClaimDate=CURDATE()"));
        }

        [Fact]
        public void ClaimWork_LeavesAPeriodAnotherNodeClaimed_AndRefusesAMissingPeriod()
        {
            Exec("DELETE FROM schedwork WHERE TaskName='cw042taken'");
            Exec("INSERT INTO schedwork (TaskName,Period,ClaimDate,NodeID,ClaimStamp) VALUES ('cw042taken',0,CURDATE(),2,NOW())");
            Assert.Equal(1, Run("/task=cw042taken", "/period=1"));
            Assert.Equal(1, Run("/task=cw042taken"));
            Assert.Equal("2", Exec("SELECT CONCAT(NodeID) FROM schedwork WHERE TaskName='cw042taken'"));
        }
    }
}
