using System;
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	/// <summary>
	/// One SSH connection to one gateway host carrying the reverse tunnels of the enabled forwarded
	/// ports. Subclasses do the SSH work and report their state through ChangeState.
	/// </summary>
	public abstract class GatewayTunnelConnection
	{
		protected GatewayTunnelConnection(ILogger logger, GatewayConnectionSettings settings)
		{
			Logger = logger;
			Settings = settings;
		}

		public event EventHandler<ConnectorStateChangeEventArgs> StateChanged;
		public event EventHandler<NewHostKeyAcceptedEventArgs> NewHostKeyAccepted;

		protected ILogger Logger { get; }

		protected GatewayConnectionSettings Settings { get; }

		/// <summary>The gateway host name.</summary>
		public string Host => Settings.HostSettings.HostName;

		public ConnectorState State { get; private set; } = ConnectorState.Stopped;

		/// <summary>Whether this connection has any port to forward.</summary>
		public bool HasForwardedPorts => GetEnabledForwardedPorts().Any();

		public abstract void OpenTunnels();

		public abstract void ReestablishTunnels();

		public abstract void CloseTunnels();

		protected void ChangeState(ConnectorState newState)
		{
			var previousState = State;
			State = newState;
			StateChanged?.Invoke(this, new ConnectorStateChangeEventArgs(previousState, newState));
		}

		protected IEnumerable<GatewayForwardedPortSettings> GetEnabledForwardedPorts()
		{
			return Settings.ForwardedPorts.Where(p => p.Enabled);
		}

		/// <summary>
		/// A host key is valid when it matches the saved fingerprint. With none saved yet the key
		/// is accepted and handed on (NewHostKeyAccepted) to be saved.
		/// </summary>
		protected bool IsHostKeyValid(string fingerprint)
		{
			var savedFingerprint = Settings.HostSettings.HostKeyFingerprint;
			if (string.IsNullOrEmpty(savedFingerprint))
			{
				Logger.Info($"GatewayTunnelConnection.IsHostKeyValid ({Host}): accepting new host key {fingerprint}");
				NewHostKeyAccepted?.Invoke(this, new NewHostKeyAcceptedEventArgs(Host, fingerprint));
				return true;
			}

			if (string.Equals(savedFingerprint, fingerprint, StringComparison.OrdinalIgnoreCase))
			{
				return true;
			}

			Logger.Error($"GatewayTunnelConnection.IsHostKeyValid ({Host}): host key {fingerprint} does not match the saved fingerprint {savedFingerprint}");
			return false;
		}
	}
}
