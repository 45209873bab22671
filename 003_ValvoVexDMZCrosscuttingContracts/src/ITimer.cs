namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Represents a timer that can be started and stopped.
  /// </summary>
  public interface ITimer
  {
    /// <summary>
    /// Starts the <see cref="ITimer"/> action.
    /// </summary>
    void Start();

    /// <summary>
    /// Returns the <see cref="ITimer"/> running status.
    /// </summary>
    /// <returns>True if the Timer is running, false otherwise.</returns>
    bool IsRunning();

    /// <summary>
    /// Stops the <see cref="ITimer"/> action.
    /// </summary>
    void Stop();
  }
}
