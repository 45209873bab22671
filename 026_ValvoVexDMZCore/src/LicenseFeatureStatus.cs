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
    Production,

    // Other names that callers use for the same states.
    NotAvailable = Disabled,
    Unlicensed = Disabled,
    Expiring = Evaluation,
    Available = Production
  }
}
