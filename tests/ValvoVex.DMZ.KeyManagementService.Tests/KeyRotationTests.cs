using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Thrift.Protocol;
using Thrift.Transport;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.KeyManagementService.Api;
using Xunit;

namespace ValvoVex.DMZ.KeyManagementService.Tests
{
    /// <summary>
    /// A rotation needs the organization's keys, which the crypto engine gives only when licensed, so the
    /// service runs in the test process behind the check through the test's own call into the stand-in,
    /// and is driven through its Thrift API. The organization has a key, one encrypted file and two
    /// encrypted database values; after the rotation both read back under the new key.
    /// </summary>
    [Collection("KeyManagementService")]
    public class KeyRotationTests
    {
        private const int OrgId = 9052;
        private const int FolderId = 905201;

        // The crypto engine stand-in starts unlicensed; the test moves it past the check itself.
        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        private class NoLog : ILogger
        {
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { }
        }

        private static KeyRotationResponse Call(Func<KeyManagementApi.Client, KeyRotationResponse> call)
        {
            using (var client = new KeyManagementApi.Client(new TBinaryProtocol(new TSocket(new TcpClient("127.0.0.1", TestServer.Port)))))
                return call(client);
        }

        private static KeyRotationResponse WaitFor(KeyRotationResponseState state)
        {
            KeyRotationResponse status = null;
            for (int i = 0; i < 240 && status?.State != state; i++)
            {
                if (status != null) Thread.Sleep(250);
                status = Call(c => c.GetStatus(OrgId));
            }
            return status;
        }

        private static byte[] Stored(Application.Contracts.FileSystem.IFileSystem fileSystem, DataFilePath file)
        {
            using (var stored = fileSystem.OpenRead(file))
            using (var bytes = new MemoryStream())
            {
                stored.CopyTo(bytes);
                return bytes.ToArray();
            }
        }

        private static string Column(string sql)
        {
            var mysql = Process.Start(new ProcessStartInfo("mysql", "-u root -N vvdmz -e \"" + sql + "\"")
                { UseShellExecute = false, RedirectStandardOutput = true });
            string value = mysql.StandardOutput.ReadToEnd().Trim();
            mysql.WaitForExit();
            return value;
        }

        /// <summary>The server's settings, with this web-farm node's id.</summary>
        private class FarmNode : Crosscutting.Contracts.IConfigurationProvider
        {
            private readonly int _nodeId;
            public FarmNode(int nodeId) { _nodeId = nodeId; }
            public T GetConfiguration<T>() where T : class => typeof(T) == typeof(Crosscutting.Contracts.Settings.WebfarmSettings)
                ? new Crosscutting.Contracts.Settings.WebfarmSettings { NodeId = _nodeId } as T
                : new DefaultConfigurationProvider().GetConfiguration<T>();
            public void SetConfiguration<T>(T newConfiguration) where T : class { }
        }

        [Fact]
        public void AFarmNodeWritingItsStateAgainLeavesTheOtherNodesRow()
        {
            TestServer.CleanUp(OrgId);
            State.StateManager Node(int nodeId)
            {
                var node = new State.StateManager(new NoLog(), new FarmNode(nodeId), new DefaultDateTimeProvider(), new DefaultTimerProvider(),
                    new Core.Data.DbConnFactory(new DefaultConfigurationProvider().GetConfiguration<Crosscutting.Contracts.Settings.DatabaseSettings>()));
                node.Initialize();
                return node;
            }
            var first = Node(51);
            var second = Node(52);
            first.BeginEstimate(OrgId);
            second.BeginEstimate(OrgId + 1);

            // The second write of node 51 updates its own row; Shutdown writes it at once.
            first.ResetState(OrgId);
            first.Shutdown();
            second.Shutdown();
            try
            {
                Assert.Equal("51,52", Column("SELECT GROUP_CONCAT(ResilNode ORDER BY ResilNode) FROM wfkeymgmtstate WHERE ResilNode IN (51, 52)"));
            }
            finally
            {
                TestServer.CleanUp(OrgId);
            }
        }

