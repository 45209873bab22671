using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.Net.Ssh.GatewayTunnel;
using ValvoVex.Net.Ssh.GatewayTunnel.IPWorksSSH;
using Xunit;

namespace ValvoVex.Net.Ssh.GatewayTunnel.Tests
{
    /// <summary>
    /// Against the local OpenSSH server that setup.sh starts on 127.0.0.1:22221 as a gateway.
    /// </summary>
    public class GatewayTunnelConnectorTests
    {
        private const int GatewaySshPort = 22221;

        private class ListLogger : ILogger
        {
            public readonly List<string> Messages = new List<string>();
            public LogLev Level { get; set; } = LogLev.AllDebug;
            public void LogMessage(LogLev level, string message) { lock (Messages) Messages.Add(message); }
        }

        private static GatewaySettings Settings(int remotePort, int localPort, string hostKeyFingerprint)
        {
            return new GatewaySettings
            {
                Enabled = true,
                GatewayHosts = new[] { new GatewayHostSettings { HostName = "127.0.0.1", HostKeyFingerprint = hostKeyFingerprint } },
                GatewaySshPort = GatewaySshPort,
                GatewaySshPrivateKey = File.ReadAllText("/tmp/vvgatewaytest/client_key"),
                SshPortForward = new GatewayForwardedPortSettings { Enabled = true, RemotePort = remotePort, LocalPort = localPort },
                FtpsPortForward = new GatewayForwardedPortSettings { Enabled = false, RemotePort = remotePort + 1, LocalPort = localPort },
            };
        }

        [Fact]
        public void ReverseTunnelForwardsGatewayConnectionToLocalPort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int localPort = ((IPEndPoint)listener.LocalEndpoint).Port;
            var connector = new IPWorksSSHGatewayTunnelConnectorFactory().GetConnector(new ListLogger());
            string acceptedKey = null;
            connector.NewHostKeyAccepted += (s, e) => acceptedKey = e.NewHostKeyFingerprint;
            connector.Initialize(Settings(22280, localPort, null));
            try
            {
                connector.OpenTunnelsAsync(CancellationToken.None).Wait();
                Assert.Equal(ConnectorState.Started, connector.State);
                Assert.Matches("^([0-9a-f]{2}:){15}[0-9a-f]{2}$", acceptedKey);

                // A connection to the gateway's port comes out at the local listener.
                using (var outside = new TcpClient("127.0.0.1", 22280))
                {
                    outside.GetStream().Write(Encoding.ASCII.GetBytes("ping"), 0, 4);
                    using (var inside = listener.AcceptTcpClient())
                    {
                        var buffer = new byte[4];
                        int read = 0;
                        while (read < 4) read += inside.GetStream().Read(buffer, read, 4 - read);
                        Assert.Equal("ping", Encoding.ASCII.GetString(buffer));
                    }
                }
            }
            finally
            {
                connector.CloseTunnels();
                listener.Stop();
            }

            Assert.Equal(ConnectorState.Stopped, connector.State);
        }

        [Fact]
        public void HostKeyOtherThanSavedOneIsRefused()
        {
            var logger = new ListLogger();
            var connector = new IPWorksSSHGatewayTunnelConnectorFactory().GetConnector(logger);
            var changes = new List<ConnectorState>();
            connector.StateChanged += (s, e) => changes.Add(e.NewState);
            connector.Initialize(Settings(22282, 9, "00:11:22:33:44:55:66:77:88:99:aa:bb:cc:dd:ee:ff"));

            connector.OpenTunnelsAsync(CancellationToken.None).Wait();

            Assert.Equal(ConnectorState.Error, connector.State);
            Assert.Equal(new[] { ConnectorState.Starting, ConnectorState.Error }, changes.ToArray());
            Assert.Contains(logger.Messages, m => m.Contains("does not match the saved fingerprint"));
            connector.CloseTunnels();
        }
    }
}
