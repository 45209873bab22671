using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using Xunit;

namespace ValvoVex.DMZ.KeyManagementService.Tests
{
    /// <summary>
    /// The service's settings for the tests: a copy of the server's registry (tests' setup.sh) with the
    /// API port and the log folder set here, used by this process and the service it starts, so no
    /// shared registry key is written. Also the database rows the tests put in and take out.
    /// </summary>
    internal static class TestServer
    {
        internal const string Dir = "/tmp/vvkmstest";
        internal static readonly int Port;

        static TestServer()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            string registry = Dir + "/registry";
            if (Directory.Exists(registry)) Directory.Delete(registry, true);
            Directory.CreateDirectory(Dir + "/logs");
            Process.Start("/bin/cp", "-r /etc/mono/registry " + registry).WaitForExit();
            string sil = registry + "/LocalMachine/software/standard networks/silock";
            Directory.CreateDirectory(sil + "/keymanagementservice");
            File.WriteAllText(sil + "/keymanagementservice/values.xml",
                "<values>\n<value name=\"ApiServerPort\" type=\"int\">" + Port + "</value>\n</values>\n");
            File.WriteAllText(sil + "/values.xml", File.ReadAllText(sil + "/values.xml").Replace("</values>",
                "<value name=\"LogsBaseDir\" type=\"string\">" + Dir + "/logs</value>\n</values>"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
        }

        internal static void Sql(string sql)
        {
            var mysql = Process.Start(new ProcessStartInfo("mysql", "-u root vvdmz -e \"" + sql + "\"") { UseShellExecute = false });
            mysql.WaitForExit();
            Assert.Equal(0, mysql.ExitCode);
        }

        internal static void WaitForPort()
        {
            for (int i = 0; i < 120; i++)
            {
                try { using (new TcpClient("127.0.0.1", Port)) return; }
                catch (SocketException) { Thread.Sleep(250); }
            }
        }

        internal static void CleanUp(int orgId) =>
            Sql($"DELETE FROM wfkeymgmtstate; DELETE FROM settings WHERE InstID={orgId}; DELETE FROM entitlements WHERE InstID={orgId};" +
                $" DELETE FROM files WHERE InstID={orgId}; DELETE FROM folders WHERE InstID={orgId};");
    }

    [CollectionDefinition("KeyManagementService", DisableParallelization = true)]
    public class KeyManagementServiceCollection { }

    /// <summary>
    /// The service runs under mono-service and is driven through 002's KeyManagementServiceClient.
    /// The organization has no files, so the estimate counts only its encrypted database values and
    /// needs no key.
    /// </summary>
    [Collection("KeyManagementService")]
    public class KeyManagementServiceTests : IDisposable
    {
        private const int OrgId = 9051;
        private static readonly string ServiceExe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../051_ValvoVexDMZKeyManagementService/src/bin/Debug/ValvoVex.DMZ.KeyManagementService.exe"));
        private static readonly string LockFile = TestServer.Dir + "/kms.lock";

        private readonly Process _service;
        private readonly KeyManagementServiceClient.KeyManagementServiceClient _client;

        private class Settings : Crosscutting.Contracts.IConfigurationProvider
        {
            public T GetConfiguration<T>() where T : class => new KeyManagementServiceSettings { ApiServerPort = TestServer.Port } as T;
            public void SetConfiguration<T>(T newConfiguration) where T : class { }
        }

        private class NoLog : ILogger
        {
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { }
        }

        public KeyManagementServiceTests()
        {
            Mapper.Reset();
            Mapper.Initialize(cfg => cfg.AddProfile<KeyManagementServiceClient.KeyManagementServiceClientMappingConfiguration>());

            // Three encrypted values of the organization in two of the rotated tables; no saved state.
            TestServer.CleanUp(OrgId);
            TestServer.Sql($"INSERT INTO settings (InstID, GUID) VALUES ({OrgId}, '#%a1');" +
                $" INSERT INTO entitlements (InstID, Password) VALUES ({OrgId}, '#%b2'), ({OrgId}, '#%c3');");

            File.Delete(LockFile);
            var start = new ProcessStartInfo("/usr/bin/mono-service",
                $"--no-daemon -l:{LockFile} -d:{Path.GetDirectoryName(ServiceExe)} {ServiceExe}") { UseShellExecute = false };
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = TestServer.Dir + "/registry";
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            _service = Process.Start(start);
            TestServer.WaitForPort();
            _client = new KeyManagementServiceClient.KeyManagementServiceClient(new NoLog(), new Settings());
        }

        public void Dispose()
        {
            if (File.Exists(LockFile))
                Process.Start("/bin/kill", File.ReadAllText(LockFile).Trim()).WaitForExit();
            if (!_service.WaitForExit(15000)) _service.Kill();
            TestServer.CleanUp(OrgId);
        }

        [Fact]
        public void EstimateCountsTheOrganizationsEncryptedValuesAndIsCleared()
        {
            var status = _client.GetStatus(new GetKeyRotationStatusRequest { OrgId = OrgId });
            Assert.True(status.IsSuccessful);
            Assert.Equal(KeyRotationState.None, status.State);

            var begun = _client.BeginEstimate(new BeginKeyRotationEstimateRequest { OrgId = OrgId });
            Assert.True(begun.IsSuccessful);
            Assert.Equal(KeyRotationState.EstimateInProgress, begun.State);

            for (int i = 0; i < 80 && status.State != KeyRotationState.EstimateAvailable; i++)
            {
                Thread.Sleep(250);
                status = _client.GetStatus(new GetKeyRotationStatusRequest { OrgId = OrgId });
            }
            Assert.Equal(KeyRotationState.EstimateAvailable, status.State);
            Assert.Equal(OrgId, status.OrgId);
            Assert.Equal(3, status.EstimateDetails.TotalEncryptedDatabaseFields);
            Assert.Equal(0, status.EstimateDetails.TotalEncryptedFiles);

            Assert.True(_client.ClearEstimate(new RemoveKeyRotationEstimateRequest { OrgId = OrgId }).IsSuccessful);
            Assert.Equal(KeyRotationState.None, _client.GetStatus(new GetKeyRotationStatusRequest { OrgId = OrgId }).State);
        }

        [Fact]
        public void RotationIsRefusedWithoutAnEstimate()
        {
            var refused = _client.BeginRotation(new BeginKeyRotationRequest { OrgId = OrgId, Passphrase = "new organization passphrase" });

            Assert.False(refused.IsSuccessful);
            Assert.Equal(ErrorType.ValidationError, refused.Error.ErrorType);
            Assert.Contains("current state", refused.Error.Description);
        }
    }
}
