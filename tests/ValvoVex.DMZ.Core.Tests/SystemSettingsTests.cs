using Microsoft.Win32;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    /// <summary>
    /// Reads settings that the test writes under the SIL registry root (Mono keeps HKLM as a
    /// folder tree; as root it is writable). The values are removed afterwards.
    /// </summary>
    public class SystemSettingsTests
    {
        private const string Root = @"SOFTWARE\Standard Networks\siLock\";

        [Fact]
        public void NodeIdPrefersFarmOverResilience()
        {
            try
            {
                Assert.Equal(0, SystemSettings.NodeID);
                using (var resil = Registry.LocalMachine.CreateSubKey(Root + "Resil"))
                    resil.SetValue("DMZNode", 3, RegistryValueKind.DWord);
                Assert.Equal(3, SystemSettings.NodeID);
                using (var farm = Registry.LocalMachine.CreateSubKey(Root + "Farm"))
                    farm.SetValue("AppNode", 5, RegistryValueKind.DWord);
                Assert.Equal(5, SystemSettings.NodeID);
            }
            finally
            {
                using (var sil = Registry.LocalMachine.OpenSubKey(Root, true))
                {
                    sil?.DeleteSubKeyTree("Resil", false);
                    sil?.DeleteSubKeyTree("Farm", false);
                }
            }
        }

        [Fact]
        public void DatabaseSettingsComeFromTheOdbcDsn()
        {
            const string dsn = "VVCoreTestDSN";
            try
            {
                using (var odbc = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ODBC\ODBC.INI\" + dsn))
                {
                    odbc.SetValue("Server", "db.local");
                    odbc.SetValue("Database", "vvdata");
                    odbc.SetValue("UID", "uiduser");
                    odbc.SetValue("User", "vvuser");
                }
                // An engine without a siLock subkey of its own leaves the ODBC values standing.
                var settings = SystemSettings.DatabaseSettings(dsn, "VVCoreTestEngine");
                Assert.Equal("db.local", settings["Server"]);
                Assert.Equal("vvdata", settings["Database"]);
                // UID wins over User.
                Assert.Equal("uiduser", settings["User"]);
                // A key the settings do not hold answers the dictionary's default.
                Assert.Equal(string.Empty, settings["NoSuchSetting"]);
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\ODBC\ODBC.INI\" + dsn, false);
            }
        }
    }
}
