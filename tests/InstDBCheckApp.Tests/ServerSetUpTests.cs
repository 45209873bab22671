using System.IO;
using Xunit;

namespace InstDBCheckApp.Tests
{
    public partial class InstDBCheckAppTests
    {
        // The Automation plug-in on the DSN of the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh sets up,
        // its ODBC entry as that set-up writes it into the machine's registry.
        [Fact]
        public void Check_RunsOnTheDsnTheServerSetUpWrites()
        {
            WriteKey(@"Software\ZenbeZo\ValvoVexCentral", "Dialect", "MYSQL", "StatsDSN", "DSN=vvdmz;");
            string odbc = Path.Combine(RegistryStore, "LocalMachine", "software", "odbc", "odbc.ini", "vvdmz");
            Directory.CreateDirectory(odbc);
            File.Copy("/etc/mono/registry/LocalMachine/software/odbc/odbc.ini/vvdmz/values.xml", Path.Combine(odbc, "values.xml"), true);

            string outFile = Path.Combine(Bin, "dbcheck-server-out.txt");
            Assert.Equal(0, Run("-schemafile:DatabaseSchema.xml -outfile:" + outFile + " -application:automation"));
            string output = File.ReadAllText(outFile);
            Assert.DoesNotContain("ErrorCheckingDatabase", output);
            Assert.DoesNotContain("Credentials", output);
        }
    }
}
