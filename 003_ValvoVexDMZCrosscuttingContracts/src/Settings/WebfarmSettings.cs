namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// Describes the environment (in a webfarm?) that this service is in.
  /// </summary>
  public class WebfarmSettings
  {
    /// <summary>
    /// Gets the value for this service's position in the webfarm.
    /// </summary>
    public int NodeId { get; set; }

    /// <summary>
    /// Returns true if this service has a value for its <see cref="NodeId"/>, i.e. it is supposed to be in a webfarm.
    /// </summary>
    public bool IsInWebfarm => this.NodeId > 0;
  }
}
