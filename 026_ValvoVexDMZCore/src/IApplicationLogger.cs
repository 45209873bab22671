namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Logger that may hold application-wide shared settings.
    /// </summary>
    public interface IApplicationLogger : ILogger
    { /// <summary>
      /// Cause an in-process logger to reload config defaults
      /// </summary>
        void RefreshSettings();
    }
}
