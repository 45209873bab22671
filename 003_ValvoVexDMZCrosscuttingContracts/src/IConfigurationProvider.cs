namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Provide service configuration
  /// </summary>
  public interface IConfigurationProvider
  {
    /// <summary>
    /// Gets the specific version of the configuration.
    /// </summary>
    /// <typeparam name="T">The version type of the configuration to be fetched</typeparam>
    /// <returns>The service configuration</returns>
    T GetConfiguration<T>() where T : class;

    /// <summary>
    /// Sets the configuration of this service.
    /// </summary>
    /// <typeparam name="T">The configuration version type to be set.</typeparam>
    /// <param name="newConfiguration">The new configuration version to apply.</param>
    void SetConfiguration<T>(T newConfiguration) where T : class;
  }
}
