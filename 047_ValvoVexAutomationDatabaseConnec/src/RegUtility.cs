/*
 * Helpers for locating an ODBC data source's registry key under the local machine hive.
 */
using System;
using Microsoft.Win32;

namespace ValvoVex.Automation.DatabaseConnectionProvider
{
    public static class RegUtility
    {
        public static string StripMachine(string key)
        {
            // 19 is the length of "HKEY_LOCAL_MACHINE" plus the separator after it.
            if (key.StartsWith("HKEY_LOCAL_MACHINE"))
                key = key.Substring(19);
            return key;
        }

        public static RegistryKey OpenODBCRoot(string dsn)
        {
            // Returns null when no such DSN key exists.
            return Registry.LocalMachine.OpenSubKey(StripMachine("SOFTWARE\\ODBC\\ODBC.INI\\" + dsn));
        }
    }
}
