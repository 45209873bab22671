using Microsoft.Win32;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    /// <summary>
    /// Reads settings that the test writes to the registry (Mono keeps HKLM as a folder tree; as
    /// root it is writable), under names no other test uses. They are removed afterwards.
    /// </summary>
    public class SystemSettingsTests
    {
        private const string Dsn = "VVCoreTestDSN";
        private const string Engine = "VVCoreTestEngine";
        private const string OdbcKey = @"SOFTWARE\ODBC\ODBC.INI\" + Dsn;
        private const string EngineKey = @"SOFTWARE\Standard Networks\siLock\" + Engine;

        [Fact]
        public void DatabaseSettingsComeFromTheDsnAndTheEngineKeyWins()
        {
            try
            {
                using (var odbc = Registry.LocalMachine.CreateSubKey(OdbcKey))
                {
                    odbc.SetValue("Server", "db.local");
                    odbc.SetValue("Database", "vvdata");
                    odbc.SetValue("UID", "uiduser");
                    odbc.SetValue("User", "vvuser");
                }
                using (var engine = Registry.LocalMachine.CreateSubKey(EngineKey))
                    engine.SetValue("Server", "engine.local");

                var settings = SystemSettings.DatabaseSettings(Dsn, Engine);

                Assert.Equal("engine.local", settings["Server"]);
                Assert.Equal("vvdata", settings["Database"]);
                // UID wins over User.
                Assert.Equal("uiduser", settings["User"]);
                // A key the settings do not hold answers the dictionary's default.
                Assert.Equal(string.Empty, settings["NoSuchSetting"]);
            }
            finally
            {
                Registry.LocalMachine.DeleteSubKeyTree(OdbcKey, false);
                Registry.LocalMachine.DeleteSubKeyTree(EngineKey, false);
            }
        }
    }
}
