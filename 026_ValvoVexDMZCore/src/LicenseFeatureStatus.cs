namespace ValvoVex.DMZ.Core
{
  public enum LicenseFeatureStatus
  {
    /// <summary>
    /// License doesn't exist
    /// </summary>
    Disabled,
    /// <summary>
    /// License exists, but is marked evaluation
    /// </summary>
    Evaluation,
    /// <summary>
    /// License exists, and is not marked evaluation
    /// </summary>
    Production
  }
}
