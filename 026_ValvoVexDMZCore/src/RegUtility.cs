/*
 * Reads, writes and deletes values under HKEY_LOCAL_MACHINE, mostly below the root key named by
 * Constants.SIL_REG_ROOT. Paths are built by StripMachine, which removes the hive prefix, and a
 * subkey is then appended directly. The Def readers, GetSILRegIntValue and the Has and List
 * methods turn failures into a default, false or an empty list, while GetSILRegValue and
 * OpenSILRoot throw. Writes and deletes under the root are followed by an audit row in a database
 * table, and RegUtilityServiceWrapper exposes these calls through a registry-service interface
 * with typed conversion.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Microsoft.Win32;

using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    public static class RegUtility
    {
        /// <summary>
        /// Returns defvalue when the key is missing or lacks the value; the stored value must be a
        /// DWORD, because the (int) cast throws for other types.
        /// </summary>
        public static int GetOSIntRegValueDef(string keyname, string valname, int defvalue)
        {
            int retval = defvalue;
            using (RegistryKey rkey = Registry.LocalMachine.OpenSubKey(keyname))
            {
                if (rkey != null)
                {
                    retval = (int)rkey.GetValue(valname, defvalue);
                }
            }
            return retval;
        }

        public static void SetOSIntRegValue(string keyname, string valname, int newvalue)
        {
            // CreateSubKey opens the key or creates it along with any missing parents before the
            // DWORD is written.
            Registry.LocalMachine.CreateSubKey(keyname).SetValue(valname, newvalue, RegistryValueKind.DWord);
        }

        public static bool OSRegValueExists(string keyname, string valname)
        {
            using (RegistryKey rkey = Registry.LocalMachine.OpenSubKey(keyname))
            {
                // False both when the key is missing and when the value is missing.
                return (rkey!=null&&rkey.GetValue(valname)!=null);
            }
        }

        /// <summary>
        /// Removes HKEY_LOCAL_MACHINE and the one character after it, so
        /// HKEY_LOCAL_MACHINE\SOFTWARE\X becomes SOFTWARE\X, the relative form
        /// Registry.LocalMachine.OpenSubKey takes; other strings pass through unchanged.
        /// </summary>
        public static string StripMachine(string key)
        {
            if (key.StartsWith("HKEY_LOCAL_MACHINE"))
            {
                key = key.Substring("HKEY_LOCAL_MACHINE".Length + 1);
            }
            return key;
        }

        public static RegistryKey OpenSILRoot()
        {
            return OpenSILRoot(false);
        }

        /// <summary>
        /// Probes writability by writing, flushing and deleting a test value; any exception gives
        /// false.
        /// </summary>
        public static bool TestKeyWritable(RegistryKey rkey)
        {
            try
            {
                rkey.SetValue("testwrite","abc");
                rkey.Flush();
                rkey.DeleteValue("testwrite");
                rkey.Flush();
                return true;
            }
            catch
            {}
            return false;
        }

        /// <summary>
        /// A missing key, denied access and a failed probe all end in the catch and give false; the
        /// key is only opened, never created.
        /// </summary>
        public static bool HasSILRoot(bool writeable)
        {
            try
            {
                using (RegistryKey rkey = Registry.LocalMachine.OpenSubKey(RegUtility.StripMachine(Constants.SIL_REG_ROOT), writeable))
                {
                    if (rkey == null)
                    {
                        throw new ApplicationException("Missing root registry settings.");
                    }
                    if(writeable&&!TestKeyWritable(rkey))
                    {
                        throw new ApplicationException("Registry not writable");
                    }
                }
                return true;
            }
            catch
            {}
            return false;
        }

        public static bool HasSILSubKey(string subkey, bool writeable)
        {
            try
            {
                // The subkey is appended with no separator added, so the separator must come from
                // the root constant or the subkey.
                using (RegistryKey rkey = Registry.LocalMachine.OpenSubKey(RegUtility.StripMachine(Constants.SIL_REG_ROOT) + subkey, writeable))
                {
                    if (rkey == null)
                    {
                        throw new ApplicationException("Missing root registry settings.");
                    }
                    if (writeable && !TestKeyWritable(rkey))
                    {
                        throw new ApplicationException("Registry not writable");
                    }
                }
                return true;
            }
            catch
            {}
            return false;
        }

        /// <summary>
        /// A missing subkey makes OpenSILSubKey return null, and the exception that follows turns
        /// into an empty sequence.
        /// </summary>
        public static IEnumerable<string> ListSilSubkeys(string subkey)
        {
            try
            {
                var sk = OpenSILSubKey(subkey);
                return sk.GetSubKeyNames();
            }
            catch
            {}
            return Enumerable.Empty<string>();
        }

        /// <summary>
        /// Unlike OpenSILSubKey, this throws when the root is absent, so callers never receive
        /// null; the caller must dispose the returned key.
        /// </summary>
        public static RegistryKey OpenSILRoot(bool writeable)
        {
            RegistryKey rkey = Registry.LocalMachine.OpenSubKey(RegUtility.StripMachine(Constants.SIL_REG_ROOT), writeable);
            if (rkey == null)
            {
                throw new ApplicationException("Missing root registry settings.");
            }
            return rkey;
        }

        public static RegistryKey OpenSILSubKey(string subkey)
        {
            return OpenSILSubKey(subkey, false);
        }

        public static RegistryKey OpenSILSubKey(string subkey, bool writeable)
        {
            // A writable request uses CreateSubKey and so creates the subkey if absent; a
            // read-only request returns null when it is absent.
            return writeable?Registry.LocalMachine.CreateSubKey(RegUtility.StripMachine(Constants.SIL_REG_ROOT) + subkey):
                Registry.LocalMachine.OpenSubKey(RegUtility.StripMachine(Constants.SIL_REG_ROOT) + subkey);
        }

        public static RegistryKey OpenODBCRoot(string dsn)
        {
            // Opens a DSN entry under the ODBC.INI key; StripMachine leaves this already relative
            // path unchanged, and null comes back when the DSN has no entry.
            return Registry.LocalMachine.OpenSubKey(RegUtility.StripMachine(@"SOFTWARE\ODBC\ODBC.INI\" + dsn));
        }

        /// <summary>
        /// Opens read-only, so nothing is created; a missing subkey gives null and therefore false.
        /// </summary>
        public static bool SILRegValueExists(string subkey, string key)
        {
            using (var rkey = OpenSILSubKey(subkey))
            {
                return (rkey != null && rkey.GetValue(key) != null);
            }
        }

        /// <summary>
        /// OpenSILRoot throws when the root is missing, so this throws in that case instead of
        /// returning false.
        /// </summary>
        public static bool SILRegValueExists(string key)
        {
            using (RegistryKey rkey = OpenSILRoot())
            {
                return (rkey != null && rkey.GetValue(key) != null);
            }
        }

        public static object GetSILRootRegValue(string regValue)
        {
            object retval = null;
            using (RegistryKey rkey = OpenSILRoot(false))
            {
                retval = rkey.GetValue(regValue);
            }
            return retval;
        }

        public static string GetSILRegValue(string subkey, string key)
        {
            using (var rkey = OpenSILSubKey(subkey))
            {
                if (rkey != null)
                {
                    // A missing value makes GetValue return null and the ToString call throw; a
                    // missing subkey leads to the ArgumentException below.
                    return rkey.GetValue(key).ToString();
                }
            }
            throw new ArgumentException(string.Format("Key {0} does not appear to exist", key));
        }

        public static string GetSILRegValue(string key)
        {
            using (RegistryKey rkey = OpenSILRoot())
            {
                if (rkey != null)
                {
                    return rkey.GetValue(key).ToString();
                }
            }
            throw new ArgumentException(string.Format("Key {0} does not appear to exist",key));
        }

        public static string GetSILRegValueDef(string key)
        {
            return GetSILRegValueDef(key, String.Empty);
        }

        /// <summary>
        /// Any failure, whether a missing root or a missing value, returns def.
        /// </summary>
        public static string GetSILRegValueDef(string key, string def)
        {
            try
            {
                using (RegistryKey rkey = OpenSILRoot())
                {
                    if (rkey != null)
                    {
                        return rkey.GetValue(key).ToString();
                    }
                }
            }
            catch {}
            return def;
        }

        public static string GetSILRegValueDef(string subkey, string key, string def)
        {
            try
            {
                using (var rkey = OpenSILSubKey(subkey))
                {
                    if (rkey != null)
                    {
                        return rkey.GetValue(key).ToString();
                    }
                }
            }
            catch { }
            return def;
        }

        /// <summary>
        /// Also returns def when the stored text is not a valid int, such as "abc"; a stored "42"
        /// gives 42.
        /// </summary>
        public static int GetSILRegIntValue(string key, int def)
        {
            try
            {
                using (RegistryKey rkey = OpenSILRoot())
                {
                    if (rkey != null)
                    {
                        return Convert.ToInt32(rkey.GetValue(key).ToString());
                    }
                }
            }
            catch { }
            return def;
        }

        public static int GetSILRegIntValue(string subkey, string key, int def)
        {
            try
            {
                using (var rkey = OpenSILSubKey(subkey))
                {
                    if (rkey != null)
                    {
                        return Convert.ToInt32(rkey.GetValue(key).ToString());
                    }
                }
            }
            catch { }
            return def;
        }

        public static void SetSILRegValue(string key, string val)
        {
            SetSILRegValue(String.Empty, key, val);
        }

        public static void SetSILRegValue(string key, string val, RegistryValueKind kind)
        {
            SetSILRegValue(String.Empty, key, val, kind);
        }

        public static void SetSILRegValue(string subkey, string key, string val)
        {
            SetSILRegValue(subkey, key, val, RegistryValueKind.String);
        }

        public static void SetSILRegValue(string subkey, string key, string val, RegistryValueKind kind)
        {
            using (var rkey = OpenSILSubKey(subkey,true))
            {
                // A missing value compares as null, so any non-null val is written and audited.
                var origval = rkey.GetValue(key, null);
                var strval = origval == null ? null : origval.ToString();
                if(strval != val)
                {
                    // only store this registry item if the value has changed
                    rkey.SetValue(key, val, kind);  // set it even if we can't audit
                    // The kind is recorded as its enum name, such as String or DWord.
                    AuditSetSILReg(subkey,key,val,kind);
                }
            }
        }

        public static void AuditSetSILReg(string subkey, string key, string val, RegistryValueKind kind)
        {
            AuditSILReg(subkey, key, val, kind.ToString(), "STORE");
        }

        public static void AuditDeleteSILReg(string subkey, string key, string val)
        {
            AuditSILReg(subkey, key, val, string.Empty, "DELETE");
        }

        /// <summary>
        /// Records a value already present as a STORE with its current kind; nothing is recorded if
        /// the subkey or value is missing.
        /// </summary>
        public static void AuditExistingSILReg(string subkey, string key)
        {
            using (var rkey = OpenSILSubKey(subkey))
            {
                if (rkey != null)
                {
                    var origval = rkey.GetValue(key);
                    if (origval != null)
                    {
                        AuditSetSILReg(subkey, key, origval.ToString(), rkey.GetValueKind(key));
                    }
                }
            }
        }

        /// <summary>
        /// Without an open primary connection it logs at AllDebug and records nothing. The subkey
        /// is stored with a fixed parent path prefixed unless already present, all text is escaped
        /// before going into the quoted INSERT, and a failed insert is only logged.
        /// </summary>
        private static void AuditSILReg(string subkey, string key, string val, string kind, string op)
        {
            var dbConn = DbConn.PrimaryConn;
            if (dbConn == null || !dbConn.IsOpen)
            {
                LogUtility.Log(LogLev.AllDebug, "methodName: DB connection is null or closed");
                return;
            }
            if (!subkey.StartsWith(@"Standard Networks\siLock\"))
            {
                subkey = @"Standard Networks\siLock\" + subkey;
            }
            subkey = dbConn.EscapeValue(subkey);
            key = dbConn.EscapeValue(key);
            val = dbConn.EscapeValue(val);
            kind = dbConn.EscapeValue(kind);
            op = dbConn.EscapeValue(op);
            var nodeid = SystemSettings.NodeID.ToString();
            string auditSql = "INSERT INTO registryaudit "+
                    "(KeyName,PairName,PairValue,PairKind,AuditOperation,Stamp,NodeID) "+
                    "VALUES ('"+subkey+"','"+key+"','"+val+"','"+kind+"','"+op+"',CURRENT_TIMESTAMP,"+nodeid+")";
            if (!dbConn.DoExec(auditSql, null))
            {
                LogUtility.Log(LogLev.Warning, "methodName: could not write to the database, this could result in configuration sync issues: " + op + " " + subkey + " - " + key + " = " + kind + " (" + val + ")");
                return;
            }
        }

        /// <summary>
        /// Deletes the whole subtree below the root, then records a DELETE with empty key and
        /// value; the audit row is written only if the deletion returns without throwing.
        /// </summary>
        public static void DeleteSILRegKey(string subkey)
        {
            using (var rkey = OpenSILRoot(true))
            {
                rkey.DeleteSubKeyTree(subkey);
            }
            AuditDeleteSILReg(subkey, String.Empty, String.Empty);
        }

        public static void DeleteSILRegKeyPair(string key)
        {
            DeleteSILRegKeyPair(String.Empty, key);
        }

        /// <summary>
        /// Opening for write creates the subkey if missing, and DeleteValue with false does not
        /// throw for an absent value, so a DELETE row is recorded either way.
        /// </summary>
        public static void DeleteSILRegKeyPair(string subkey, string key)
        {
            using (var rkey = OpenSILSubKey(subkey, true))
            {
                rkey.DeleteValue(key, false);
            }
            AuditDeleteSILReg(subkey, key, String.Empty);
        }

    }

    /// <summary>
    /// Adapts RegUtility to the registry-service interface; reads go through the default-returning
    /// methods, so lookup failures yield defaultValue.
    /// </summary>
    public class RegUtilityServiceWrapper : Application.Contracts.Infrastructure.IRegistryService
    {
        public IEnumerable<string> ListValvovexRegistrySubkeys(string subkey)
        {
            return RegUtility.ListSilSubkeys(subkey);
        }

        public T GetValvovexRegistryValue<T>(string name, T defaultValue = default(T))
        {
            // The default travels as text and the result is converted back with
            // Convert.ChangeType, so for T int and default 5 a missing value gives "5" and then 5.
            var value = RegUtility.GetSILRegValueDef(name, defaultValue?.ToString());
            return (T)Convert.ChangeType(value, typeof(T));
        }

        public T GetValvovexRegistrySubkeyValue<T>(string subkey, string name, T defaultValue = default(T))
        {
            var value = RegUtility.GetSILRegValueDef(subkey, name, defaultValue?.ToString());
            return (T)Convert.ChangeType(value, typeof(T));
        }

        public void SetValvovexRegistryValue(string name, object value, RegistryValueKind kind)
        {
            // The value is stored as its ToString text with the given kind, so it passes through
            // SetSILRegValue's compare, write and audit steps.
            RegUtility.SetSILRegValue(name, value.ToString(), kind);
        }

        public void SetValvovexRegistrySubkeyValue(string subkey, string name, object value, RegistryValueKind kind)
        {
            RegUtility.SetSILRegValue(subkey, name, value.ToString(), kind);
        }

        public void DeleteValvovexRegistryValue(string name)
        {
            RegUtility.DeleteSILRegKeyPair(name);
        }

        public void DeleteValvovexRegistrySubkeyValue(string subkey, string name)
        {
            RegUtility.DeleteSILRegKeyPair(subkey, name);
        }

        public void DeleteValvovexRegistrySubkey(string subkey)
        {
            RegUtility.DeleteSILRegKey(subkey);
        }
    }
}
