using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Xunit;

namespace MIDMZHA.Tests
{
    /// <summary>
    /// Runs the HA service under mono-service against the private MariaDB that setup.sh starts on
    /// 127.0.0.1:3317 (so stopping it touches no other test's database). The service gets a
    /// registry of its own (MONO_REGISTRY_PATH) holding its DB, file store, log and mail settings;
    /// alerts go to the SMTP sink on 2527.
    /// </summary>
    public class HaServiceTests
    {
        private const string Dir = "/tmp/vvhatest";
        private static readonly string Registry = Dir + "/registry";
        private static readonly string ServiceExe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../054_ValvoVexDMZServices/src/bin/Debug/MIDMZHA.exe"));

        private static void WriteKey(string path, params (string name, object value)[] values)
        {
            // Mono keeps each key as a folder (lower-case name) with its values in values.xml.
            string folder = Path.Combine(Registry, "LocalMachine", path.ToLowerInvariant());
            Directory.CreateDirectory(folder);
            using (var w = new StreamWriter(Path.Combine(folder, "values.xml")))
            {
                w.WriteLine("<values>");
                foreach (var (name, value) in values)
                {
                    string type = value is int ? "int" : "string";
                    w.WriteLine($"<value name=\"{name}\" type=\"{type}\">{System.Security.SecurityElement.Escape(value.ToString())}</value>");
                }
                w.WriteLine("</values>");
            }
        }

        private static void WriteSettings(string filesBaseDir = Dir + "/files", string smtpPassword = "")
        {
            if (Directory.Exists(Registry)) Directory.Delete(Registry, true);
            Directory.CreateDirectory(Dir + "/files");
            Directory.CreateDirectory(Dir + "/logs");
            WriteKey(@"software/standard networks/silock",
                ("DSN", "vvha"), ("DBEngine", "MySQL"), ("NonWebBaseDir", Dir),
                ("FilesBaseDir", filesBaseDir), ("EmailServerPwd", smtpPassword), ("LogsBaseDir", Dir + "/logs"),
                ("EmailServer", "127.0.0.1"), ("EmailServerPort", 2527), ("EmailServerConnectionTimeout", 10),
                ("EmailAddrForCriticalErrors", "ops@example.test"), ("EmailAddrAutomation", "ha@example.test"));
            WriteKey(@"software/standard networks/silock/mysql",
                ("OptionA", "Server={0};Port=3317;Database={1};Uid={2};Password={3};Connect Timeout=2;"),
                ("OptionN", "Server={0};Port=3317;Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=2;"));
            WriteKey(@"software/odbc/odbc.ini/vvha", ("Server", "127.0.0.1"), ("Database", "vvha"), ("UID", "vvha"));
        }

        private static void Run(string file, string args)
        {
            using (var p = Process.Start(new ProcessStartInfo(file, args) { UseShellExecute = false }))
            {
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
            }
        }

        private static string ReadFrom(string path, long offset)
        {
            if (!File.Exists(path)) return "";
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                stream.Seek(Math.Min(offset, stream.Length), SeekOrigin.Begin);
                return new StreamReader(stream).ReadToEnd();
            }
        }

        private static bool WaitFor(Func<bool> condition, int seconds)
        {
            for (int i = 0; i < seconds * 4; i++)
            {
                if (condition()) return true;
                Thread.Sleep(250);
            }
            return false;
        }

        private static Process StartService(string lockFile, bool redirectErrors = false)
        {
            var start = new ProcessStartInfo("/usr/bin/mono-service",
                $"--no-daemon -l:{lockFile} -d:{Path.GetDirectoryName(ServiceExe)} {ServiceExe}")
            {
                UseShellExecute = false, RedirectStandardError = redirectErrors, RedirectStandardOutput = redirectErrors
            };
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = Registry;
            return Process.Start(start);
        }

        [Fact]
        public void DatabaseOutageStopsServicesAndMailsThenRecoveryRestartsThem()
        {
            WriteSettings();
            Run("/bin/bash", Dir + "/start-db.sh");
            string smtp = Dir + "/smtp.log";
            long mailOffset = new FileInfo(smtp).Length;
            string lockFile = Dir + "/ha.lock";
            File.Delete(lockFile);

            var service = StartService(lockFile);
            try
            {
                // A first round (about every 5 s) passes and sends nothing.
                Thread.Sleep(8000);
                Assert.DoesNotContain("Subject:", ReadFrom(smtp, mailOffset));

                Run("/usr/bin/mysqladmin", $"--socket={Dir}/run/mysqld.sock shutdown");
                Assert.True(WaitFor(() => ReadFrom(smtp, mailOffset).Contains("services stopped on a cluster node"), 30), "no services-down mail");
                Assert.Contains("Database Connectivity Test: FAILED", ReadFrom(smtp, mailOffset));
                Assert.Contains("File Store Connectivity Test: PASSED", ReadFrom(smtp, mailOffset));

                Run("/bin/bash", Dir + "/start-db.sh");
                Assert.True(WaitFor(() => ReadFrom(smtp, mailOffset).Contains("services restarted on a cluster node"), 30), "no services-up mail");
                string mail = ReadFrom(smtp, mailOffset);
                Assert.Contains("Database Connectivity Test: PASSED", mail.Substring(mail.IndexOf("services restarted")));
            }
            finally
            {
                Run("/bin/bash", Dir + "/start-db.sh");
                if (File.Exists(lockFile)) Run("/bin/kill", File.ReadAllText(lockFile).Trim());
                if (!service.WaitForExit(15000)) service.Kill();
            }
        }

        /// <summary>
        /// A stored SMTP password is decrypted with a hidden key (CGKI), which this build does not
        /// have: the first alert mail fails there, outside the mail step's error handling, and the
        /// worker thread's exception ends the service.
        /// </summary>
        [Fact]
        public void StoredSmtpPasswordEndsTheServiceAtTheHiddenKey()
        {
            WriteSettings(filesBaseDir: "/nonexistent/vvhatest", smtpPassword: "stored-secret");
            string lockFile = Dir + "/ha-cgki.lock";
            File.Delete(lockFile);
            var service = StartService(lockFile, redirectErrors: true);
            var output = service.StandardOutput.ReadToEndAsync();
            var errors = service.StandardError.ReadToEndAsync();
            try
            {
                Assert.True(service.WaitForExit(40000), "the service did not end");
                Assert.Contains("CGKI.GKIS: hidden keys are not available", output.Result + errors.Result);
            }
            finally
            {
                if (!service.HasExited) service.Kill();
            }
        }
    }
}
