namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// A Gateway forwarded port specification.
  /// </summary>
  public class GatewayForwardedPortSettings
  {
    /// <summary>
    /// Specifies if port forwarding is enabled.
    /// </summary>
    public bool Enabled;

    /// <summary>
    /// Gets the remote (gateway) TCP port to be forwarded to the inner (local) port.
    /// </summary>
    public int RemotePort;

    /// <summary>
    /// Gets the local (inner) TCP port.
    /// </summary>
    public int LocalPort;
  }

  /// <summary>
  /// A Gateway host definition.
  /// </summary>
  public class GatewayHostSettings
  {
    /// <summary>
    /// Gateway client host name to be connected to.
    /// </summary>
    public string HostName;

    /// <summary>
    /// Fingerprint of the host key.
    /// </summary>
    public string HostKeyFingerprint;
  }
  /// <summary>
  /// This class holds all the settings for Gateway traffic routing in the system.
  /// </summary>
  public class GatewaySettings
  {
    /// <summary>
    /// Defines if gateway is enabled on this node.
    /// </summary>
    public bool Enabled
    {
      get;
      set;
    }

    /// <summary>
    /// Defines the gateway hosts and their settings.
    /// </summary>
    public GatewayHostSettings[] GatewayHosts
    {
      // Each host carries its own key fingerprint, so one node can tunnel through several
      // gateways.
      get;
      set;
    }

    /// <summary>
    /// Defines the Gateway "server-side" SSH port that tunnels all the traffic through the gateway.
    /// </summary>
    public int GatewaySshPort
    {
      get;
      set;
    }

    /// <summary>
    /// Gateway Configuration - Specifies the SSH private key file for authentication
    /// </summary>
    public string GatewaySshPrivateKey
    {
      get;
      set;
    }

    /// <summary>
    /// Gets the value for the bound port IP address.
    /// </summary>
    public string GatewayBoundPortHost
    {
      get
      {
        // Always loopback, and the setter is absent, so configuration cannot move the bound port
        // off the local host.
        return "127.0.0.1";
      }
    }

    /// <summary>
    /// Gets the value for the forwarded port IP address.
    /// </summary>
    public string GatewayForwardedPortHost
    {
      get
      {
        // Also fixed to loopback; forwarded ports reach only services on this node, never another
        // host.
        return "127.0.0.1";
      }
    }

    /// <summary>
    /// Gets the Gateway HTTP port range.
    /// </summary>
    public GatewayForwardedPortSettings[] HttpPortForwardRange
    {
      // Each entry pairs one gateway port with one local port, so a range is a list of single
      // mappings, not a start and end.
      get;
      set;
    }

    /// <summary>
    /// Gets the Gateway SSH incoming port (usually 22)
    /// </summary>
    public GatewayForwardedPortSettings SshPortForward
    {
      get;
      set;
    }

    /// <summary>
    /// Gets the Gateway FTPS incoming port (usually 990)
    /// </summary>
    public GatewayForwardedPortSettings FtpsPortForward
    {
      get;
      set;
    }


    /// <summary>
    /// Gets the Gateway FTP passive port range.
    /// </summary>
    public GatewayForwardedPortSettings[] FtpPassivePortForwardRange
    {
      // Forwarded one entry at a time like the HTTP range; every passive port handed out to FTP
      // clients needs its own entry here.
      get;
      set;
    }
  }
}
