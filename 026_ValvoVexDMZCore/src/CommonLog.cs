using System;
using System.Globalization;
using System.IO;
using System.Threading;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// A log written to a file named by the caller. When the file reaches its size limit it is
    /// renamed to the extension "ol1" (older ones move on to "ol2", ... up to the number kept) and
    /// a new file is started. Each line holds the time, the thread id, the level and the text,
    /// as FileLogger writes them.
    /// </summary>
    public class CommonLog : ILogger, IDisposable
    {
        private readonly object _lock = new object();
        private string _logFile;
        private StreamWriter _writer;

        public CommonLog()
        {
            Level = LogLev.Warning;
            MaxLogFileSizeBytes = 10L * 1024 * 1024;
            MaxOldLogFiles = 4;
        }

        public LogLev Level { get; set; }

        public long MaxLogFileSizeBytes { get; set; }

        public int MaxLogFileSizeMiB
        {
            get { return (int)(MaxLogFileSizeBytes / (1024 * 1024)); }
            set { MaxLogFileSizeBytes = (long)value * 1024 * 1024; }
        }

        public int MaxOldLogFiles { get; set; }

        /// <summary>
        /// Flush the file after every message.
        /// </summary>
        public bool FlushAfterDiskWrite { get; set; } = true;

        public void SetLogFile(string path)
        {
            lock (_lock)
            {
                _writer?.Dispose();
                _writer = null;
                _logFile = path;
            }
        }

        public void LogMessage(LogLev level, string message)
        {
            if (level > Level || _logFile == null)
                return;
            lock (_lock)
            {
                try
                {
                    StreamWriter writer = GetWriter();
                    writer.WriteLine("{0} #{1} z{2} {3}",
                        DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
                        Thread.CurrentThread.ManagedThreadId.ToString("X2"), (int)level, message);
                    if (FlushAfterDiskWrite)
                        writer.Flush();
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine("CommonLog: cannot write to " + _logFile + ": " + ex.Message);
                }
            }
        }

        private StreamWriter GetWriter()
        {
            var info = new FileInfo(_logFile);
            if (info.Exists && info.Length >= MaxLogFileSizeBytes)
            {
                _writer?.Dispose();
                _writer = null;
                Rotate();
            }
            if (_writer == null)
            {
                string dir = Path.GetDirectoryName(Path.GetFullPath(_logFile));
                if (!string.IsNullOrEmpty(dir))
                    Directory.CreateDirectory(dir);
                _writer = new StreamWriter(new FileStream(_logFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite));
            }
            return _writer;
        }

        private string OldLogFile(int number)
        {
            return Path.ChangeExtension(_logFile, "ol" + number.ToString(CultureInfo.InvariantCulture));
        }

        private void Rotate()
        {
            for (int i = MaxOldLogFiles; i > 0; i--)
            {
                string old = OldLogFile(i);
                if (!File.Exists(old))
                    continue;
                if (i == MaxOldLogFiles)
                    File.Delete(old);
                else
                    File.Move(old, OldLogFile(i + 1));
            }
            if (MaxOldLogFiles > 0)
                File.Move(_logFile, OldLogFile(1));
            else
                File.Delete(_logFile);
        }

        public void Dispose()
        {
            lock (_lock)
            {
                _writer?.Dispose();
                _writer = null;
            }
        }
    }
}
