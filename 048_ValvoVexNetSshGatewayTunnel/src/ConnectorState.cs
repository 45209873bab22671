/*
 * States a tunnel connection moves through while opening, running, closing or failing.
 */
namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	public enum ConnectorState
	{
		Stopping,
		Stopped,
		Starting,
		Started,
		Error
	}
}