        [Fact]
        public void AWindowOpenAllWeekEndsAtTheLastDayOfTheWeekAhead()
        {
            var allWeek = new Application.Contracts.KeyManagement.KeyRotationSchedule { Enabled = true };
            foreach (System.DayOfWeek day in Enum.GetValues(typeof(System.DayOfWeek)))
                allWeek.Days[day] = new Application.Contracts.KeyManagement.RotationScheduleDay { EndHours = 23, EndMinutes = 59 };

            // Wednesday noon: the chain of days ends on the Tuesday after, at 23:59.
            Assert.Equal(new DateTime(2026, 12, 22, 23, 59, 0),
                Scheduler.RotationSchedulerService.GetNextScheduledBreakpoint(allWeek, new DateTime(2026, 12, 16, 12, 0, 0)));
        }

        [Fact]
        public void RotationWithoutScheduleReEncryptsFilesAndValuesUnderTheNewKey()
        {
            // First the rows out and the test's own registry in (TestServer), then the organization's key.
            TestServer.CleanUp(OrgId);
            Assert.Equal(0, StandInSetLicensed(1));
            CryptographyCommon.SetLicenseKey("test-placeholder");
            var keys = new OrgKeyRegistryProvider(new RegUtilityServiceWrapper());
            var oldKey = keys.SetOrgKey(OrgId, "old organization passphrase");

            byte[] secret = Encoding.UTF8.GetBytes("database secret");
            string guid = Core.Cryptography.Encryption.EncryptBytesForDatabase(secret, OrgId, true);
            string password = Core.Cryptography.Encryption.EncryptBytesForDatabase(secret, OrgId, true);
            TestServer.Sql($"INSERT INTO settings (InstID, GUID) VALUES ({OrgId}, '{guid}');" +
                $" INSERT INTO entitlements (InstID, Password) VALUES ({OrgId}, '{password}');" +
                $" INSERT INTO folders (ID, InstID, Name, FolderPath) VALUES ({FolderId}, {OrgId}, 'Rotation', '/Rotation');" +
                $" INSERT INTO files (ID, InstID, FolderID, OriginalFilename, FileSize, UploadStamp) VALUES ({FolderId}, {OrgId}, {FolderId}, 'notes.txt', 5000, DATE_SUB(NOW(), INTERVAL 1 HOUR));");
            var fileSystem = new LocalFileSystemFactory(new NoLog(), new DefaultConfigurationProvider()).Create();
            var file = new DataFilePath(OrgId, FolderId, FolderId.ToString());
            fileSystem.CreateDirectoryIfNotExists(file.Folder);
            byte[] content = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("file content ", 385)));
            Core.Cryptography.Encryption.EncryptToFile(file, content, fileSystem);
            byte[] oldCipher = Stored(fileSystem, file);

            var globals = new SILGlobals();
            globals.InitGlobals(new NoLog());
            var service = new ServiceManager(globals, new NoLog());
            service.Start();
            TestServer.WaitForPort();
            try
            {
                Assert.Equal(KeyRotationResponseState.EstimateInProgress, Call(c => c.BeginEstimate(OrgId)).State);
                var estimate = WaitFor(KeyRotationResponseState.EstimateAvailable).EstimateDetails;
                Assert.Equal(1, estimate.TotalEncryptedFiles);
                Assert.Equal(2, estimate.TotalEncryptedDatabaseFields);

                // A rotation without a schedule runs at once.
                Call(c => c.BeginRotation(OrgId, "new organization passphrase", new KeyRotationSchedule()));
                var done = WaitFor(KeyRotationResponseState.RotationComplete).RotationDetails;
                Assert.Equal(1, done.CompletedEncryptedFiles);
                Assert.Equal(2, done.CompletedEncryptedDatabaseFields);
                Assert.Empty(done.FailedEncryptedFiles);
                Assert.Empty(done.FailedEncryptedFields);
            }
            finally
            {
                service.Stop();
            }

            var newKey = keys.GetOrgKey(OrgId);
            Assert.NotEqual(oldKey.IdString, newKey.IdString);
            string newGuid = Column($"SELECT GUID FROM settings WHERE InstID={OrgId}");
            Assert.NotEqual(guid, newGuid);
            Assert.Equal(secret, Core.Cryptography.Encryption.DecryptBytesForDatabase(newGuid, OrgId));
            Assert.False(oldCipher.SequenceEqual(Stored(fileSystem, file)));
            Assert.Equal(content, Core.Cryptography.Encryption.DecryptFromFile(file, fileSystem));

            fileSystem.DeleteFolderWithContents(new Application.Contracts.FileSystem.DataFolderPath(OrgId));
            TestServer.CleanUp(OrgId);
        }
    }
}
