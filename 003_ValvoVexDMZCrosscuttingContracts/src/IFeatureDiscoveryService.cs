using System.Collections.Generic;

namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Interface for feature discovery service. Used to identify which features are available in the system.
  /// </summary>
  public interface IFeatureDiscoveryService
  {
    /// <summary>
    /// Returns a dictionary of all features and their availability status.
    /// </summary>
    /// <returns>A dictionary where keys are feature names and values indicate availability (null = not supported, true/false = enabled/disabled).</returns>
    Dictionary<string, bool?> GetAllFeatures();

    /// <summary>
    /// Returns whether a specific feature is enabled.
    /// </summary>
    /// <param name="featureName">The name of the feature to check.</param>
    /// <returns>True if feature is enabled, false otherwise.</returns>
    bool IsFeatureEnabled(string featureName);
  }
}
