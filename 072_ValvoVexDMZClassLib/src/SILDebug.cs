using System;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Debug logging of the programs (objDebug): messages go to the logger handed to
    /// SILGlobals.InitGlobals, else to Core's LogUtility. Levels are on the LogLev scale (10 errors .. 60 all).
    /// </summary>
    public partial class SILDebug
    {
        private readonly SILGlobals m_globs;
        private readonly ILogger m_logger;
        private readonly IConfigurationProvider m_config;

        public SILDebug(SILGlobals globs)
        {
            m_globs = globs;
        }

        /// <summary>Logs to the given logger; the debug level comes from the given settings.</summary>
        public SILDebug(ILogger logger, IConfigurationProvider configurationProvider)
        {
            m_logger = logger;
            m_config = configurationProvider;
        }

        /// <summary>Debug level from the registry (SNICOMLog\Debug), 40 when unset.</summary>
        public int GetDebug()
        {
            if (m_config != null)
                return m_config.GetConfiguration<DebugLogSettings>().DebugLevel;
            return RegUtility.GetSILRegIntValue(SystemSettings.REG_KEY_NAME_DEBUGLOGGING, "Debug", 40);
        }

        /// <summary>Debug level of the FTP server (registry siLockFTPServer\MsgLevel), 3 when unset.</summary>
        public int GetFTPDebug()
        {
            return RegUtility.GetSILRegIntValue("siLockFTPServer", "MsgLevel", 3);
        }

        /// <summary>Debug level of the SSH server (registry SSHServer\MsgLevel), 30 when unset.</summary>
        public int GetSSHDebug()
        {
            return RegUtility.GetSILRegIntValue(SystemSettings.REG_KEY_NAME_SSHSERVER, "MsgLevel", 30);
        }

        /// <summary>Re-reads the debug level into the logger.</summary>
        public void ReadDebugSettings()
        {
            var logger = m_logger ?? m_globs?.Logger;
            if (logger is IApplicationLogger appLogger)
                appLogger.RefreshSettings();
        }

        public void Log(LogLev level, string message)
        {
            var logger = m_logger ?? m_globs?.Logger;
            if (logger != null)
                logger.LogMessage(level, message);
            else
                LogUtility.Log(level, message);
        }

        public void Log(int level, string message)
        {
            Log((LogLev)level, message);
        }

        /// <summary>Long text logged in pieces of at most 4000 characters.</summary>
        public void LogLarge(int level, string message)
        {
            const int piece = 4000;
            for (int i = 0; i < message.Length; i += piece)
                Log(level, message.Substring(i, Math.Min(piece, message.Length - i)));
        }

        public void Error(string message) => Log(LogLev.Error, message);

        public void Warning(string message) => Log(LogLev.Warning, message);

        public void Exception(string source, Exception ex) => Exception(LogLev.Error, source, ex);

        public void Exception(LogLev level, string source, Exception ex)
        {
            Log(level, source + ": " + ex.GetType().Name + ": " + ex.Message);
            Log(LogLev.AllDebug, ex.StackTrace ?? string.Empty);
        }

        /// <summary>An exception with its stack trace, at the given level.</summary>
        public void LogException(int level, Exception ex) => LogException(level, string.Empty, ex);

        /// <summary>An exception at error level, prefixed with where it was caught.</summary>
        public void LogException(string path, Exception ex) => LogException((int)LogLev.Error, path, ex);

        public void LogException(int level, string message, Exception ex)
        {
            Log(level, (message == string.Empty ? string.Empty : message + ": ") + ex.GetType().FullName + ": " + ex.Message);
            Log(level, ex.StackTrace ?? string.Empty);
        }
    }
}
