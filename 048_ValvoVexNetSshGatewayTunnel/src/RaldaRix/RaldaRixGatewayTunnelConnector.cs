/*
 * Plugs the RaldaRix reverse-tunnel connection into the generic connector base, with a public
 * factory so code outside the assembly can obtain the internal connector.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel.RaldaRix
{
	internal class RaldaRixGatewayTunnelConnector: GatewayTunnelConnector
	{
		internal RaldaRixGatewayTunnelConnector(ILogger logger)
		: base(logger)
		{
		}

		protected override GatewayTunnelConnection InitializeConnection(GatewayConnectionSettings connectionSettings)
		{
			// The new connection logs through the same logger the connector was built with.
			return new RaldaRixGatewayTunnelConnection(Logger, connectionSettings);
		}
	}

	public class RaldaRixGatewayTunnelConnectorFactory : IGatewayTunnelConnectorFactory
	{
		public IGatewayTunnelConnector GetConnector(ILogger logger)
		{
			return new RaldaRixGatewayTunnelConnector(logger);
		}
	}
}
