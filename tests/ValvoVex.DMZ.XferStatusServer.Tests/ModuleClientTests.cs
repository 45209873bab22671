using System;
using System.IO;
using System.Linq;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.TransferStatus;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using Xunit;
using ValvoVex.DMZ.Application;
using ValvoVex.DMZ.Application.TransferStatus.Service;
using TransferStatusEnum = ValvoVex.DMZ.Application.Contracts.TransferStatus.TransferStatusEnum;
using TransferDirectionEnum = ValvoVex.DMZ.Application.Contracts.Common.TransferDirectionEnum;

namespace ValvoVex.DMZ.XferStatusServer.Tests
{
    /// <summary>
    /// The status server runs as a service under mono-service. The transfer modules' own client
    /// (005 ActiveTransfersUpdateService) posts transfers, and 005's TransferStatusService reads
    /// them back. Mono keeps performance counter categories per process, so the service has none:
    /// each start and end is recorded and then answered with an internal error, which the
    /// modules' client catches and carries on from.
    /// </summary>
    [Collection("XferStatusServer")]
    public class ModuleClientTests
    {
        private const int OrgId = 9102;
        private const string Dir = "/tmp/vvxferstatustest";

        internal class ListLogger : ILogger
        {
            public LogLev Level { get; set; } = LogLev.AllDebug;
            public void LogMessage(LogLev level, string message) { }
        }

        [Fact]
        public void ModulesPostTransfersAndTheStatusPageReadsThemBack()
        {
            // The service gets a registry of its own (Mono keeps each key as a folder, values in
            // values.xml): its log folder, and the organization list the installer writes, from
            // which the per-organization counters are made.
            string registry = Dir + "/registry";
            if (Directory.Exists(registry)) Directory.Delete(registry, true);
            string silRoot = registry + "/LocalMachine/software/standard networks/silock";
            Directory.CreateDirectory(silRoot + "/institutions/" + OrgId);
            Directory.CreateDirectory(Dir + "/logs");
            File.WriteAllText(silRoot + "/values.xml",
                "<values>\n<value name=\"LogsBaseDir\" type=\"string\">" + Dir + "/logs</value>\n</values>\n");
            ServiceRunTests.WhileRunning(registry, () =>
            {
                Mapper.Reset();
                Mapper.Initialize(cfg => cfg.AddProfile<HandlerModelsMappingConfiguration>());
                var globals = new SILGlobals();
                globals.InitGlobals(new ListLogger());
                var logger = new ListLogger();

                var upload = new ActiveTransfersUpdateService(globals.objI11N, logger);
                upload.Init(out long uploadId, 0, TransferDirectionEnum.Upload, OrgId, "u1", "carol", "Carol Real", "127.0.0.1",
                    DateTime.Now, 0, 1000, "f1", "notes.txt", "d1", "/Home/carol", 1, "test", "1", TransferModuleEnum.Ssh);
                Assert.NotEqual(0, uploadId);
                upload.Update(uploadId, 600);
                upload.End(uploadId, DateTime.Now, 0, "OK", true);

                var download = new ActiveTransfersUpdateService(globals.objI11N, logger);
                download.Init(out long downloadId, 0, TransferDirectionEnum.Download, OrgId, "u2", "dave", "Dave Real", "127.0.0.1",
                    DateTime.Now, 0, 5000, "f2", "big.iso", "d2", "/Home/dave", 1, "test", "1", TransferModuleEnum.Http);

                var result = new TransferStatusService(globals.objI11N, logger).Get(new GetTransferStatusListRequest(1, 25)
                {
                    RecentlyCompletedPeriod = 600, StatusDistributionPeriod = 600, SortField = "UserLoginName", SortDirection = "asc"
                }, OrgId);

                Assert.True(result.IsSuccessful);
                var statuses = result.TransferStatuses.ToList();
                Assert.Equal(new[] { "carol", "dave" }, statuses.Select(s => s.UserLoginName).ToArray());
                Assert.Equal(TransferStatusEnum.Completed, statuses[0].TransferStatus);
                Assert.Equal(1000, statuses[0].CurrentBytes);
                Assert.NotNull(statuses[0].TimeEnded);
                Assert.Equal(TransferStatusEnum.Active, statuses[1].TransferStatus);
                Assert.Equal(TransferModuleEnum.Http, statuses[1].ModuleName);
                Assert.Equal(1, result.StatusDistribution.Completed);
                Assert.Equal(1, result.StatusDistribution.Active);
            });
        }
    }
}
