using System.Collections.Generic;
using Microsoft.Win32;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    /// <summary>
    /// Registry changes through the auditing service land in the registry and in registryaudit
    /// (MariaDB from setup.sh), under a subkey no other test uses.
    /// </summary>
    public class AuditingRegistryServiceTests
    {
        private const string Subkey = "VVCoreAuditTest";

        [Fact]
        public void ChangesAreWrittenAndAuditedOnceEach()
        {
            using (DbConn conn = DbConnTests.Open())
            {
                Assert.True(conn.Connect(out string error), error);
                Assert.True(conn.DoExec("DROP TABLE IF EXISTS registryaudit"));
                Assert.True(conn.DoExec("CREATE TABLE registryaudit (ID INT AUTO_INCREMENT PRIMARY KEY, Stamp DATETIME, NodeID INT DEFAULT 0, " +
                    "AuditOperation VARCHAR(255), KeyName VARCHAR(255), PairName VARCHAR(255), PairKind VARCHAR(255), PairValue TEXT)"));
                var service = new AuditingRegistryService(null, conn, new WebfarmSettings { NodeId = 4 });
                try
                {
                    service.SetValvovexRegistrySubkeyValue(Subkey, "Port", 3501, RegistryValueKind.DWord);
                    service.SetValvovexRegistrySubkeyValue(Subkey, "Port", 3501, RegistryValueKind.DWord);
                    Assert.Equal(3501, service.GetValvovexRegistrySubkeyValue(Subkey, "Port", 0));
                    service.DeleteValvovexRegistrySubkeyValue(Subkey, "Port");

                    Assert.Equal(0, service.GetValvovexRegistrySubkeyValue(Subkey, "Port", 0));
                    Assert.Equal(1, conn.ReadValueAsInt("SELECT COUNT(*) FROM registryaudit WHERE AuditOperation='STORE' AND PairValue='3501' AND NodeID=4 AND KeyName=@k",
                        new Dictionary<string, object> { { "@k", @"Standard Networks\siLock\" + Subkey } }));
                    Assert.Equal(1, conn.ReadValueAsInt("SELECT COUNT(*) FROM registryaudit WHERE AuditOperation='DELETE' AND PairName='Port'"));
                }
                finally
                {
                    Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\Standard Networks\siLock\" + Subkey, false);
                    conn.DoExec("DROP TABLE IF EXISTS registryaudit");
                }
            }
        }
    }
}
