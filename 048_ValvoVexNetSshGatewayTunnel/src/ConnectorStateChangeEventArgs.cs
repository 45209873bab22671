using System;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	/// <summary>
	/// A change of a connector's (or one connection's) state.
	/// </summary>
	public class ConnectorStateChangeEventArgs : EventArgs
	{
		public ConnectorStateChangeEventArgs(ConnectorState previousState, ConnectorState newState)
		{
			PreviousState = previousState;
			NewState = newState;
		}

		public ConnectorState PreviousState { get; }

		public ConnectorState NewState { get; }
	}
}
