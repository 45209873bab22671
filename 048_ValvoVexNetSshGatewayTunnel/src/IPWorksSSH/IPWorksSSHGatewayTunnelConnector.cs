using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel.IPWorksSSH
{
	internal class IPWorksSSHGatewayTunnelConnector: GatewayTunnelConnector
	{
		internal IPWorksSSHGatewayTunnelConnector(ILogger logger)
		: base(logger)
		{
		}

		protected override GatewayTunnelConnection InitializeConnection(GatewayConnectionSettings connectionSettings)
		{
			return new IPWorksSSHGatewayTunnelConnection(Logger, connectionSettings);
		}
	}

	public class IPWorksSSHGatewayTunnelConnectorFactory : IGatewayTunnelConnectorFactory
	{
		public IGatewayTunnelConnector GetConnector(ILogger logger)
		{
			return new IPWorksSSHGatewayTunnelConnector(logger);
		}
	}
}
