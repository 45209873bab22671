using System;
using System.Collections.Generic;
using Microsoft.Win32;
using ValvoVex.DMZ.Application.Contracts.Infrastructure;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Reads and writes the SIL registry settings like RegUtility, and records every change in the
    /// registryaudit table through the given connection (as RegUtility does through the primary
    /// connection), so that the other web farm nodes pick the change up.
    /// </summary>
    public class AuditingRegistryService : IRegistryService
    {
        private const string AuditKeyPrefix = @"Standard Networks\siLock\";

        private readonly ILogger _logger;
        private readonly IDataConnection _dataConnection;
        private readonly WebfarmSettings _webfarmSettings;
        private readonly RegUtilityServiceWrapper _reader = new RegUtilityServiceWrapper();

        public AuditingRegistryService(ILogger logger, IDataConnection dataConnection, WebfarmSettings webfarmSettings)
        {
            _logger = logger;
            _dataConnection = dataConnection;
            _webfarmSettings = webfarmSettings;
        }

        public IEnumerable<string> ListValvovexRegistrySubkeys(string subkey)
        {
            return _reader.ListValvovexRegistrySubkeys(subkey);
        }

        public T GetValvovexRegistryValue<T>(string name, T defaultValue = default(T))
        {
            return _reader.GetValvovexRegistryValue(name, defaultValue);
        }

        public T GetValvovexRegistrySubkeyValue<T>(string subkey, string name, T defaultValue = default(T))
        {
            return _reader.GetValvovexRegistrySubkeyValue(subkey, name, defaultValue);
        }

        public void SetValvovexRegistryValue(string name, object value, RegistryValueKind kind)
        {
            SetValvovexRegistrySubkeyValue(string.Empty, name, value, kind);
        }

        /// <summary>
        /// Writes and audits the value only when its text differs from what is stored.
        /// </summary>
        public void SetValvovexRegistrySubkeyValue(string subkey, string name, object value, RegistryValueKind kind)
        {
            string text = value.ToString();
            using (RegistryKey key = RegUtility.OpenSILSubKey(subkey, true))
            {
                object original = key.GetValue(name, null);
                if (original != null && original.ToString() == text)
                    return;
                key.SetValue(name, text, kind);
            }
            Audit(subkey, name, text, kind.ToString(), "STORE");
        }

        public void DeleteValvovexRegistryValue(string name)
        {
            DeleteValvovexRegistrySubkeyValue(string.Empty, name);
        }

        public void DeleteValvovexRegistrySubkeyValue(string subkey, string name)
        {
            using (RegistryKey key = RegUtility.OpenSILSubKey(subkey, true))
                key.DeleteValue(name, false);
            Audit(subkey, name, string.Empty, string.Empty, "DELETE");
        }

        public void DeleteValvovexRegistrySubkey(string subkey)
        {
            using (RegistryKey root = RegUtility.OpenSILRoot(true))
                root.DeleteSubKeyTree(subkey);
            Audit(subkey, string.Empty, string.Empty, string.Empty, "DELETE");
        }

        private void Audit(string subkey, string name, string value, string kind, string operation)
        {
            if (!subkey.StartsWith(AuditKeyPrefix))
                subkey = AuditKeyPrefix + subkey;
            var parameters = new Dictionary<string, object>
            {
                { _dataConnection.FormatParameterName("KeyName"), subkey },
                { _dataConnection.FormatParameterName("PairName"), name },
                { _dataConnection.FormatParameterName("PairValue"), value },
                { _dataConnection.FormatParameterName("PairKind"), kind },
                { _dataConnection.FormatParameterName("AuditOperation"), operation },
                { _dataConnection.FormatParameterName("NodeID"), _webfarmSettings?.NodeId ?? 0 },
            };
            string sql = "INSERT INTO registryaudit (KeyName,PairName,PairValue,PairKind,AuditOperation,Stamp,NodeID) VALUES (" +
                _dataConnection.FormatParameterName("KeyName") + "," + _dataConnection.FormatParameterName("PairName") + "," +
                _dataConnection.FormatParameterName("PairValue") + "," + _dataConnection.FormatParameterName("PairKind") + "," +
                _dataConnection.FormatParameterName("AuditOperation") + ",CURRENT_TIMESTAMP," + _dataConnection.FormatParameterName("NodeID") + ")";
            if (!_dataConnection.ExecuteQuery(sql, parameters, out string error))
                _logger?.LogMessage(LogLev.Warning, "AuditingRegistryService: could not record the change, this could result in configuration sync issues: " +
                    operation + " " + subkey + " - " + name + " = " + kind + " (" + value + "): " + error);
        }
    }
}
