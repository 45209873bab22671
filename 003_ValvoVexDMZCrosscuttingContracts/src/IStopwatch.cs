using System;

namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Abstraction for Stopwatch (allows easier mocking of Stopwatch's specific methods)
  /// </summary>
  public interface IStopwatch
  {
    /// <summary>
    /// Starts measuring elapsed time.
    /// </summary>
    void Start();

    /// <summary>
    /// Stops the <see cref="IStopwatch"/> from measuring elapsed time.
    /// </summary>
    void Stop();

    /// <summary>
    /// Returns the <see cref="IStopwatch"/> elapsed time.
    /// </summary>
    /// <returns>The elapsed time.</returns>
    TimeSpan GetElapsed();
  }
}
