/*
 * Exposes the transfer status update handler through a Thrift processor on a threaded TCP server
 * bound to loopback, so only processes on the same machine can send updates.
 */
using System.Net;
using System.Net.Sockets;
using ValvoVex.DMZ.Core;
using ValvoVex.XferStatusServer.StatusApi;
using Thrift.Server;
using Thrift.Transport;

namespace ValvoVex.DMZ.XferStatusServer
{
    public class StatusUpdateAPIServer
    {
        private readonly XferStatusUpdateAPI.Iface _xferStatusUpdateApiHandler;
        private readonly ILogger _logger;
        private TServer _updateApiServer;

        public StatusUpdateAPIServer(XferStatusUpdateAPI.Iface xferStatusUpdateApiHandler, ILogger logger)
        {
            _xferStatusUpdateApiHandler = xferStatusUpdateApiHandler;
            _logger = logger;
        }

        /// <summary>
        /// Serve blocks until Stop is called, so this must run on its own task; ServiceManager
        /// fails the process fast if it throws.
        /// </summary>
        public void Start(int port)
        {
            _logger.Info($"Starting Xfer Status Update API service on port {port}");
            var updateAPIProcessor = new XferStatusUpdateAPI.Processor(_xferStatusUpdateApiHandler);
            var ss = new TServerSocket(new TcpListener(IPAddress.Loopback, port));
            _updateApiServer = new TThreadedServer(updateAPIProcessor, ss);
            _updateApiServer.Serve();
        }

        /// <summary>
        /// Safe to call before Start; if the server field is still null nothing is stopped.
        /// </summary>
        public void Stop()
        {
            _logger.Info("Stopping Xfer Status Update API service");
            _updateApiServer?.Stop();
        }
    }
}
