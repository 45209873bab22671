using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Serves settings by type: a type with an entry in the reader or writer table is handled here,
    /// and any other type is passed to the crosscutting provider held in _otherSettings.
    /// </summary>
    public class DefaultConfigurationProvider : IConfigurationProvider
    {

        /// <summary>
        /// The lookup uses the exact type of T, so a base or derived class of a handled settings
        /// type finds no entry and is delegated.
        /// </summary>
        public T GetConfiguration<T>() where T : class
        {
            object result = null;
            if (_settingReaders.TryGetValue(typeof(T), out var reader))
                result = reader();
            else
                // The other settings (Azure blob, files, gateway, e-mail, key management) are
                // read by the provider of the same name that the crosscutting part holds.
                return _otherSettings.GetConfiguration<T>();
            // Each reader returns an instance of its keyed type or null, so the cast gives that
            // object or null; a null from a reader is returned as is and does not fall back to the
            // delegate.
            return result as T;
        }
        
        public void SetConfiguration<T>(T newConfiguration) where T: class
        {
            // A type with a writer is never forwarded, so setting DebugLogSettings reaches
            // WriteDebugLogSettings and throws instead of being stored by the crosscutting
            // provider.
            if (_settingWriters.TryGetValue(typeof(T), out var writer)) 
                writer(newConfiguration);
            else
                _otherSettings.SetConfiguration(newConfiguration);
        }

        private static DebugLogSettings ReadDebugLogSettings()
        {
            // Values are read fresh on every call; DebugLevel defaults to 10 and
            // FlushIntervalSeconds to 60. FlushOnWrite is stored as an int whose default is
            // Convert.ToInt32(false), which is 0, and any nonzero value reads back as true.
            var settings = new DebugLogSettings
            {
                NodeId = SystemSettings.NodeID,
                LogFileDirectory = SystemSettings.LogsBaseDir,
                LogFileExtension = "log",
                OldLogFileExtension = "ol",
                DebugLevel = RegUtility.GetSILRegIntValue("SNICOMLog", "Debug", 10),
                MaxLogFileSizeBytes = Convert.ToInt64(RegUtility.GetSILRegValueDef("SNICOMLog", "MaxLogFileSize", "10485760")),
                MaxOldLogFiles = 4,
                FlushOnWrite = Convert.ToBoolean(RegUtility.GetSILRegIntValue("SNICOMLog", "FlushOnWrite", Convert.ToInt32(false))),
                FlushIntervalSeconds = RegUtility.GetSILRegIntValue("SNICOMLog", "FlushIntervalSeconds", 60),
            };
            return settings;
        }

        private static WebfarmSettings ReadWebfarmSettings()
        {
            return new WebfarmSettings { NodeId = SystemSettings.NodeID };
        }

        private static DatabaseSettings ReadDatabaseSettings()
        {
            SILDictionary<string, string> db = SystemSettings.DatabaseSettings();
            // A missing database section yields null for the whole settings object, not an object
            // with empty fields.
            if (db == null)
                return null;
            // RetryCount and RetryPauseMilliseconds fall back to 0 when the stored text is not an
            // integer; for example, "abc" gives 0.
            return new DatabaseSettings
            {
                Engine = db["Engine"],
                Server = db["Server"],
                Database = db["Database"],
                User = db["User"],
                Password = db["Password"],
                PrimaryPooledConnectionStringTemplate = db["OptionA"],
                SecondaryPooledConnectionStringTemplate = db["OptionB"],
                TertiaryPooledConnectionStringTemplate = db["OptionC"],
                ReadOnlyPooledConnectionStringTemplate = db["OptionRO"],
                NonPooledConnectionStringTemplate = db["OptionN"],
                Dialect = db["Dialect"],
                RetryCount = int.TryParse(db["RetryCount"], out int retryCount) ? retryCount : 0,
                RetryPauseMilliseconds = int.TryParse(db["RetryPause"], out int retryPause) ? retryPause : 0,
            };
        }

        /// <summary>
        /// Shared by all instances and receives every Get and Set for types absent from the two
        /// tables below.
        /// </summary>
        private static readonly IConfigurationProvider _otherSettings =
            new Crosscutting.ConfigurationProvider.DefaultConfigurationProvider();

        private static void WriteDebugLogSettings(object newSettings)
        {
            throw new NotSupportedException();
        }

        private static readonly Dictionary<Type, Func<object>> _settingReaders =
            new Dictionary<Type, Func<object>> {
                [typeof(DebugLogSettings)] = ReadDebugLogSettings,
                [typeof(WebfarmSettings)] = ReadWebfarmSettings,
                [typeof(DatabaseSettings)] = ReadDatabaseSettings,
            };
        /// <summary>
        /// Only DebugLogSettings has a writer, so a Set for WebfarmSettings or DatabaseSettings
        /// goes to _otherSettings even though their reads are handled here.
        /// </summary>
        private static readonly Dictionary<Type, Action<object>> _settingWriters =
            new Dictionary<Type, Action<object>> {
                [typeof(DebugLogSettings)] = WriteDebugLogSettings
            };

    }
}
