using System;
using System.IO;
using Xunit;

namespace ValvoVex.DMZ.DatabaseConnectionProvider.Tests
{
    // Runs InstDBCheckApp.exe for the Transfer application: InstDBCheck loads this plug-in
    // (ValvoVex.DMZ.DatabaseConnectionProvider.dll) by file name, and the plug-in opens the
    // Transfer database from the settings an installation keeps in the registry (a private Mono
    // registry store, given to the program by MONO_REGISTRY_PATH). setup.sh creates the database.
    public class TransferDatabaseConnectionProviderTests
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        static readonly string RegistryStore = Path.Combine(Bin, "registry-033");

        static int Run(string args)
        {
            TestProgram.RunMono(Bin, "InstDBCheckApp.exe", args, RegistryStore, out int exitCode);
            return exitCode;
        }

        static void WriteKey(string path, params string[] nameValues)
        {
            TestProgram.WriteRegistryKey(RegistryStore, path, nameValues);
        }

        static string Check(string user)
        {
            WriteKey(@"SOFTWARE\Standard Networks\siLock", "DSN", "vvdmzprov", "DBEngine", "MySQL");
            WriteKey(@"SOFTWARE\ODBC\ODBC.INI\vvdmzprov", "Server", "localhost", "Database", "vvdmzprov_test", "UID", user);
            string outFile = Path.Combine(Bin, "dbcheck-" + user + ".txt");
            File.Delete(outFile);
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile + " -application:transfer"));
            return File.ReadAllText(outFile);
        }

        [Fact]
        public void TheTransferDatabaseIsOpenedFromTheRegistrySettingsAndChecked()
        {
            // The database holds no table the schema would change: nothing to report.
            Assert.Equal("", Check("vvdmzprov"));
        }

        [Fact]
        public void AFailedConnectStopsTheCheckWithTheProvidersError()
        {
            Assert.Equal("Error|ErrorCheckingDatabase|Unable to connect to Transfer Database", Check("vvdmznouser"));
        }
    }
}
