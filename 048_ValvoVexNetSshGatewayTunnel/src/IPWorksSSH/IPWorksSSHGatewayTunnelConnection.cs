using System;
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using System.Threading.Tasks;
using System.Threading;

namespace ValvoVex.Net.Ssh.GatewayTunnel.IPWorksSSH
{
	internal class IPWorksSSHGatewayTunnelConnection: GatewayTunnelConnection
	{
		private const string IPWORKS_LICENSE = "YOUR_IPWORKS_RUNTIME_LICENSE";
		private const int KEEPALIVE_INTERVAL_SECS = 300; // 5 minutes between each SSH keep-alive message
		private const int MAX_LINE_LENGTH = 8192;
		private const int OUTPUT_BUFFER_SIZE = 1048576; // 1M: The max buffer size available
		private const int FORWARDING_CONNECTION_BUFFER_SIZE = 2097152; // 2M: The max buffer size available
		private const int MAX_CHANNEL_COUNT = int.MaxValue; // No real limit to the number of tunnels available
		private const int TASK_WAIT_MS = 60000; // 1 minute to wait for the async task to complete before cancelling it
		private const int CHANNEL_TIMEOUT_SECS = 600; // 10 minutes to timeout a connection if no data is received
		private const string TUNNEL_SSH_USER = "administrator";
		private nsoftware.IPWorksSSH.Sshreversetunnel _client;
		private readonly List<GatewayForwardedPortSettings> _portSettings;
		private Task _clientLoopTask;
		private CancellationTokenSource _cancelSource;
		private readonly string _thisConnectionDescription;

		public IPWorksSSHGatewayTunnelConnection(ILogger logger, GatewayConnectionSettings settings)
		: base(logger, settings)
		{
			_portSettings = GetEnabledForwardedPorts().ToList();

			// Create a description (forwarded host and up to 3 ports)
			int[] headPorts = _portSettings.Take(3).Select(s => s.RemotePort).ToArray();
			string headPortsString = headPorts.Length > 1
				? string.Join(",", headPorts) + "..."
				: headPorts.FirstOrDefault().ToString();
			_thisConnectionDescription = Host + "; " + headPortsString;
		}

		public override void OpenTunnels()
		{
			var thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.OpenTunnels (" + _thisConnectionDescription + ")";
			ChangeState(ConnectorState.Starting);
			InitClient();

			// Check for empty ports list after client initialization, so the connector can handle state appropriately
			if (_portSettings.Count == 0)
			{
				Logger.Debug(thisMethodDesc + ": No forwarded ports to open");
				return;
			}

			bool success = TryClientConnect() && _portSettings.Select(TryStartForwardedPort).All(b => b);
			var newState = success ? ConnectorState.Started : ConnectorState.Error;
			ChangeState(newState);

			if (newState == ConnectorState.Started)
			{
				RunClientLoop();
			}
		}

		public override void ReestablishTunnels()
		{
			StopClientLoop();
			TerminateClient();
			OpenTunnels();
		}

		public override void CloseTunnels()
		{
			var thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.CloseTunnels ("+ _thisConnectionDescription +")";

			if (_client == null)
			{
				// Already closed
				return;
			}

			ChangeState(ConnectorState.Stopping);
			StopClientLoop();

			try
			{
				Logger.Debug(thisMethodDesc + ": Closing Gateway connection");
				_client.SSHLogoff();
				Logger.Debug(thisMethodDesc + ": Closed Gateway connection OK");
			}
			catch (Exception ex)
			{
				Logger.Exception(thisMethodDesc, ex);
			}

			TerminateClient();
			ChangeState(ConnectorState.Stopped);
		}

		private void InitClient()
		{
			// Load the private key
			byte[] privateKeyBytes = KeyUtility.GetPrivateKeyBytes(Settings.GatewaySshPrivateKey);

			// Create the client
			_client = new nsoftware.IPWorksSSH.Sshreversetunnel
			{
				SSHAuthMode = nsoftware.IPWorksSSH.SshreversetunnelSSHAuthModes.amPublicKey,
				SSHUser = TUNNEL_SSH_USER,
				SSHCert = new nsoftware.IPWorksSSH.Certificate(privateKeyBytes),
				RuntimeLicense = IPWORKS_LICENSE
			};

			// Set additional properties and options
			_client.Config($"SSHKeepAliveInterval={KEEPALIVE_INTERVAL_SECS}");
			_client.Config($"KeyRenegotiationThreshold=0"); // length-based key renegotiation disabled
			_client.Config($"AutoReconnect=0"); // We handle the state, not the instance, and we might have multiple instances (maybe overkill)
			_client.Config($"MaxLineLength={MAX_LINE_LENGTH}"); // Maximum line length in bytes for using DoEvents
			_client.Config($"OutBufferSize={OUTPUT_BUFFER_SIZE}"); // (Not documented!) - use the max possible for performance
			_client.Config($"MaxChannelCount={MAX_CHANNEL_COUNT}"); // (Not documented) - MUCH faster than using SPlus!
			_client.Config($"ForwardingConnectionBufferSize={FORWARDING_CONNECTION_BUFFER_SIZE}"); // (Not documented!) - use the max possible for performance
			_client.Timeout = CHANNEL_TIMEOUT_SECS; // Time-out in seconds for tunneled remote channels

			// Register for errors and disconnect
			_client.OnSSHServerAuthentication += HandleServerHostKeyAuthentication;
			_client.OnError += HandleClientError;
			_client.OnDisconnected += HandleClientDisconnect;
		}

