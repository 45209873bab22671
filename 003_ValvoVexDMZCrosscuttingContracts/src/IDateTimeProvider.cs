using System;

namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Provides calculated date and time values to other classes.
  /// </summary>
  public interface IDateTimeProvider
  {
    /// <summary>
    /// Returns the value for the current local date and time.
    /// </summary>
    /// <returns>The current local date and time.</returns>
    DateTime GetNow();

    /// <summary>
    /// Returns the value for the current UTC date and time.
    /// </summary>
    /// <returns>The current UTC date and time.</returns>
    DateTime GetUtcNow();
  }
}
