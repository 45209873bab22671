using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using Microsoft.Win32;
using MySql.Data.MySqlClient;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Xunit;

namespace AddToFarm.Tests
{
    /// <summary>
    /// Joins the server of setup.sh (database vvdmz) to the farm database vvdmz_farm. The run works on
    /// its own copy of the machine registry (MONO_REGISTRY_PATH, set before this process first reads
    /// the registry), so the server's settings that other tests read stay as they are.
    /// </summary>
    public class DoConversionTests
    {
        static readonly string Work = Path.Combine(Path.GetTempPath(), "addtofarm-test-" + Process.GetCurrentProcess().Id);

        static DoConversionTests()
        {
            string machineStore = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") ?? "/etc/mono/registry";
            Directory.CreateDirectory(Work);
            Run("cp", "-r \"" + Path.Combine(machineStore, "LocalMachine") + "\" \"" + Work + "\"");
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Work);
        }

        static void Run(string file, string args)
        {
            using (Process p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false }))
                p.WaitForExit();
        }

        static int AllocatedNodeID(string database)
        {
            using (var conn = new MySqlConnection("Server=localhost;Database=" + database + ";Uid=vvdmz;Pooling=false"))
            {
                conn.Open();
                return Convert.ToInt32(new MySqlCommand("SELECT AllocatedNodeID FROM systemsettings WHERE ID = 1", conn).ExecuteScalar());
            }
        }

        [Fact]
        public void DoConversion_PointsTheServerAtTheFarmDatabase_ThenStopsAtThePasswordEncryption()
        {
            using (RegistryKey sil = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock", true))
            {
                Directory.CreateDirectory(Path.Combine(Work, "wwwroot", "templates"));
                sil.SetValue("WebBaseDir", Path.Combine(Work, "wwwroot"));
            }
            string share = Path.Combine(Work, "share");
            Directory.CreateDirectory(share);
            string ini = Path.Combine(Work, "farm.ini");
            File.WriteAllText(ini, "[DATABASE]\nEngine=MySQL\nServer=localhost\nName=vvdmz_farm\nUser=vvdmz\n[FILESHARE]\nUNC=" + share + "\n");

            // The settings key is hidden (CGKI): the configuration stops plainly.
            Assert.Throws<NotSupportedException>(() => new AddToFarmConfig(ini));

            // Behind it: the INI file's settings, with the test's own key.
            var config = (AddToFarmConfig)FormatterServices.GetUninitializedObject(typeof(AddToFarmConfig));
            typeof(AddToFarmConfig).GetField("SIL_REGVAL_DB_MYSQL_PW_ENC_KEY", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(config, "farm-test-key");
            config.MySQLServer = "localhost";
            config.MySQLDatabase = "vvdmz_farm";
            config.MySQLUser = "vvdmz";
            config.MySQLPassword = "";
            config.FSUNC = share;
            config.FSUser = config.FSPassword = "";
            config.AzureBlobSettings = new AzureBlobSettings();
            config.NewWebFarm = true;
            config.ValidateSettings();

            // The SQL Server driver installer stands in for msiexec: nothing to install here.
            string installer = Path.Combine(Path.GetDirectoryName(typeof(AddToFarmConfig).Assembly.Location), "msoledbsql_x64.msi");
            File.WriteAllText(installer, "#!/bin/sh\nexit 0\n");
            Run("chmod", "+x \"" + installer + "\"");

            int farmNodes = AllocatedNodeID("vvdmz_farm");
            var utility = new AddToFarmUtility(config);
            try
            {
                // The share is mounted, the services stopped, the driver found and the farm database
                // written to the registry; the password then needs the encryption component, whose
                // stand-in refuses plainly, so no node is allocated.
                var ex = Assert.Throws<ApplicationException>(() => utility.DoConversion());
                Assert.Equal("Error during conversion: The SNIEncryption component is not available on this platform", ex.Message);
                Assert.Equal(AddToFarmUtility.ConvertStep.SetRegistry, utility.CurrentStep);
                Assert.False(utility.ConversionComplete);
                using (RegistryKey sil = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock"))
                using (RegistryKey mysql = sil.OpenSubKey("MySQL"))
                {
                    Assert.Equal("MySQL", sil.GetValue("DBEngine"));
                    Assert.Equal("vvdmz_farm", mysql.GetValue("Database"));
                    Assert.Equal("vvdmz", mysql.GetValue("User"));
                }
                Assert.Equal(farmNodes, AllocatedNodeID("vvdmz_farm"));
            }
            finally
            {
                Directory.Delete(Work, true);
            }
        }
    }
}
