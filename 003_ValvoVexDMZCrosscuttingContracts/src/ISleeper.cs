namespace ValvoVex.DMZ.Crosscutting.Contracts
{
  /// <summary>
  /// Abstraction for sleep in a particular thread. 
  /// This is thin level of abstraction to be able to mock on Thread.Sleep
  /// </summary>
  public interface ISleeper
  {
    /// <summary>
    /// Sleep a current thread for specified time.
    /// </summary>
    /// <param name="milliseconds">Specifies the number of milliseconds to sleep</param>
    void Sleep(int milliseconds);
  }
}
