/*
 * Creates a log file for one server node and provides methods named by severity that pass messages
 * to it. The constructor builds the file name, reads the log level and maximum file size from
 * registry settings, and keeps the configured CommonLog in _logger. Each logging method then
 * writes through _logger.
 */
using ValvoVex.DMZ.Core;
using System;
using Environment = System.Environment;

namespace ValvoVex.DMZ.XferStatusServer.Logging
{
    public class XferStatusServerLog : CommonLog, IXferStatusServerLog
    {
        private const string LOG_DIR_NAME = "Logs";
        private const string LOG_NAME_PREFIX = "DMZ_XferStatusServer";
        private const string LOG_NAME_EXTENSION = ".log";
        private const string LOG_SETTINGS_REGKEY = "SNICOMLog";
        private const string LOG_DEBUG_LEVEL_REGVAL = "Debug";
        private const string LOG_MAX_SIZE_REGVAL = "MaxLogFileSize";
        private const string LOG_MAX_SIZE_DEFAULT = "10485760";
        private const int LOG_DEBUG_LEVEL_DEFAULT = 10;

        private CommonLog _logger;    

        public XferStatusServerLog(int nodeId)
        {
            string name = LOG_NAME_PREFIX;
            // A nodeId of zero or less adds no suffix; nodeId 3 gives
            // "DMZ_XferStatusServer_03.log", and 123 gives "_123" because D2 only pads to two
            // digits.
            if (nodeId > 0)
                name += "_" + nodeId.ToString("D2");
            name += LOG_NAME_EXTENSION;

            var logsDir = SystemSettings.LogsBaseDir;
            string fname = System.IO.Path.Combine(logsDir, name);
            var logInfo = new CommonLog {
                MaxLogFileSizeMiB = 10,
                MaxOldLogFiles = 4
            };
            logInfo.SetLogFile(fname);
            // The registry integer is cast directly to LogLev, and 10 is used when the value is
            // absent.
            logInfo.Level = (LogLev)RegUtility.GetSILRegIntValue(LOG_SETTINGS_REGKEY,
                LOG_DEBUG_LEVEL_REGVAL, LOG_DEBUG_LEVEL_DEFAULT);

            // This runs after the initializer's MaxLogFileSizeMiB = 10; the default "10485760"
            // bytes equals 10 MiB, and non-numeric registry text makes Convert.ToInt64 throw.
            logInfo.MaxLogFileSizeBytes = Convert.ToInt64(
                RegUtility.GetSILRegValueDef(LOG_SETTINGS_REGKEY,
                LOG_MAX_SIZE_REGVAL, LOG_MAX_SIZE_DEFAULT));
            logInfo.FlushAfterDiskWrite = true;

            _logger = logInfo;
        }
        public void Debug(string message)
        {
            // Debug output is logged at LogLev.Logic.
            _logger.LogMessage(LogLev.Logic, message);
        }

        public void Error(string message)
        {
            _logger.LogMessage(LogLev.Error, message);
        }

        public void Exception(Exception e, string message)
        {
            // Joins the caller's text, the exception message and the stack trace with newlines
            // into one Error entry.
            Error(message + Environment.NewLine + e.Message + Environment.NewLine + e.StackTrace);
        }

        public void Info(string message)
        {
            _logger.LogMessage(LogLev.Normal, message);
        }

        public void Warn(string message)
        {
            _logger.LogMessage(LogLev.Warning, message);
        }

    }

    public interface IXferStatusServerLog
    {
        void Info(string message);
        void Debug(string message);
        void Error(string message);
        void Exception(Exception e, string message);
        void Warn(string message);
    }
}
