using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AutoMapper;
using Thrift.Server;
using Thrift.Transport;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.KeyManagementService.Api;
using Xunit;

namespace ValvoVex.DMZ.KeyManagementServiceClient.Tests
{
    /// <summary>
    /// The client talks Thrift to a KeyManagementApi server on a free loopback port; the test's
    /// handler plays the key management service.
    /// </summary>
    public class KeyManagementServiceClientTests
    {
        private static readonly DateTime Started = new DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Utc);

        static KeyManagementServiceClientTests()
        {
            Mapper.Initialize(cfg => cfg.AddProfile<KeyManagementServiceClientMappingConfiguration>());
        }

        private class Settings : ValvoVex.DMZ.Crosscutting.Contracts.IConfigurationProvider
        {
            public int Port;
            public T GetConfiguration<T>() where T : class =>
                new KeyManagementServiceSettings { ApiServerPort = Port } as T;
            public void SetConfiguration<T>(T newConfiguration) where T : class { }
        }

        private class ListLogger : ILogger
        {
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { }
        }

        private class Handler : KeyManagementApi.Iface
        {
            public KeyRotationResponse GetStatus(int orgId) => new KeyRotationResponse
            {
                OrgId = orgId,
                NodeId = 2,
                State = KeyRotationResponseState.EstimateAvailable,
                EstimateDetails = new KeyRotationResponseEstimateDetails(Started.ToBinary(), 90, 12, 4096, 7)
            };
            public KeyRotationResponse PauseRotation(int orgId) =>
                throw new KeyManagementService.Api.InvalidOperationException { Message = "No rotation to pause" };
            public KeyRotationResponse BeginEstimate(int orgId) => throw new NotImplementedException();
            public void ClearEstimate(int orgId) => throw new NotImplementedException();
            public KeyRotationResponse BeginRotation(int orgId, string newKeyPassphrase, KeyManagementService.Api.KeyRotationSchedule schedule) => throw new NotImplementedException();
            public KeyRotationResponse ResumeRotation(int orgId) => throw new NotImplementedException();
            public KeyRotationResponse SetRotationSchedule(int orgId, KeyManagementService.Api.KeyRotationSchedule schedule) => throw new NotImplementedException();
            public void ClearRotationStatus(int orgId) => throw new NotImplementedException();
        }

        private static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        private static void WithServer(Action<int> test)
        {
            var port = FreePort();
            var server = new TThreadedServer(new KeyManagementApi.Processor(new Handler()),
                new TServerSocket(new TcpListener(IPAddress.Loopback, port)));
            var thread = new Thread(() => server.Serve()) { IsBackground = true };
            thread.Start();
            try
            {
                for (var i = 0; i < 50; i++)
                {
                    try { using (new TcpClient("127.0.0.1", port)) break; }
                    catch (SocketException) { Thread.Sleep(100); }
                }
                test(port);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void GetStatusReturnsTheServiceStatusMappedToTheApplicationResult()
        {
            WithServer(port =>
            {
                var client = new KeyManagementServiceClient(new ListLogger(), new Settings { Port = port });
                var result = client.GetStatus(new GetKeyRotationStatusRequest { OrgId = 9 });

                Assert.True(result.IsSuccessful);
                Assert.Equal(9, result.OrgId);
                Assert.Equal(2, result.NodeId);
                Assert.Equal(KeyRotationState.EstimateAvailable, result.State);
                Assert.Equal(Started, result.EstimateDetails.TimeStarted);
                Assert.Equal(4096, result.EstimateDetails.TotalEncryptedFileBytes);
            });
        }

        [Fact]
        public void ServiceRefusalsAndAnUnreachableServiceBecomeErrorResults()
        {
            WithServer(port =>
            {
                var client = new KeyManagementServiceClient(new ListLogger(), new Settings { Port = port });
                var refused = client.PauseRotation(new PauseKeyRotationRequest { OrgId = 9 });
                Assert.Equal(4020, refused.Error.ErrorCode);
                Assert.Equal(ErrorType.ValidationError, refused.Error.ErrorType);
                Assert.Equal("No rotation to pause", refused.Error.Description);
            });

            var down = new KeyManagementServiceClient(new ListLogger(), new Settings { Port = FreePort() })
                .GetStatus(new GetKeyRotationStatusRequest { OrgId = 9 });
            Assert.Equal(2800, down.Error.ErrorCode);
        }
    }
}
