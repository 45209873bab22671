using System;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	/// <summary>
	/// A gateway host's key was seen for the first time and accepted; its fingerprint is to be saved.
	/// </summary>
	public class NewHostKeyAcceptedEventArgs : EventArgs
	{
		public NewHostKeyAcceptedEventArgs(string host, string newHostKeyFingerprint)
		{
			Host = host;
			NewHostKeyFingerprint = newHostKeyFingerprint;
		}

		public string Host { get; }

		public string NewHostKeyFingerprint { get; }
	}
}
