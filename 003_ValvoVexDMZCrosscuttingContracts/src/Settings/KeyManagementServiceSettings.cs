namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// DMZ configuration settings for the Key Management service
  /// </summary>
  public class KeyManagementServiceSettings
  {
    /// <summary>
    /// The port of the Key Management service API server.
    /// </summary>
    public int ApiServerPort { get; set; }
  }
}
