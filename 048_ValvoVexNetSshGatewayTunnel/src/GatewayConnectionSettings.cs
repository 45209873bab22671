using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Ssh.GatewayTunnel
{
	/// <summary>
	/// The settings of one tunnel connection: one gateway host with the gateway-wide SSH settings and
	/// forwarded ports.
	/// </summary>
	public class GatewayConnectionSettings
	{
		private readonly GatewaySettings _gatewaySettings;

		public GatewayConnectionSettings(GatewaySettings gatewaySettings, GatewayHostSettings hostSettings)
		{
			_gatewaySettings = gatewaySettings;
			HostSettings = hostSettings;
		}

		public GatewayHostSettings HostSettings { get; }

		public int GatewaySshPort => _gatewaySettings.GatewaySshPort;

		public string GatewaySshPrivateKey => _gatewaySettings.GatewaySshPrivateKey;

		public string GatewayBoundPortHost => _gatewaySettings.GatewayBoundPortHost;

		public string GatewayForwardedPortHost => _gatewaySettings.GatewayForwardedPortHost;

		/// <summary>
		/// Every forwarded port of the gateway (HTTP range, SSH, FTPS, FTP passive range), enabled or not.
		/// </summary>
		public IEnumerable<GatewayForwardedPortSettings> ForwardedPorts
		{
			get
			{
				var ports = new List<GatewayForwardedPortSettings>();
				ports.AddRange(_gatewaySettings.HttpPortForwardRange ?? Enumerable.Empty<GatewayForwardedPortSettings>());
				ports.Add(_gatewaySettings.SshPortForward);
				ports.Add(_gatewaySettings.FtpsPortForward);
				ports.AddRange(_gatewaySettings.FtpPassivePortForwardRange ?? Enumerable.Empty<GatewayForwardedPortSettings>());
				return ports.Where(p => p != null);
			}
		}
	}
}
