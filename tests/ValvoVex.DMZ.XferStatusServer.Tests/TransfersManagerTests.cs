using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer;
using ValvoVex.DMZ.XferStatusServer.Handlers;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using ValvoVex.XferStatusServer.StatusApi;
using Xunit;

namespace ValvoVex.DMZ.XferStatusServer.Tests
{
    /// <summary>
    /// Ageing of live transfers: without updates for the stall time a transfer shows Stalled, an
    /// update makes it Active again, and after the stall time plus the failure time it is ended
    /// as Failed (code 1001). The clock and the sync timer are driven by the test.
    /// </summary>
    [Collection("XferStatusServer")]
    public class TransfersManagerTests
    {
        private class ManualClock : IClock, ITimer
        {
            public long Ticks { get; set; } = DateTime.Now.Ticks;
            public DateTime Now => new DateTime(Ticks);
            public readonly List<Action> Timers = new List<Action>();
            public ITimer StartTimer(Action action, int interval) { Timers.Add(action); return this; }
            public void Dispose() { }
        }

        private class NoCounters : IPerfCtrs
        {
            public void RegisterXferStart(XferStatusDto status) { }
            public void RegisterXferEnd(int errorCode) { }
            public void UpdateSystemWideCurrentBytesPerSec(long cur, long up, long down) { }
            public void UpdatePerOrgCurrentBytesPerSec(Dictionary<int, long> a, Dictionary<int, long> b, Dictionary<int, long> c) { }
            public void UpdateCurrentSystemWideXfers(long cur, Dictionary<TransferModuleTypeEnum, long> byModule) { }
            public void UpdatePerOrgCurrentXfers(Dictionary<int, long> byOrg) { }
        }

        private class NoLog : ILogger
        {
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { }
        }

        [Fact]
        public void SilentTransferStallsRecoversAndFinallyFails()
        {
            // The service sets up AutoMapper's static mapper once per process.
            AutoMapper.Mapper.Reset();
            ServiceManager.ConfigureAutoMapper();
            var clock = new ManualClock();
            var manager = new TransfersManager(clock, new NoLog(), new NoCounters());
            manager.Init(0, 2000, 30 * TimeSpan.TicksPerSecond, 60 * TimeSpan.TicksPerSecond);
            Action sync = clock.Timers[1];
            var handler = new XferStatusUpdateApiHandler(manager, new NoLog(), clock);
            handler.InitXferStatus(new XferStatusInitThrift
            {
                XferId = 7, OrgId = 1, UserId = "u", UserLoginName = "u", UserRealName = "U", UserIP = "127.0.0.1",
                TimeStarted = clock.Now.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture),
                TotalBytes = 100, FileId = "f", Filename = "a.txt", FolderId = "d", FolderPath = "/Home/u", AgentBrand = "", AgentVersion = ""
            });

            clock.Ticks += 31 * TimeSpan.TicksPerSecond;
            sync();
            Assert.Equal(TransferStatusEnum.Stalled, manager.GetLiveTransferData().Single().TransferStatus);

            handler.UpdateXferStatus(7, 50);
            sync();
            Assert.Equal(TransferStatusEnum.Active, manager.GetLiveTransferData().Single().TransferStatus);

            // 90 s is the stall time plus the failure time: not yet past it.
            clock.Ticks += 90 * TimeSpan.TicksPerSecond;
            sync();
            Assert.Single(manager.GetLiveTransferData());
            clock.Ticks += 1 * TimeSpan.TicksPerSecond;
            sync();
            Assert.Empty(manager.GetLiveTransferData());
            var ended = manager.GetHistTransferData().Single();
            Assert.Equal(TransferStatusEnum.Failed, ended.TransferStatus);
            Assert.Equal(1001, ended.ErrorCode);
            Assert.Equal(50, ended.CurrentBytes);
        }

        [Fact]
        public void SearchTermsFilterAndTransfersStillRunningSortAsOldestByTimeEnded()
        {
            AutoMapper.Mapper.Reset();
            ServiceManager.ConfigureAutoMapper();
            var clock = new ManualClock();
            var manager = new TransfersManager(clock, new NoLog(), new NoCounters());
            manager.Init(0, 2000, 30 * TimeSpan.TicksPerSecond, 60 * TimeSpan.TicksPerSecond);
            var handler = new XferStatusUpdateApiHandler(manager, new NoLog(), clock);
            foreach (var (id, login, file) in new[] { (1L, "carol", "notes.txt"), (2L, "oran", "big.iso") })
                handler.InitXferStatus(new XferStatusInitThrift
                {
                    XferId = id, OrgId = 1, UserId = login, UserLoginName = login, UserRealName = login, UserIP = "127.0.0.1",
                    TimeStarted = clock.Now.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture),
                    TotalBytes = 100, FileId = "f" + id, Filename = file, FolderId = "d", FolderPath = "/Home/" + login, AgentBrand = "", AgentVersion = ""
                });
            var reporting = new XferReportingApiHandler(manager, new NoLog(), clock);
            string[] Found(string search) => reporting.GetXferStatusAll(new XferStatusRequest { Page = 1, PerPage = 25, Search = search })
                .Statuses.Select(s => s.UserLoginName).ToArray();

            Assert.Equal(new[] { "oran" }, Found("oran"));
            Assert.Equal(new[] { "carol" }, Found("carol "));
            Assert.Equal(new[] { "carol", "oran" }, Found("carol or oran").OrderBy(n => n).ToArray());

            // A transfer still running has no end time (-1), which sorts as older than any real one.
            handler.EndXferStatus(1, clock.Now.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture), 0, "", true);
            var sorted = reporting.GetXferStatusAll(new XferStatusRequest
                { Page = 1, PerPage = 25, RecentlyCompletedPeriod = 60, SortField = "TimeEnded", SortDirection = "asc" });
            Assert.Equal(new[] { "oran", "carol" }, sorted.Statuses.Select(s => s.UserLoginName).ToArray());
        }
    }
}
