/*
 * Contract for a connector that takes gateway settings, opens its tunnels asynchronously, can
 * close or reestablish them, and reports state changes and newly accepted host keys through
 * events; a factory builds one per logger.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	public interface IGatewayTunnelConnector
	{
		ConnectorState State { get; }
		event EventHandler<ConnectorStateChangeEventArgs> StateChanged;
		event EventHandler<NewHostKeyAcceptedEventArgs> NewHostKeyAccepted;

		void Initialize(GatewaySettings settings);
		Task OpenTunnelsAsync(CancellationToken cancelToken);
		void CloseTunnels();
		void ReestablishTunnels();
	}

	public interface IGatewayTunnelConnectorFactory
	{
		IGatewayTunnelConnector GetConnector(ILogger logger);
	}
}
