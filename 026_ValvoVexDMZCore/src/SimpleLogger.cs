using System;
using System.IO;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Provides a basic and simple way to write debug and error messages to the console
    /// </summary>
    public class SimpleLogger : IApplicationLogger
    {
        private readonly IDateTimeProvider _dateTimeProvider;
        private readonly TextWriter _outputwriter;
        private readonly TextWriter _errorwriter;

        /// <summary>
        /// Creates an instance of SimpleLogger
        /// </summary>
        public SimpleLogger() : this(Console.Out, Console.Error, null)
        {
        }

        /// <summary>
        /// Creates an instance of SimpleLogger with the specified output TextWriter
        /// </summary>
        /// <param name="outputWriter">The specified TextWriter to write logged messages to</param>
        public SimpleLogger(TextWriter outputWriter):this(outputWriter,outputWriter,null)
        {
        }

        /// <summary>
        /// These will be used when logging messages.  The prefix makes it easier to parse the log for errors,
        /// and to also see what level some messages are being logged at.
        /// </summary>
        readonly SILDictionary<LogLev, string> _prefixes = new SILDictionary<LogLev, string>(string.Empty);

        /// <summary>
        /// Creates an instance of SimpleLogger with the specified output and error TextWriters
        /// </summary>
        /// <param name="outputWriter">TextWriter to write normal messages to</param>
        /// <param name="errorWriter">TextWriter to write Error messages to</param>
        public SimpleLogger(TextWriter outputWriter, TextWriter errorWriter, IDateTimeProvider dateTimeProvider)
        {
            _outputwriter = outputWriter;
            _errorwriter = errorWriter;
            _dateTimeProvider = dateTimeProvider;
        }

        /// <summary>
        /// Will delete the existing prefixes used for logging
        /// </summary>
        public void ClearPrefixes()
        {
            _prefixes.Clear();
        }

        /// <summary>
        /// Set the prefix for the logging level
        /// </summary>
        /// <param name="logLevel">Logging level</param>
        /// <param name="prefix">Prefix</param>
        public void SetPrefix(LogLev logLevel, string prefix)
        {
            _prefixes.Add(logLevel, prefix);
        }

        /// <summary>
        /// Get the prefix for the logging level
        /// </summary>
        /// <param name="logLevel">Logging level to get the prefix for</param>
        /// <returns>The Log prefix for the logging level</returns>
        public string GetPrefix(LogLev logLevel)
        {
            return _prefixes[logLevel];
        }

        /// <summary>
        /// Will add standard prefixes
        /// </summary>
        public void SetStandardPrefixes()
        {
            SetPrefix(LogLev.AllDebug, "---- ");
            SetPrefix(LogLev.MoreDebug, "--- ");
            SetPrefix(LogLev.SomeDebug, "-- ");
            SetPrefix(LogLev.Warning, "** ");
            SetPrefix(LogLev.Error, "!! ");
        }
        
        /// <summary>
        /// What logging level does this class use to determine what is logged?
        /// </summary>
        public LogLev Level { get; set; }

        /// <summary>
        /// This will write the log message to eitherthe output console or the error console
        /// </summary>
        /// <param name="logLevel">What log level this message needs to be logged at</param>
        /// <param name="message">The message to be shown</param>
        public void LogMessage(LogLev logLevel, string message)
        {
            // Levels are compared by enum value, so a message is written only when its level is at
            // or below Level; anything numerically higher is dropped.
            if (logLevel > Level)
            {
                return;
            }

            // Only Error goes to the error writer, and Warning goes to the normal output. With the
            // one-writer constructor both go to the same writer.
            var writer = logLevel==LogLev.Error?_errorwriter:_outputwriter;
            // A timestamp is added only when a date provider was given; both shorter constructors
            // pass null, so their lines have no time. The format ends in a space so the prefix
            // follows directly.
            string logMessageDateTime = _dateTimeProvider == null ? string.Empty : _dateTimeProvider.GetNow().ToString("yyyy-MM-dd HH:mm:ss.fff ");
            // With the standard prefixes, an Error message "disk full" is written as "!! disk
            // full".
            writer.WriteLine(logMessageDateTime + _prefixes[logLevel] + message);
        }

        public void RefreshSettings()
        {
            
        }
    }
}
