using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using AutoMapper;
using ValvoVex.DMZ.Application;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.Application.TransferStatus.Service;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using Xunit;
using TransferDirectionEnum = ValvoVex.DMZ.Application.Contracts.Common.TransferDirectionEnum;

namespace ValvoVex.DMZ.XferStatusServer.Tests
{
    /// <summary>
    /// The service as a user runs it under mono-service, with a registry of its own (MONO_REGISTRY_PATH):
    /// its log file while it runs, and a web farm node on the set-up server's database.
    /// </summary>
    [Collection("XferStatusServer")]
    public class ServiceRunTests
    {
        private const string Dir = "/tmp/vvxferstatusrun";
        private const string SilKey = @"SOFTWARE\Standard Networks\siLock";
        private static readonly string ServiceExe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../044_ValvoVexDMZXferStatusServer/src/bin/Debug/ValvoVex.DMZ.XferStatusServer.exe"));

        private static bool Listening(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        /// <summary>Starts the service on the registry store, runs <paramref name="check"/>, then stops it.</summary>
        internal static void WhileRunning(string registry, Action check)
        {
            Directory.CreateDirectory(Dir);
            string lockFile = Dir + "/xferstatus.lock";
            File.Delete(lockFile);
            var start = new ProcessStartInfo("/usr/bin/mono-service",
                $"--no-daemon -l:{lockFile} -d:{Path.GetDirectoryName(ServiceExe)} {ServiceExe}") { UseShellExecute = false };
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = registry;
            var service = Process.Start(start);
            try
            {
                for (int i = 0; i < 80 && !(Listening(3491) && Listening(3492)); i++) Thread.Sleep(250);
                check();
            }
            finally
            {
                if (File.Exists(lockFile))
                    Process.Start("/bin/kill", File.ReadAllText(lockFile).Trim()).WaitForExit();
                if (!service.WaitForExit(15000)) service.Kill();
            }
        }

        [Theory]
        [InlineData("FlushOnWrite", "1")]
        [InlineData("FlushIntervalSeconds", "1")]
        public void TheLogFileHoldsTheStartLinesWhileTheServiceRuns(string setting, string value)
        {
            string registry = Dir + "/logregistry", log = Dir + "/logs/DMZ_XferStatusServer.log";
            if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
            Directory.CreateDirectory(Dir + "/logs");
            TestProgram.WriteRegistryKey(registry, SilKey, "LogsBaseDir", Dir + "/logs");
            TestProgram.WriteRegistryKey(registry, SilKey + @"\Institutions\0");
            TestProgram.WriteRegistryKey(registry, SilKey + @"\SNICOMLog", "Debug", "30", setting, value);
            WhileRunning(registry, () =>
            {
                Thread.Sleep(2500);
                string text;
                using (var reader = new StreamReader(new FileStream(log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    text = reader.ReadToEnd();
                Assert.Contains("ServiceManager.OnStart", text);
                Assert.Contains("Starting Xfer Status Update API service on port 3491", text);
            });
        }

        [Fact]
        public void AFarmNodeAnswersAnEndedTransferBackFromTheDatabase()
        {
            // The set-up server's registry (tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh), as web farm node 1.
            string registry = Dir + "/farmregistry";
            if (Directory.Exists(registry)) Directory.Delete(registry, true);
            Directory.CreateDirectory(Dir);
            Process.Start("/bin/cp", "-r /etc/mono/registry " + registry).WaitForExit();
            int orgId = 100000 + (int)(DateTime.Now.Ticks / TimeSpan.TicksPerSecond % 100000);
            TestProgram.WriteRegistryKey(registry, SilKey + @"\Farm", "AppNode", "1");
            TestProgram.WriteRegistryKey(registry, SilKey + @"\Institutions\" + orgId);
            WhileRunning(registry, () =>
            {
                Mapper.Reset();
                Mapper.Initialize(cfg => cfg.AddProfile<HandlerModelsMappingConfiguration>());
                var globals = new SILGlobals();
                globals.InitGlobals(new ModuleClientTests.ListLogger());
                var upload = new ActiveTransfersUpdateService(globals.objI11N, globals.Logger);
                upload.Init(out long xferId, 1, TransferDirectionEnum.Upload, orgId, "u1", "erin", "Erin Real", "127.0.0.1",
                    DateTime.Now, 0, 1000, "f1", "farm.txt", "d1", "/Home/erin", 1, "test", "1", TransferModuleEnum.Ssh);
                Assert.NotEqual(0, xferId);
                upload.End(xferId, DateTime.Now, 0, "OK", true);

                // The node's ended transfers are answered from the history rows the node reads back.
                GetTransferStatusListResult result = null;
                for (int i = 0; i < 40 && !(result?.TransferStatuses?.Any() ?? false); i++)
                {
                    Thread.Sleep(250);
                    result = new TransferStatusService(globals.objI11N, globals.Logger).Get(new GetTransferStatusListRequest(1, 25)
                    {
                        RecentlyCompletedPeriod = 600, StatusDistributionPeriod = 600, SortField = "UserLoginName", SortDirection = "asc"
                    }, orgId);
                }
                var status = Assert.Single(result.TransferStatuses);
                Assert.Equal("erin", status.UserLoginName);
                Assert.Equal(TransferStatusEnum.Completed, status.TransferStatus);
            });
        }
    }
}
