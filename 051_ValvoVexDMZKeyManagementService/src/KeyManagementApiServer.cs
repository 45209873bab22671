/*
 * Runs the key management Thrift API on a TCP port, passing the injected handler to a
 * KeyManagementApi processor that a threaded Thrift server serves. Start builds and runs the
 * server; Stop shuts down whatever server Start created.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.KeyManagementService.Api;
using System.Net;
using System.Net.Sockets;
using Thrift.Server;
using Thrift.Transport;

namespace ValvoVex.DMZ.KeyManagementService
{
    public class KeyManagementApiServer
    {
        private readonly KeyManagementApi.Iface _keyManagementApiHandler;
        private readonly ILogger _logger;
        private TServer _apiServer;


        public KeyManagementApiServer(
            KeyManagementApi.Iface keyManagementApiHandler,
            ILogger logger
        )
        {
            _keyManagementApiHandler = keyManagementApiHandler;
            _logger = logger;
        }

        public void Start(int port)
        {
            _logger.Info($"{nameof(KeyManagementApiServer)}.{nameof(Start)}: Starting Key Management API service on port {port}");
            var processor = new KeyManagementApi.Processor(_keyManagementApiHandler);
            // Binding to IPAddress.Loopback means only connections from the same machine are
            // accepted.
            var transport = new TServerSocket(new TcpListener(IPAddress.Loopback, port));
            _apiServer = new TThreadedServer(processor, transport);
            // Serve blocks the calling thread until Stop is called, and TThreadedServer handles
            // each client on its own thread, so handler calls can run at the same time.
            _apiServer.Serve();
        }

        public void Stop()
        {
            _logger.Info($"{ nameof(KeyManagementApiServer)}.{nameof(Stop)}: Stopping Key Management API service");
            // The null-conditional call makes Stop do nothing if Start never ran.
            _apiServer?.Stop();
        }
    }
}
