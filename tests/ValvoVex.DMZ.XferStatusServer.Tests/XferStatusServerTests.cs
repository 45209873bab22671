using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Win32;
using Thrift.Protocol;
using Thrift.Transport;
using ValvoVex.DMZ.XferStatusServer;
using ValvoVex.XferStatusServer.StatusApi;
using Xunit;

namespace ValvoVex.DMZ.XferStatusServer.Tests
{
    /// <summary>
    /// The service's own ServiceManager serves the update API on 127.0.0.1:3491 and the reporting
    /// API on 3492 (registry defaults). Transfers are posted with the generated update client, as
    /// the transfer modules do, and read back with the generated reporting client.
    /// </summary>
    [Collection("XferStatusServer")]
    public class XferStatusServerTests
    {
        private const int OrgId = 9101;

        private static T Connect<T>(int port, Func<TProtocol, T> client)
        {
            for (int i = 0; ; i++)
            {
                try
                {
                    return client(new TBinaryProtocol(new TSocket(new TcpClient("127.0.0.1", port))));
                }
                catch (SocketException) when (i < 40)
                {
                    Thread.Sleep(250);
                }
            }
        }

        private static XferStatusInitThrift Transfer(long id, string user, string file, long totalBytes)
        {
            return new XferStatusInitThrift
            {
                XferId = id, NodeNum = 0, ModuleName = TransferModuleTypeEnum.SSH, Direction = TransferDirectionEnum.Upload,
                OrgId = OrgId, UserId = "u" + id, UserLoginName = user, UserRealName = user + " Real", UserIP = "127.0.0.1",
                TimeStarted = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture),
                ResumedAtBytes = 0, TotalBytes = totalBytes, FileId = "f" + id, Filename = file, FolderId = "d1",
                FolderPath = "/Home/" + user, FolderType = 1, AgentBrand = "test", AgentVersion = "1"
            };
        }

        [Fact]
        public void PostedTransfersAreReportedBack()
        {
            // The installer lists each organization as a registry subkey; the per-org counters are
            // made from that list.
            Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Standard Networks\siLock\Institutions\" + OrgId).Close();
            // The counter categories that "-createperfcounters" installs; Mono keeps them per
            // process, so they are made in this one.
            ValvoVex.DMZ.XferStatusServer.PerfCounters.PerfCtrs.CreateCounters();
            AutoMapper.Mapper.Reset();
            var manager = new ServiceManager();
            manager.OnStart();
            try
            {
                using (var update = Connect(3491, p => new XferStatusUpdateAPI.Client(p)))
                {
                    update.InitXferStatus(Transfer(1, "alice", "report.pdf", 1000));
                    update.UpdateXferStatus(1, 400);
                    update.InitXferStatus(Transfer(2, "bob", "data.zip", 500));
                    update.UpdateXferStatus(2, 500);
                    update.CompleteXferStatus(2);
                    update.EndXferStatus(2, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ff", CultureInfo.InvariantCulture), 0, "OK", true);
                }

                XferStatusResponse response;
                using (var reporting = Connect(3492, p => new XferStatusReportingAPI.Client(p)))
                {
                    response = reporting.GetXferStatusForOrg(OrgId, new XferStatusRequest
                    {
                        Page = 1, PerPage = 10, SortField = "UserLoginName", SortDirection = "asc",
                        RecentlyCompletedPeriod = 600, StatusDistributionPeriod = 600
                    });
                }

                Assert.Equal(2, response.TotalItems);
                Assert.Equal(new[] { "alice", "bob" }, response.Statuses.Select(s => s.UserLoginName).ToArray());
                var alice = response.Statuses[0];
                Assert.Equal(TransferStatusEnum.Active, alice.TransferStatus);
                Assert.Equal(400, alice.CurrentBytes);
                Assert.Equal("alice", alice.FolderName);
                var bob = response.Statuses[1];
                Assert.Equal(TransferStatusEnum.Completed, bob.TransferStatus);
                Assert.True(bob.IntegrityVerified);
                Assert.Equal(1, response.StatusDistribution.Active);
                Assert.Equal(1, response.StatusDistribution.Completed);
                Assert.Equal("UserLoginName", response.SortedFields[0].SortField_);
                Assert.Equal(SortDirectionEnum.Ascending, response.SortedFields[0].SortDirection);
            }
            finally
            {
                manager.OnStop();
                Registry.LocalMachine.DeleteSubKey(@"SOFTWARE\Standard Networks\siLock\Institutions\" + OrgId, false);
            }
        }
    }
}
