/*
 * Serves the transfer status reporting handler through a Thrift processor on a threaded TCP server
 * that listens only on the loopback address, so only local clients can connect.
 */
using System.Net;
using ValvoVex.DMZ.Core;
using ValvoVex.XferStatusServer.StatusApi;
using System.Net.Sockets;
using Thrift.Server;
using Thrift.Transport;

namespace ValvoVex.DMZ.XferStatusServer
{
    public class StatusReportingAPIServer
    {
        private readonly XferStatusReportingAPI.Iface _xferStatusReportingApiHandler;
        private readonly ILogger _logger;
        private TServer _reportingApiServer;

        public StatusReportingAPIServer(XferStatusReportingAPI.Iface xferStatusReportingApiHandler, ILogger logger)
        {
            _xferStatusReportingApiHandler = xferStatusReportingApiHandler;
            _logger = logger;
        }

        /// <summary>
        /// Serve blocks the calling thread until the server is stopped, so callers must run it on a
        /// dedicated task, as ServiceManager does.
        /// </summary>
        public void Start(int port)
        {
            _logger.Info($"Starting Xfer Status Reporting API service on port {port}");
            var reportingAPIProcessor = new XferStatusReportingAPI.Processor(_xferStatusReportingApiHandler);
            var ss = new TServerSocket(new TcpListener(IPAddress.Loopback, port));
            _reportingApiServer = new TThreadedServer(reportingAPIProcessor, ss);
            _reportingApiServer.Serve();
        }

        /// <summary>
        /// The null check covers a Stop that arrives before Start has created the server, in which
        /// case nothing is stopped.
        /// </summary>
        public void Stop()
        {
            _logger.Info($"Stopping Xfer Status Reporting API service");
            _reportingApiServer?.Stop();
        }
    }
}
