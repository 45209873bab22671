using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	/// <summary>
	/// Holds one connection per gateway host and reports one state for all of them: Error when any
	/// is in error, Started when all are started. Once in Error it stays there while connections
	/// are re-opened, until they are all started again.
	/// </summary>
	public abstract class GatewayTunnelConnector : IGatewayTunnelConnector
	{
		private readonly object _stateLock = new object();
		private List<GatewayTunnelConnection> _connections = new List<GatewayTunnelConnection>();

		protected GatewayTunnelConnector(ILogger logger)
		{
			Logger = logger;
		}

		public event EventHandler<ConnectorStateChangeEventArgs> StateChanged;
		public event EventHandler<NewHostKeyAcceptedEventArgs> NewHostKeyAccepted;

		protected ILogger Logger { get; }

		public ConnectorState State { get; private set; } = ConnectorState.Stopped;

		public void Initialize(GatewaySettings settings)
		{
			var hosts = settings.GatewayHosts ?? new GatewayHostSettings[0];
			_connections = hosts.Select(h => InitializeConnection(new GatewayConnectionSettings(settings, h))).ToList();
			foreach (var connection in _connections)
			{
				connection.StateChanged += HandleConnectionStateChanged;
				connection.NewHostKeyAccepted += (sender, e) => NewHostKeyAccepted?.Invoke(this, e);
			}
		}

		protected abstract GatewayTunnelConnection InitializeConnection(GatewayConnectionSettings connectionSettings);

		/// <summary>
		/// Opens the connections one after another on a worker task; a cancellation stops before
		/// the next connection and ends the task normally.
		/// </summary>
		public Task OpenTunnelsAsync(CancellationToken cancelToken)
		{
			return Task.Run(() =>
			{
				foreach (var connection in _connections)
				{
					if (cancelToken.IsCancellationRequested)
					{
						Logger.Debug("GatewayTunnelConnector.OpenTunnelsAsync: cancelled");
						return;
					}

					connection.OpenTunnels();
				}
			});
		}

		/// <summary>
		/// Re-opens every connection that is not started.
		/// </summary>
		public void ReestablishTunnels()
		{
			foreach (var connection in _connections.Where(c => c.State != ConnectorState.Started))
			{
				connection.ReestablishTunnels();
			}
		}

		public void CloseTunnels()
		{
			foreach (var connection in _connections)
			{
				connection.CloseTunnels();
			}
		}

		private void HandleConnectionStateChanged(object sender, ConnectorStateChangeEventArgs e)
		{
			lock (_stateLock)
			{
				var previousState = State;
				var newState = GetOverallState();
				if (previousState == ConnectorState.Error && newState == ConnectorState.Starting)
				{
					newState = ConnectorState.Error;
				}

				if (newState == previousState && e.NewState != ConnectorState.Error)
				{
					return;
				}

				State = newState;
				StateChanged?.Invoke(this, new ConnectorStateChangeEventArgs(previousState, newState));
			}
		}

		/// <summary>
		/// The state of all connections that have ports to forward (a connection without any never
		/// gets past Starting).
		/// </summary>
		private ConnectorState GetOverallState()
		{
			var states = _connections.Where(c => c.HasForwardedPorts).Select(c => c.State).ToList();
			if (states.Contains(ConnectorState.Error)) return ConnectorState.Error;
			if (states.All(s => s == ConnectorState.Started)) return ConnectorState.Started;
			if (states.Contains(ConnectorState.Starting)) return ConnectorState.Starting;
			if (states.Contains(ConnectorState.Stopping)) return ConnectorState.Stopping;
			if (states.All(s => s == ConnectorState.Stopped)) return ConnectorState.Stopped;
			return ConnectorState.Starting;
		}
	}
}
