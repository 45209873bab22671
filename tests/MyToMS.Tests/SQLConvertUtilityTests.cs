using System;
using System.Collections.Generic;
using System.IO;
using MyToMS;
using Xunit;

namespace MyToMS.Tests
{
    // The silent conversion's steps through SQLConvertUtility, with the settings of an install.xml
    // style file: the MySQL side (MariaDB, database vvdmz of setup.sh) connects for real; no SQL
    // Server runs here, so its connection fails and the conversion stops before anything is
    // changed. PrepConns writes the SQL Server settings to the registry: the server's settings are
    // in a private Mono registry store (MONO_REGISTRY_PATH), read afresh in an application domain
    // of its own, as this process has already read the shared one.
    public class SQLConvertUtilityTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string Root = Path.Combine(Bin, "server-035");

        static void WriteKey(string path, params string[] nameValues)
        {
            TestProgram.WriteRegistryKey(Path.Combine(Root, "registry"), path, nameValues);
        }

        // Runs in the converter's application domain; hands its findings back as domain data.
        static void RunConversion()
        {
            var converter = new SQLConvertUtility();
            var statuses = new List<string>();
            converter.StatusChangeEvent += (s, e) => statuses.Add(e.Status);
            converter.Config.LoadSettings(Path.Combine(Root, "install.xml"));
            converter.PrepConns();

            converter.ConnectMySQL();
            converter.Disconnect();
            converter.DoConversion();

            var sqlServerKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock\SQLServer");
            var silKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Standard Networks\siLock");
            AppDomain.CurrentDomain.SetData("stage", converter.Stage.ToString());
            AppDomain.CurrentDomain.SetData("statuses", string.Join("|", statuses));
            AppDomain.CurrentDomain.SetData("registry", sqlServerKey.GetValue("Server") + ";" + sqlServerKey.GetValue("Database") + ";" +
                sqlServerKey.GetValue("User") + ";" + sqlServerKey.GetValue("Dialect") + ";" + silKey.GetValue("DBEngine"));
        }

        [Fact]
        public void SilentConversion_ConnectsToMySql_StopsAtTheMissingSqlServer_AndLeavesTheEngineOnMySql()
        {
            if (Directory.Exists(Root)) Directory.Delete(Root, true);
            WriteKey(@"SOFTWARE\Standard Networks\siLock", "DSN", "vvdmz", "DBEngine", "MySQL", "Version", "13.0.3.41");
            File.WriteAllText(Path.Combine(Root, "install.xml"),
                "<Install><Settings>" +
                "<MySQL Server=\"localhost\" Database=\"vvdmz\" User=\"vvdmz\" Password=\"\" />" +
                "<SQLServer Server=\"localhost,1\" Database=\"vvtransfer\">" +
                "<Admin AuthMode=\"SQL\" User=\"sa\" Password=\"admin-pw\" />" +
                "<ValvoVex AuthMode=\"Windows\" User=\"vvtransfer\" />" +
                "</SQLServer></Settings></Install>");

            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            AppDomain domain = AppDomain.CreateDomain("MyToMS", null, new AppDomainSetup { ApplicationBase = Bin });
            try
            {
                domain.DoCallBack(RunConversion);
                Assert.Equal("Start", (string)domain.GetData("stage"));
                Assert.Equal("Failed to connect to one of the databases, unable to continue.", (string)domain.GetData("statuses"));
                Assert.Equal("localhost,1;vvtransfer;vvtransfer;Default;MySQL", (string)domain.GetData("registry"));
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }
    }
}
