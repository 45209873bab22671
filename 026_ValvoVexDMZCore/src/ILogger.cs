namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Interface for loggers
    /// </summary>
    public interface ILogger
    {
        /// <summary>
        /// Gets or sets the logging level.
        /// </summary>
        LogLev Level { get; set; }

        /// <summary>
        /// Method to enter information in log
        /// </summary>
        /// <param name="level">LogLev of this message</param>
        /// <param name="message">Content of message</param>
        void LogMessage(LogLev level, string message);

    }
}