		private void HandleServerHostKeyAuthentication(object sender, nsoftware.IPWorksSSH.SshreversetunnelSSHServerAuthenticationEventArgs e)
		{
			e.Accept = IsHostKeyValid(e.Fingerprint);
			// We don't log here because the SSH client does for us when it receives a new host key
		}

		private void HandleClientError(object sender, nsoftware.IPWorksSSH.SshreversetunnelErrorEventArgs e)
		{
			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.HandleClientError ("+ _thisConnectionDescription +")";

			// Ignore local TCP errors - this happens when connections are established on the forwarded port; TCP errors here are normally
			// indicative of the connection failing before it reaches ValvoVex DMZ
			if (e.ErrorCode == 700)
			{
				Logger.Debug(thisMethodDesc + ": SSH client reported a local connection error: " + e.Description + "; ignoring as this is likely not an issue with the tunnel");
				return;
			}

			Logger.Error(String.Format("{0}: SSH client reported an error: {1}:{2}", thisMethodDesc, e.ErrorCode, e.Description));
			ChangeState(ConnectorState.Error);
		}

		private void HandleClientDisconnect(object sender, nsoftware.IPWorksSSH.SshreversetunnelDisconnectedEventArgs e)
		{
			// Assume a disconnect event is normal during stop
			if (State == ConnectorState.Stopping)
			{
				return;
			}

			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.HandleClientDisconnect ("+ _thisConnectionDescription +")";
			Logger.Error(thisMethodDesc + ": SSH client reported an unexpected disconnect: " + e.Description); // Description is typically blank
			ChangeState(ConnectorState.Error);
		}

		private bool TryClientConnect()
		{
			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.TryClientConnect ("+ _thisConnectionDescription +")";

			try
			{
				Logger.Debug(String.Format("{0}: Connecting to Gateway SSH server on port {1}", thisMethodDesc, Settings.GatewaySshPort));
				_client.SSHLogon(Host, Settings.GatewaySshPort);
				Logger.Debug(thisMethodDesc + ": Connected OK");
				return true;
			}
			catch (Exception ex)
			{
				Logger.Error(thisMethodDesc + ": Failed to connect");
				Logger.Exception(thisMethodDesc, ex);
			}

			return false;
		}

		private bool TryStartForwardedPort(GatewayForwardedPortSettings forwardedPortSettings)
		{
			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.TryStartForwardedPort (" + _thisConnectionDescription + ")";

			try
			{
				Logger.Debug(thisMethodDesc + ": Starting forwarded port " + DescribeForwardedPort(forwardedPortSettings));
				// NOTE: ForwardedPort is the port ValvoVex DMZ receives, and the relative port is where the Gateway will connect
				_client.RequestForwarding
				(
					Settings.GatewayBoundPortHost,
					forwardedPortSettings.RemotePort,
					Settings.GatewayForwardedPortHost,
					forwardedPortSettings.LocalPort
				);
				Logger.Debug(thisMethodDesc + ": Started forwarding port OK");
				return true;
			}
			catch (Exception ex)
			{
				Logger.Error(thisMethodDesc + ": Failed to forward port " + DescribeForwardedPort(forwardedPortSettings));
				Logger.Exception(thisMethodDesc, ex);
			}

			return false;
		}

		private string DescribeForwardedPort(GatewayForwardedPortSettings forwardedPortSettings)
		{
			return $"{forwardedPortSettings.RemotePort} to {Settings.GatewayForwardedPortHost}:{forwardedPortSettings.LocalPort}";
		}

		private void RunClientLoop()
		{
			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.RunClientLoop ("+ _thisConnectionDescription + ")";
			string doClientLoopDesc = "IPWorksSSHGatewayTunnelConnection.DoClientLoop ("+ _thisConnectionDescription +")";

			_cancelSource = new CancellationTokenSource();

			_clientLoopTask = new Task(cancelToken =>
			{
				bool cancelled = false;
				((CancellationToken)cancelToken).Register(() =>
				{
					Logger.Debug(doClientLoopDesc + ": Cancellation received, ending DoEvents loop");
					cancelled = true;
				});

				while (!cancelled)
				{
					// Don't exit out of the loop when we get an exception. Log the problem and try to keep going.
					try
					{
						_client.DoEvents();
					}
					catch (nsoftware.IPWorksSSH.IPWorksSSHSshreversetunnelException e)
					{
						Logger.Error(doClientLoopDesc + ": Caught an exception processing ssh tunnel events");
						Logger.Exception(doClientLoopDesc, e);
					}
				}
			}, _cancelSource.Token);

			Logger.Debug(thisMethodDesc + ": Starting client loop task");
			_clientLoopTask.Start();
		}

		private void StopClientLoop()
		{
			if (_clientLoopTask == null)
			{
				return; // not started
			}

			string thisMethodDesc = "IPWorksSSHGatewayTunnelConnection.StopClientLoop ("+ _thisConnectionDescription + ")";

			Logger.Debug(thisMethodDesc + ": Stopping client loop");
			_cancelSource.Cancel();

			try
			{
				_clientLoopTask.Wait(TASK_WAIT_MS);
			}
			catch (AggregateException ae)
			{
				Logger.Error(thisMethodDesc + ": Caught one or more exceptions in client loop task");
				foreach (var e in ae.InnerExceptions)
				{
					Logger.Exception(thisMethodDesc, e);
				}
			}

			Logger.Debug(thisMethodDesc + ": Loop task complete");
			_cancelSource = null;
			_clientLoopTask = null;
		}

		private void TerminateClient()
		{
			try
			{
				_client.Dispose();
			}
			catch (Exception)
			{
				// Ignore any errors disposing the SSH client
			}
			
			_client = null;
		}
	}
}
