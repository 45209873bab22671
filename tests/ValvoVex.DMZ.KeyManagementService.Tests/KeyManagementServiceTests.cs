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
    /// The key management service runs under mono-service on the server database (tests' setup.sh)
    /// with a copy of the registry of its own (its API port and log folder), and is driven through
    /// 002's KeyManagementServiceClient. The organization has no files, so the estimate counts only
    /// its encrypted database values and needs no key.
    /// </summary>
    public class KeyManagementServiceTests : IDisposable
    {
        private const int OrgId = 9051;
        private const string Dir = "/tmp/vvkmstest";
        private static readonly string ServiceExe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../051_ValvoVexDMZKeyManagementService/src/bin/Debug/ValvoVex.DMZ.KeyManagementService.exe"));

        private readonly int _port;
        private readonly Process _service;
        private readonly KeyManagementServiceClient.KeyManagementServiceClient _client;

        static KeyManagementServiceTests()
        {
            Mapper.Reset();
            Mapper.Initialize(cfg => cfg.AddProfile<KeyManagementServiceClient.KeyManagementServiceClientMappingConfiguration>());
        }

        private class Settings : Crosscutting.Contracts.IConfigurationProvider
        {
            public int Port;
            public T GetConfiguration<T>() where T : class => new KeyManagementServiceSettings { ApiServerPort = Port } as T;
            public void SetConfiguration<T>(T newConfiguration) where T : class { }
        }

        private class NoLog : ILogger
        {
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { }
        }

        private static void Sql(string sql)
        {
            var mysql = Process.Start(new ProcessStartInfo("mysql", "-u root vvdmz -e \"" + sql + "\"") { UseShellExecute = false });
            mysql.WaitForExit();
            Assert.Equal(0, mysql.ExitCode);
        }

        private static bool Listening(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        public KeyManagementServiceTests()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            _port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            // Three encrypted values of the organization in two of the rotated tables; no saved state.
            Sql($"DELETE FROM wfkeymgmtstate; DELETE FROM settings WHERE InstID={OrgId}; DELETE FROM entitlements WHERE InstID={OrgId};" +
                $" INSERT INTO settings (InstID, GUID) VALUES ({OrgId}, '#%a1'); INSERT INTO entitlements (InstID, Password) VALUES ({OrgId}, '#%b2'), ({OrgId}, '#%c3');");

            // The service's registry: the server's settings, with the API port and log folder set here.
            string registry = Dir + "/registry";
            if (Directory.Exists(registry)) Directory.Delete(registry, true);
            Directory.CreateDirectory(Dir);
            Process.Start("/bin/cp", "-r /etc/mono/registry " + registry).WaitForExit();
            string sil = registry + "/LocalMachine/software/standard networks/silock";
            Directory.CreateDirectory(sil + "/keymanagementservice");
            File.WriteAllText(sil + "/keymanagementservice/values.xml",
                "<values>\n<value name=\"ApiServerPort\" type=\"int\">" + _port + "</value>\n</values>\n");
            Directory.CreateDirectory(Dir + "/logs");
            string values = File.ReadAllText(sil + "/values.xml");
            File.WriteAllText(sil + "/values.xml", values.Replace("</values>",
                "<value name=\"LogsBaseDir\" type=\"string\">" + Dir + "/logs</value>\n</values>"));

            string lockFile = Dir + "/kms.lock";
            File.Delete(lockFile);
            var start = new ProcessStartInfo("/usr/bin/mono-service",
                $"--no-daemon -l:{lockFile} -d:{Path.GetDirectoryName(ServiceExe)} {ServiceExe}") { UseShellExecute = false };
            start.EnvironmentVariables["MONO_REGISTRY_PATH"] = registry;
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            _service = Process.Start(start);
            for (int i = 0; i < 120 && !Listening(_port); i++) Thread.Sleep(250);
            _client = new KeyManagementServiceClient.KeyManagementServiceClient(new NoLog(), new Settings { Port = _port });
        }

        public void Dispose()
        {
            string lockFile = Dir + "/kms.lock";
            if (File.Exists(lockFile))
                Process.Start("/bin/kill", File.ReadAllText(lockFile).Trim()).WaitForExit();
            if (!_service.WaitForExit(15000)) _service.Kill();
            Sql($"DELETE FROM wfkeymgmtstate; DELETE FROM settings WHERE InstID={OrgId}; DELETE FROM entitlements WHERE InstID={OrgId};");
        }

        private KeyRotationStatusResult WaitForState(KeyRotationState state)
        {
            KeyRotationStatusResult status = null;
            for (int i = 0; i < 80; i++)
            {
                status = _client.GetStatus(new GetKeyRotationStatusRequest { OrgId = OrgId });
                if (status.State == state) break;
                Thread.Sleep(250);
            }
            return status;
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

            status = WaitForState(KeyRotationState.EstimateAvailable);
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
