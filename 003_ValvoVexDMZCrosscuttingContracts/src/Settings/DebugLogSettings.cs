namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// Settings for DebugLog.
  /// </summary>
  public class DebugLogSettings
  {
    /// <summary>
    /// Specifies the debug log file directory.
    /// </summary>
    public string LogFileDirectory;

    /// <summary>
    /// Specifies the debug log file extension.
    /// </summary>
    public string LogFileExtension;

    /// <summary>
    /// Specifies the previous debug log file extension.
    /// </summary>
    public string OldLogFileExtension;

    /// <summary>
    /// Debug log level.
    /// </summary>
    public int DebugLevel;

    /// <summary>
    /// Maximum log file size.
    /// </summary>
    public long MaxLogFileSizeBytes;

    /// <summary>
    /// Determines the number of old log files that are kept at the same time.
    /// </summary>
    public int MaxOldLogFiles;

    /// <summary>
    /// Whether to flush log messages on each write.
    /// </summary>
    public bool FlushOnWrite;

    /// <summary>
    /// The log flushing interval in seconds.
    /// </summary>
    public int FlushIntervalSeconds;

    /// <summary>
    /// Remove all new line characters from message text.
    /// </summary>
    public bool RemoveNewlines;

    /// <summary>
    /// Web farm node id of this server.
    /// </summary>
    public int NodeId;
  }
}
