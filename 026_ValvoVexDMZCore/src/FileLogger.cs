using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using System;
using System.Globalization;
using System.IO;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Garden-variety log utility class to send debug output to a file
    /// </summary>
    public class FileLogger : IApplicationLogger
    {
        private readonly IConfigurationProvider _configProvider;
        private readonly System.IO.Abstractions.IFileSystem _fileSystem;
        private readonly IDateTimeProvider _dateTimeProvider;
        private readonly ITimerProvider _timerProvider;
        private ITimer _flushTimer;
        private int _flushIntervalSeconds;

        /// <summary>
        /// setting to true forces immediate flush after each write
        /// </summary>
        public bool FlushOnWrite { get; set; } = true;

        /// <summary>
        /// Whether we need to replace newlines with spaces
        /// </summary>
        private bool _removeNewlines;

        /// <summary>
        /// log file name prefix
        /// </summary>
        private readonly string _logNamePrefix;
        /// <summary>
        /// log file path without extension
        /// </summary>
        private string _logFileBasePath;
        /// <summary>
        /// current log file extension
        /// </summary>
        private string _logFileExtension;
        /// <summary>
        /// extension prefix for rotated log file names
        /// </summary>
        private string _oldLogFileExtension;

        // Log file output stream
        private StreamWriter _logOutput = null;

        /// <summary>
        /// Lock to prevent multiple threads writing to the log at the same time.
        /// </summary>
        private readonly object _lock = new object();

        /// <summary>
        /// Level of logging
        /// </summary>
        public LogLev Level { get; set; }
        /// <summary>
        /// size at which the log file should be rotated
        /// </summary>
        public long MaxLogFileSizeBytes { get; set; }
        /// <summary>
        /// maximum number of old log files to keep
        /// </summary>
        public int MaxOldLogFiles { get; set; }

        public FileLogger(string logNamePrefix)
            : this(logNamePrefix, new DefaultConfigurationProvider(), 
                  new System.IO.Abstractions.FileSystem(), new DefaultDateTimeProvider(), new DefaultTimerProvider())
        {
        }

        public FileLogger(string logNamePrefix, IConfigurationProvider configProvider)
            : this(logNamePrefix, configProvider, 
                  new System.IO.Abstractions.FileSystem(), new DefaultDateTimeProvider(), new DefaultTimerProvider())
        {
        }

        public FileLogger(string logNamePrefix, IConfigurationProvider configProvider, 
            System.IO.Abstractions.IFileSystem fileSystem, IDateTimeProvider dateTimeProvider, 
            ITimerProvider timerProvider)
        {
            _logNamePrefix = logNamePrefix;
            _configProvider = configProvider;
            _fileSystem = fileSystem;
            _dateTimeProvider = dateTimeProvider;
            _timerProvider = timerProvider;
            RefreshSettings();
        }

        /// <summary>
        /// Refresh our dependency settings 
        /// </summary>
        public void RefreshSettings()
        {
            DebugLogSettings debugLogSettings = _configProvider.GetConfiguration<DebugLogSettings>();
            WebfarmSettings webfarmSettings = _configProvider.GetConfiguration<WebfarmSettings>();

            _removeNewlines = debugLogSettings.RemoveNewlines;

            string logNamePrefix = _logNamePrefix;
            if (webfarmSettings.IsInWebfarm)
            {
                // add node id to prefix
                logNamePrefix += string.Format("_{0:D2}", webfarmSettings.NodeId);
            }
            string logFileBasePath = Path.Combine(debugLogSettings.LogFileDirectory, logNamePrefix);
            string logFileExtension = debugLogSettings.LogFileExtension;
            // The writer is replaced only when the target path changes. Clearing it makes the next
            // write open the new file, while unchanged settings keep the open writer.
            if (logFileBasePath != _logFileBasePath || logFileExtension != _logFileExtension)
            {
                lock (_lock)
                {
                    _logOutput?.Close();
                    _logOutput = null;
                    _logFileBasePath = logFileBasePath;
                    _logFileExtension = logFileExtension;
                }
            }
            Level = (LogLev)debugLogSettings.DebugLevel;
            MaxLogFileSizeBytes = debugLogSettings.MaxLogFileSizeBytes;
            MaxOldLogFiles = debugLogSettings.MaxOldLogFiles;
            _oldLogFileExtension = debugLogSettings.OldLogFileExtension;
            var flushOnWrite = debugLogSettings.FlushOnWrite;
            var flushIntervalSeconds = debugLogSettings.FlushIntervalSeconds;
            // The timer is rebuilt only when flush settings change. FlushOnWrite starts true and
            // the interval starts 0, so the first refresh creates a timer only if the loaded
            // settings differ from those defaults.
            if (flushOnWrite != FlushOnWrite || flushIntervalSeconds != _flushIntervalSeconds)
            {
                _flushTimer?.Stop();
                // Periodic flushing is used only when per-write flushing is off and the interval
                // is positive.
                if (!flushOnWrite && flushIntervalSeconds > 0)
                {
                    _flushTimer = _timerProvider.CreateTimer(
                        Flush, 
                        TimeSpan.FromSeconds(flushIntervalSeconds), 
                        TimeSpan.FromSeconds(flushIntervalSeconds));
                    _flushTimer.Start();
                }
                FlushOnWrite = flushOnWrite;
                _flushIntervalSeconds = flushIntervalSeconds;
            }
        }

        /// <summary>
        /// Log a message to the log file.
        /// </summary>
        /// <param name="message">the message</param>
        public void LogMessage(LogLev logLevel, string message)
        {
            // Messages whose level value is greater than the configured Level are dropped before
            // taking the lock.
            if (logLevel > Level)
                return;

            lock (_lock)
            {
                try
                {
                    // Opening and rotating happen inside the try, so failures go to standard error
                    // rather than to the caller.
                    var logOutput = GetOutputStream();
                    if (_removeNewlines)
                    {
                        // remove newline characters:
                        message = message.Replace(Environment.NewLine, " ");
                        message = message.Replace('\r', ' ');
                        message = message.Replace('\n', ' ');
                    }
                    // Each line holds the timestamp, "#" with the hex thread id, "z" with the
                    // numeric level, then the text.
                    logOutput.WriteLine(
                        $"{NiceDateTime()} #{ThreadId()} z{(int)logLevel} {message}");
                    if (FlushOnWrite)
                        logOutput.Flush();
            
                }
                catch (Exception ex)
                {
                    // not much we can do here...
                    foreach (string s in ILoggerExtensions.MakeExceptionLogMessages("FileLogger.LogMessage", ex))
                        Console.Error.WriteLine(s);
                }
            }
        }

        /// <summary>
        /// Returns the log file stream, opening it and rotating the log files as needed.
        /// </summary>
        private StreamWriter GetOutputStream()
        {
            string logFile = GetLogFilePath();
            var fileInfo = _fileSystem.FileInfo.FromFileName(logFile);
            if (fileInfo.Exists)
            {
                if (fileInfo.Length >= MaxLogFileSizeBytes)
                {
                    // The writer is closed before rotation so the current file can be moved or
                    // deleted.
                    _logOutput?.Close();
                    _logOutput = null;
                    RotateLogFiles();
                    // The old info describes the file that was just moved, so it is fetched again
                    // for the new empty path.
                    fileInfo = _fileSystem.FileInfo.FromFileName(logFile);
                }
                if (_logOutput == null)
                    _logOutput = fileInfo.AppendText();
            }
            else
                _logOutput = fileInfo.AppendText();

            return _logOutput;
        }

        /// <summary>
        /// Remove old log files, rotate current log file to oldest
        /// </summary>
        private void RotateLogFiles()
        {
            //Remove the oldest log file, if it exists
            for (int i = MaxOldLogFiles; i > 0; i--)
            {
                var oldLogString = GetOldLogFilePath(i);
                var oldLog = _fileSystem.FileInfo.FromFileName(oldLogString);
                if (oldLog.Exists)
                {
                    if (i == MaxOldLogFiles)
                    {
                        oldLog.Delete();
                    }
                    else
                    {
                        string newOldLogName = GetOldLogFilePath(i + 1);
                        oldLog.MoveTo(newOldLogName);
                    }
                }
            }

            var log_file = GetLogFilePath();
            var logFileInfo = _fileSystem.FileInfo.FromFileName(log_file);
            if (logFileInfo.Exists)
            {
                // With zero backups allowed, the full current file is deleted instead of kept.
                if (MaxOldLogFiles > 0)
                {
                    var logOld = GetOldLogFilePath(1);
                    logFileInfo.MoveTo(logOld);

                }
                else
                    logFileInfo.Delete();
            }
        }

        /// <summary>
        /// Called by timer to flush the log output
        /// </summary>
        private void Flush()
        {
            lock (_lock)
            {
                var logOutput = _logOutput;
                // The writer is null before the first write and after a path change or rotation,
                // so there is nothing to flush.
                if (logOutput == null)
                    return;
                logOutput.Flush();
            }
        }

        /// <summary>
        /// Get a nicely formatted timestamp.
        /// </summary>
        private string NiceDateTime()
        {
            return _dateTimeProvider.GetNow().ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Spit out uppercase thread ID in hex format.
        /// </summary>
        private static string ThreadId()
        {
            // X2 pads to at least two hex digits, so 5 gives "05" and 300 gives "12C".
            return System.Threading.Thread.CurrentThread.ManagedThreadId.ToString("X2");
        }

        private string GetLogFilePath(string extension = "")
        {
            // An empty or null argument means the current log extension.
            if (string.IsNullOrEmpty(extension))
                extension = _logFileExtension;
            // For base "dir/x" and extension "log", this gives "dir/x.log".
            return _logFileBasePath + "." + extension;
        }

        /// <summary>
        /// Get the path to the Nth backup log
        /// </summary>
        /// <param name="num">the number of the old log file to get, 1=most recent, 2=the one before, etc.</param>
        private string GetOldLogFilePath(int num)
        {
            // For old extension "old" and num 2, this gives "base.old2".
            return GetLogFilePath($"{_oldLogFileExtension}{num}");
        }

        /// <summary>
        /// The timer is stopped before the writer is disposed.
        /// </summary>
        public void Dispose()
        {
            _flushTimer?.Stop();
            _logOutput?.Dispose();
        }
    }
}
