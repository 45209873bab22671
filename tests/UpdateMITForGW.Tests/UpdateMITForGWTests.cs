using System;
using System.IO;
using MySql.Data.MySqlClient;
using Xunit;

namespace UpdateMITForGW.Tests
{
    // Needs the server that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh prepares (database vvdmz, DSN in the registry).
    public class UpdateMITForGWTests
    {
        private const string Host = "127.0.0.70";
        private static readonly string Dir = Path.Combine(Path.GetTempPath(), "vvdmz-updatemitforgw");
        private static readonly string Ok = Path.Combine(Dir, "ok.txt");
        private static readonly string Err = Path.Combine(Dir, "err.txt");

        private static object Exec(string sql)
        {
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            using (var cmd = new MySqlCommand(sql, conn))
            {
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        private static string Run(string action)
        {
            return TestProgram.RunMono(null, "UpdateMITForGW.exe", "-action " + action +
                " -ip " + Host + " -successfile \"" + Ok + "\" -errorfile \"" + Err + "\"", out _);
        }

        private static void Reset()
        {
            if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
            Directory.CreateDirectory(Dir);
        }

        [Fact]
        public void UpdateMITForGW_AddsAndRemovesTheGatewayTrustedHost()
        {
            Exec("DELETE FROM hostpermits WHERE Host='" + Host + "'");
            Reset();
            string output = Run("addtrustedhost");
            Assert.True(File.Exists(Ok), output);
            Assert.Equal("0,10,1,9990,ValvoVex Gateway", Exec("SELECT CONCAT_WS(',',InstID,PermitID,Rule,Priority,Comment) FROM hostpermits WHERE Host='" + Host + "'"));

            Reset();
            output = Run("removetrustedhost");
            Assert.True(File.Exists(Ok), output);
            Assert.Equal(0L, Convert.ToInt64(Exec("SELECT COUNT(*) FROM hostpermits WHERE Host='" + Host + "'")));
        }

        [Fact]
        public void UpdateMITForGW_AnUnknownActionWritesTheErrorFile_AndRemovesAnOldSuccessFile()
        {
            Reset();
            File.WriteAllText(Ok, "old");
            Run("renametrustedhost");
            Assert.False(File.Exists(Ok));
            Assert.Contains("Invalid action: renametrustedhost", File.ReadAllText(Err));
        }
    }
}
