using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core
{
    public class DefaultConfigurationProvider : IConfigurationProvider
    {

        public T GetConfiguration<T>() where T : class
        {
            object result = null;
            // Lookup is by the exact requested type, so asking for a base class or interface of
            // DebugLogSettings finds no reader and returns null.
            if (_settingReaders.TryGetValue(typeof(T), out var reader))
                result = reader();
            // An unregistered type yields null rather than an exception; callers must check for
            // it.
            return result as T;
        }
        
        public void SetConfiguration<T>(T newConfiguration) where T: class
        {
            // Types without a writer are silently ignored, while DebugLogSettings reaches a writer
            // that throws NotSupportedException.
            if (_settingWriters.TryGetValue(typeof(T), out var writer)) 
                writer(newConfiguration);
        }

        private static DebugLogSettings ReadDebugLogSettings()
        {
            var settings = new DebugLogSettings
            {
                NodeId = SystemSettings.NodeID,
                LogFileDirectory = SystemSettings.LogsBaseDir,
                LogFileExtension = "log",
                OldLogFileExtension = "ol",
                DebugLevel = RegUtility.GetSILRegIntValue("SNICOMLog", "Debug", 10),
                MaxLogFileSizeBytes = Convert.ToInt64(RegUtility.GetSILRegValueDef("SNICOMLog", "MaxLogFileSize", "10485760")),
                MaxOldLogFiles = 4,
            };
            return settings;
        }

        private static void WriteDebugLogSettings(object newSettings)
        {
            throw new NotSupportedException();
        }

        private static readonly Dictionary<Type, Func<object>> _settingReaders =
            new Dictionary<Type, Func<object>> {
                [typeof(DebugLogSettings)] = ReadDebugLogSettings
            };
        private static readonly Dictionary<Type, Action<object>> _settingWriters =
            new Dictionary<Type, Action<object>> {
                [typeof(DebugLogSettings)] = WriteDebugLogSettings
            };

    }
}
