using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The debug log as Core's logger, for the pages that hand it to LogUtility (AS2Receiver.aspx).</summary>
    public partial class SILDebug : ILogger
    {
        private LogLev? m_level;

        /// <summary>The level of the log: the debug setting until one is set.</summary>
        public LogLev Level
        {
            get => m_level ?? (LogLev)GetDebug();
            set => m_level = value;
        }

        /// <summary>A message for the log's own file (never back to LogUtility, which may hold this logger).</summary>
        public void LogMessage(LogLev level, string message) => (m_logger ?? m_globs?.Logger)?.LogMessage(level, message);
    }
}
