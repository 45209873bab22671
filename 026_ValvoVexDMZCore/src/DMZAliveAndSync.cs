/*
 * Keeps a DMZ node's registry settings, web customization files and machine certificates in step
 * with audit rows held in a shared database, and also offers one-shot node setup operations.
 * Refresh is the timer-driven worker: it reads the last applied registry, file and certificate
 * audit IDs from the Farm subkey, sends them with the node ID to the ips_AliveSync procedure,
 * applies the three result sets in that order, writes the advanced IDs back and may retune its own
 * timer. StoreMySettings works the other way, clearing the audit tables and re-recording this
 * machine's registry tree, custom files and selected root certificates as fresh audit rows. The
 * remaining static methods allocate, register and check node IDs or set the MySQL server value,
 * each opening its own database connection, while one static lock stops Refresh passes from
 * overlapping.
 */
using System;

using System.Collections.Generic;

using System.Security.Cryptography.X509Certificates;
using System.Data;
using System.IO;
using SNICOMSECLib;
using System.Text;
using System.Web;
using System.Threading;

using System.Web.Configuration;
using System.Web.Management;
using Microsoft.Win32;

namespace ValvoVex.DMZ.Core
{
    public class DMZAliveAndSync
    {
        /// <summary>
        /// Static, so one lock is shared by every Refresh call in the process; Refresh takes it
        /// with TryEnter, so a tick that arrives while a pass is still running returns at once
        /// instead of queueing behind it.
        /// </summary>
        private static Object g_LockObj = new Object();
        /// <summary>
        /// Registry prefix that every synced KeyName must start with; it is exactly 25 characters
        /// long, which is why Refresh tests KeyName.Length &gt; 25 to tell a value on the root key
        /// from one on a subkey.
        /// </summary>
        const string siLockRegistryKeyName = @"Standard Networks\siLock\";

        // a wrapper class for other parameters
        public class State
        {
            /// <summary>
            /// Used by Refresh to reach Application["AliveTimer"] when the polling interval
            /// changes, so it must be set whenever a State is passed in and AliveTimer differs from
            /// Interval.
            /// </summary>
            public HttpContext Context = null;
            /// <summary>
            /// Interval in milliseconds that the timer is believed to run at; Refresh compares it
            /// with the AliveTimer registry value (default 300000), so with no registry value the
            /// first pass moves the timer from 5000 to 300000.
            /// </summary>
            public int Interval = 5000;
        }

        // converts a numeric identifier to a form that is safe to embed in SQL text
        private static long SqlNumber(string value)
        {
            // TryParse leaves number at 0 on failure, so "12abc", "" or an out-of-range value all
            // become 0; the long result can only format as digits with an optional minus sign when
            // it is placed in SQL text.
            long number;
            long.TryParse(value, out number);
            return number;
        }

        // returns true if the given path resolves to a location below the given base folder
        private static bool IsUnderFolder(string path, string baseDir)
        {
            try
            {
                // The base is normalized to end in exactly one separator so that a base of C:\web
                // matches C:\web\a.txt but not C:\webold\a.txt; a null or empty base falls back to
                // the current directory.
                string fullBase = Path.GetFullPath(string.IsNullOrEmpty(baseDir) ? "." : baseDir)
                    .TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                // GetFullPath collapses ".." segments before the prefix test, so a FilePath like
                // ..\..\x resolves outside the base and fails; a path that resolves to the base
                // folder itself, without a trailing separator, also fails the test.
                string fullPath = Path.GetFullPath(path);
                return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                // Any exception from GetFullPath, such as illegal characters or a null path, is
                // treated as not being under the folder, so the caller skips the operation.
                return false;
            }
        }

        // returns true if the registry entry sought is on our allowed list
        // the checks here should mirror the checks in the SP
        static private bool ShouldReplicateReg(string SubKey, string PairName)
        {
            // An empty SubKey means the value sits directly on the siLock key; only the listed
            // root values are refused, so any other root value name, including SSLCipherSuites and
            // SSLVersions, passes through.
            if (SubKey.Length == 0)
            {
                // this IS the siLock key, SubKey will be empty - the caller should have prepended siLockRegistryKeyName to the SubKey field, for the checks below
                // these are list of the things we never replicate, given the Standard Networks\siLock\ prefix
                if (PairName == "DSN") return false;
                // Each name comparison is exact and case-sensitive, so a PairName of "dsn" would
                // not match "DSN" and would be replicated.
                if (PairName == "FilesBaseDir") return false;               // Standard Networks\siLock\ Branch keys
                if (PairName == "ISAPIDir") return false;
                if (PairName == "MySQLDir") return false;
                if (PairName == "NonWebBaseDir") return false;
                if (PairName == "URLHuman") return false;
                if (PairName == "URLMachine") return false;
                if (PairName == "URLMachine2") return false;
                if (PairName == "Update") return false;
                if (PairName == "WebBaseDir") return false;
            }
            else
            {
                // anything rooted in Standard Networks\siLock\ is candidate after here
                if (SubKey.StartsWith("I18N")) return false;                // Standard Networks\siLock\I18n\*
                if (SubKey.StartsWith("Resil")) return false;               // Standard Networks\siLock\Resilience\*
                if (SubKey.StartsWith("Farm")) return false;                // Standard Networks\siLock\Farm\*
                if (SubKey.StartsWith("Gateway")) return false;             // Standard Networks\siLock\Gateway\*
                // For these subkeys only the listed value names are refused and every other value
                // under them replicates; for example SubKey "SSHServer\" with PairName
                // "AltBindings" returns false, but "SSHServer\" with "Port" falls through to true.
                if (SubKey.StartsWith("siLockFTPServer"))                   // Standard Networks\siLock\siLockFTPServer\*
                {
                    if (PairName == "CertIssuer") return false;
                    if (PairName == "CertSerial") return false;
                    if (PairName == "MoreCerts") return false;
                    if (PairName == "MsgLogFilename") return false;
                    if (PairName == "StoreLocation") return false;
                    if (PairName == "StoreName") return false;
                    if (PairName == "NATMappings") return false;
                    if (PairName == "NonSecureIPs") return false;
                    if (PairName == "RestrictedBindIP") return false;
                }
                else if (SubKey.StartsWith("SNICOMLog"))                   // Standard Networks\siLock\SNICOMLog\*
                {
                    if (PairName == "LogFile") return false;
                }
                else if (SubKey.StartsWith("SSHServer"))                   // Standard Networks\siLock\SSHServer\*
                {
                    if (PairName == "MsgLogFilename") return false;
                    if (PairName == "AltBindings") return false;
                    if (PairName == "RestrictedBindIP") return false;
                }
            }

            // Default is to allow, so any subkey or value not matched above is replicated.
            return true;
        }

        /// <summary>
        /// Applies a synced SSLCipherSuites registry value to the live machine; it is reached only
        /// through HandleSpecialRegistryChange after the value has already been written to the
        /// registry.
        /// </summary>
        private static void HandleSSLCipherSuitesChange(string SSLCipherSuites)
        {
            // A value whose first character is "u" is taken as the default setting, and the live
            // cipher list is left untouched; an empty string takes the else branch instead.
            if (SSLCipherSuites.StartsWith("u")) // default value, so "skip" this step.
            {
                LogUtility.Log(LogLev.SomeDebug, "SSLCipherSuites contains only default settings, so the live cipher suites will not be changed.");
            }
            else
            {
                // The registry text is parsed into an ordered list of suites, each with an
                // EnabledStatus flag; only entries flagged exactly "y" make it into the live
                // setting.
                List<CipherSuiteInfo> RegistrySpecifiedSetting = CipherSuiteInfo.ParseRegistryCipherSuites(SSLCipherSuites);
                string FinalSetting = "";

                // build the final settings string, which consists of all enabled suites in the order found in the registry value
                foreach (CipherSuiteInfo Suite in RegistrySpecifiedSetting)
                {
                    // For example parsed suites A(y), B(n), C(y) build FinalSetting "A,C": the
                    // comma is added only once something is already in the string, so there is no
                    // leading or trailing comma.
                    if ("y" == Suite.EnabledStatus)
                    {
                        if (FinalSetting.Length > 0)
                            FinalSetting += ",";
                        FinalSetting += Suite.SuiteName;
                    }
                }

                // call the API to set those values on the live machine.

                ISNICOMSecAPI SecapiObj = new SNICOMSecAPIClass();
                // A return of 0 is treated as success; any other code is logged as an error and
                // not retried, even though the registry already holds the new value.
                int ret = SecapiObj.BCryptSetSSLCipherSuites(FinalSetting);
                if (0 == ret)
                {
                    LogUtility.Log(LogLev.SomeDebug, "Set new SSL ciphers on live system to: " + FinalSetting);
                }
                else
                {
                    LogUtility.Log(LogLev.Error, "Error " + ret + " setting new SSL ciphers on live system to: " + FinalSetting);
                }
            }
        } // end HandleSSLCipherSuitesChange

        /// <summary>
        /// Unlike the cipher handler this has no default-value shortcut: every parsed entry is
        /// saved as an enabled or disabled SSL version setting, and the change only takes effect
        /// after a reboot, as the final log line records.
        /// </summary>
        private static void HandleSSLVersionsChange(string SSLVersions)
        {
            List<CipherSuiteInfo> RegistrySpecifiedSetting = CipherSuiteInfo.ParseRegistryCipherSuites(SSLVersions);

            foreach (CipherSuiteInfo Suite in RegistrySpecifiedSetting)
            {
                bool Enabled = ("y" == Suite.EnabledStatus);

                // An empty full name means the abbreviation is not one ConfigEditor recognizes;
                // that entry is logged and skipped while the rest of the list is still applied.
                string FullSSLVersionName = ConfigEditor.SSLVersionAbbrevToFull(Suite.SuiteName);
                if (FullSSLVersionName.Length > 0)
                {
                    ConfigEditor.SaveSSLVersionSetting(FullSSLVersionName, Enabled);
                }
                else
                {
                    LogUtility.Log(LogLev.Error, "HandleSSLVersionsChange: Ignoring attempt to change " + Suite.SuiteName);
                }
            }

            // Logged once after the loop, even when every entry was ignored.
            LogUtility.Log(LogLev.SomeDebug, "Set new SSL versions to: " + SSLVersions + "; reboot will be required.");
        }

        /// <summary>
        /// Dispatches post-write side effects for the two root-level values that need more than a
        /// registry write; values on any subkey, or with any other name, do nothing here.
        /// </summary>
        private static void HandleSpecialRegistryChange(string SubKeyName, string ValueName, string ValueValue)
        {
            // An empty SubKeyName means KeyName was exactly the siLock prefix, so only root-level
            // SSLCipherSuites and SSLVersions trigger a handler.
            if ("" == SubKeyName) // i.e., if we're in the root
            {
                if ("SSLCipherSuites" == ValueName)
                {
                    HandleSSLCipherSuitesChange(ValueValue);
                }
                else if ("SSLVersions" == ValueName)
                {
                    HandleSSLVersionsChange(ValueValue);
                }
            }
        }

        // worker method
        public static void Refresh(Object stateInfo)
        {
            // reentrance protection
            if (!Monitor.TryEnter(g_LockObj)) return;

            // Everything after the lock is inside try so the finally releases g_LockObj on every
            // path, including the early return when the database cannot be reached.
            try
            {
                // A failed connection skips the whole pass without touching the stored sync IDs,
                // so the next tick retries from the same positions.
                using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
                {
                    if (!conn.Connect2())
                    {
                        LogUtility.Log(LogLev.Error, "DMZAliveAndSync: Problem with connecting to the database, sync operation skipped");
                        return;
                    }

                    // The root is opened writable because registry values, subkeys and the Farm
                    // sync IDs are all written through it during the pass.
                    using (RegistryKey root = RegUtility.OpenSILRoot(true))
                    {
                        // CreateSubKey opens Farm, creating it if missing, so a brand-new node
                        // reads the defaults of "0" for its node ID and each sync position.
                        RegistryKey farm = root.CreateSubKey("Farm");
                        // AppNode identifies this node to the procedure; the three IDs that follow
                        // are the last audit rows already applied for registry, files and
                        // certificates, so the procedure can return only newer rows.
                        string AppNode = farm.GetValue("AppNode", "0").ToString();
                        string RegID = farm.GetValue("SyncRegID", "0").ToString();
                        string WWWID = farm.GetValue("SyncFileID", "0").ToString();
                        string CertID = farm.GetValue("SyncCertID", "0").ToString();

                        // Each value passes through SqlNumber before being placed in the call
                        // text, so a non-numeric registry value is sent as 0; for example AppNode
                        // "3" with no sync history gives the arguments 3,0,0,0.
                        string SPString = conn.BuildSPCall("ips_AliveSync", string.Format("{0},{1},{2},{3}", SqlNumber(AppNode), SqlNumber(RegID), SqlNumber(WWWID), SqlNumber(CertID)));
                        // The reader is expected to return three result sets in order: registry
                        // changes, file changes, then certificate changes; the NextResult calls
                        // below depend on that order.
                        using (IDataReader reader = conn.DoRead_DR2(SPString, null))
                        {
                            // Set when any registry value or key is actually written or deleted,
                            // so the Update counter is bumped once per pass rather than once per
                            // row.
                            bool UpdateRequired = false;
                            while (reader.Read())
                            {
                                // RegID is advanced for every row, including rows skipped by the
                                // filters, so skipped changes are not offered again; if no rows
                                // arrive it keeps the value read from Farm.
                                RegID = reader["ID"].ToString();
                                string KeyName = reader["KeyName"].ToString();                               // Standard Networks\siLock\*
                                // Rows outside the siLock branch are refused before anything else
                                // is looked at, which also guarantees the Substring below has at
                                // least 25 characters to cut.
                                if (!KeyName.StartsWith(siLockRegistryKeyName))
                                {
                                    LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Attempt to change non-ValvoVexDMZ registry key '{0}' ignored; only changes to ValvoVexDMZ branch are allowed.", KeyName);
                                    continue;
                                }
                                string PairName = reader["PairName"].ToString();                             // "Default"
                                string PairValue = reader["PairValue"].ToString();                           // true
                                string PairKind = reader["PairKind"].ToString();                             // DWord
                                string Operation = reader["AuditOperation"].ToString();                      // STORE

                                // trim the "Standard Networks\siLock\" portion off of the subkey name, which essentially relativizes the name
                                string RelativeKeyName = KeyName.Substring(siLockRegistryKeyName.Length);

                                // check the permission
                                if (ShouldReplicateReg(RelativeKeyName, PairName))
                                {
                                    // A DELETE with no PairName means remove a whole subkey tree;
                                    // a DELETE with a PairName falls through to the value-delete
                                    // branch further down.
                                    if ((Operation == "DELETE") && (PairName.Length == 0))
                                    {
                                        // delete the entire subkey tree
                                        if (RelativeKeyName.Length > 0)
                                        {
                                            try
                                            {
                                                // DeleteSubKeyTree is relative to the siLock root,
                                                // so e.g. RelativeKeyName "Custom\Old\" removes that
                                                // key and everything below it; a missing key throws
                                                // and is only logged as a warning.
                                                root.DeleteSubKeyTree(RelativeKeyName);
                                                LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Deleted key: " + RelativeKeyName);
                                                UpdateRequired = true;
                                            }
                                            catch (Exception e)
                                            {
                                                LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Failure to delete key {0} ignored (error was {1})", RelativeKeyName, e.Message);
                                            }
                                        }
                                        else
                                        {
                                            // An empty relative name would mean deleting the
                                            // siLock root itself, so this case is refused rather
                                            // than passed to DeleteSubKeyTree.
                                            LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Attempt to delete entire ValvoVexDMZ registry key ignored.");
                                        }
                                    }
                                    else if (PairName.Length > 0)
                                    {
                                        // create or obtain the nested registry structure
                                        RegistryKey dest = root;
                                        // When KeyName is exactly the 25-character prefix the
                                        // value goes on the root key; any longer name creates or
                                        // opens the nested subkey so the value can be written even
                                        // if the path does not yet exist locally.
                                        if (KeyName.Length > 25)
                                        {
                                            dest = root.CreateSubKey(RelativeKeyName);
                                        }

                                        if (Operation == "STORE")
                                        {
                                            RegistryValueKind x = RegistryValueKind.String;
                                            // PairKind is the text of a RegistryValueKind member
                                            // such as "DWord"; an unrecognized or empty kind falls
                                            // back to String with a warning.
                                            try { x = (RegistryValueKind)Enum.Parse(typeof(RegistryValueKind), PairKind); }
                                            catch { LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Unknown PairKind value '{0}', defaulting to String", PairKind); }
                                            // An existing value keeps its local kind, e.g. a local
                                            // DWord stays DWord even if the row says String;
                                            // SetValue then has to convert PairValue to that kind,
                                            // and a value that cannot be converted throws to the
                                            // outer handler, ending the pass before any sync ID is
                                            // saved.
                                            if ((dest.GetValue(PairName) != null) &&
                                                (dest.GetValueKind(PairName) != x))
                                            {
                                                LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Existing key type '{0}' overrides requested key type '{1}'", dest.GetValueKind(PairName).ToString(), x.ToString());
                                                x = dest.GetValueKind(PairName);
                                            }
                                            // Flush follows each write so the change is committed
                                            // to the hive before any special handler acts on it.
                                            dest.SetValue(PairName, PairValue, x);
                                            dest.Flush();

                                            // Runs only after a successful STORE; deleting
                                            // SSLCipherSuites or SSLVersions does not call the
                                            // special handlers.
                                            HandleSpecialRegistryChange(RelativeKeyName, PairName, PairValue);

                                            LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Set pair on {0} for {1} = {2} ({3})", RelativeKeyName, PairName, PairValue, x.ToString());
                                            UpdateRequired = true;
                                        }
                                        else if (Operation == "DELETE")
                                        {
                                            // The false argument means a missing value is not an
                                            // error, so deleting a value that was never replicated
                                            // still counts as an update.
                                            dest.DeleteValue(PairName, false);
                                            LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Deleted pair on {0} for {1}", RelativeKeyName, PairName);
                                            UpdateRequired = true;
                                        }
                                        else
                                        {
                                            LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Attempt to operate on registry with unknown op '{0}' ignored", Operation);
                                        }
                                    }
                                    else
                                    {
                                        LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: Attempt to operate on registry where a pair name was missing, but expected.");
                                    }
                                }
                                else
                                {
                                    LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Skipped operation: {0} on {1} for {2} = {3}", Operation, RelativeKeyName, PairName, PairValue);
                                }
                            }
                            // The registry position is saved before the file and certificate sets
                            // are read, so a later failure in those sets does not replay registry
                            // rows on the next pass.
                            farm.SetValue("SyncRegID", RegID);

                            // Update the UPDATE token
                            if (UpdateRequired)
                            {
                                // The root Update value is a change counter for other code to
                                // notice; for example 7 becomes 8, written back as a DWord, and a
                                // missing value reads as 0 and becomes 1.
                                int val = RegUtility.GetSILRegIntValue("", "Update", 0);
                                val++;
                                RegUtility.SetSILRegValue("", "Update", val.ToString(), RegistryValueKind.DWord);
                            }

                            // File sync happens next
                            reader.NextResult();
                            // Second result set: customization files, each copied from the sync
                            // staging folder to the same relative place under the web root.
                            while (reader.Read())
                            {
                                string FileID = reader["ID"].ToString();
                                string FilePath = reader["FilePath"].ToString();
                                string FileName = reader["FileName"].ToString();
                                string Operation = reader["AuditOperation"].ToString();

                                // Build file structure
                                string SrcFile = FileUtility.ConcatDirs(SystemSettings.SyncWWWPath, FilePath, FileName);
                                // Source and destination share the same relative FilePath and
                                // FileName, so both must resolve inside their own base folder or
                                // the row is only logged and skipped.
                                string DstFile = FileUtility.ConcatDirs(SystemSettings.WebRoot, FilePath, FileName);
                                if (!IsUnderFolder(SrcFile, SystemSettings.SyncWWWPath) || !IsUnderFolder(DstFile, SystemSettings.WebRoot))
                                {
                                    LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: skipped file operation outside of the web folders: " + Operation + " on " + SrcFile);
                                }
                                else if (Operation == "DELETE")
                                {
                                    try
                                    {
                                        // An empty FileName makes the row a directory operation,
                                        // and the whole destination folder is removed recursively.
                                        if (FileName.Length == 0)
                                        {
                                            Directory.Delete(DstFile, true);
                                        }
                                        else
                                        {
                                            File.Delete(DstFile);
                                        }
                                    }
                                    catch
                                    {
                                        LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: failed delete operation on: " + SrcFile);
                                    }
                                }
                                else if (Operation == "STORE")
                                {
                                    try
                                    {
                                        // STORE needs a file name; an empty one is logged and
                                        // skipped, and the position still advances past it.
                                        if (FileName.Length == 0)
                                        {
                                            LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: file copy operation failed, missing filename, on: " + SrcFile);
                                        }
                                        else if (!File.Exists(SrcFile))
                                        {
                                            // The staged file has not arrived yet, so the loop
                                            // stops here: break skips the WWWID update below,
                                            // which leaves SyncFileID on the previous row so this
                                            // row and all later ones are retried on the next pass.
                                            LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: file copy operation has paused, file not yet available: " + SrcFile);
                                            break;
                                        }
                                        else
                                        {
                                            // Overwrite is allowed, so a re-sent file replaces the
                                            // live copy; a failure such as a missing destination
                                            // folder is caught and only logged.
                                            File.Copy(SrcFile, DstFile, true);
                                            LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: copy operation completed: " + SrcFile);
                                        }
                                    }
                                    catch
                                    {
                                        LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: failed copy operation on: " + SrcFile);
                                    }
                                }
                                else
                                {
                                    LogUtility.Log(LogLev.Warning, "DMZAliveAndSync: skipped unknown file operation: " + Operation + " on " + SrcFile);
                                }
                                // Advanced for every processed row, including skipped and failed
                                // ones, but not for the row that caused the break above.
                                WWWID = FileID; // make sure to advance position for the next RESYNC
                            }
                            farm.SetValue("SyncFileID", WWWID);

                            // Certificate Sync happens next
                            reader.NextResult();
                            // Third result set: certificate changes, where the row's StoreName
                            // value "RootCert" selects the local machine Root store and any other
                            // value selects the intermediate CA store.
                            while (reader.Read())
                            {
                                // CertID advances before the row is handled, so a failing
                                // certificate operation is not retried on later passes.
                                CertID = reader["ID"].ToString();
                                string CertStoreName = reader["StoreName"].ToString();
                                string Thumbprint = reader["Thumbprint"].ToString();
                                string CertData = reader["CertData"].ToString();
                                string Operation = reader["AuditOperation"].ToString();

                                if (Operation == "DELETE")
                                {
                                    X509Store store = null;
                                    if (CertStoreName == "RootCert")
                                    {
                                        store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                                    }
                                    else
                                    {
                                        store = new X509Store(StoreName.CertificateAuthority, StoreLocation.LocalMachine);
                                    }
                                    // The store is opened read-only just to confirm the thumbprint
                                    // is present; the removal itself is requested through the
                                    // security API, not through this store object.
                                    store.Open(OpenFlags.ReadOnly);

                                    Boolean found = false;
                                    foreach (X509Certificate2 cert in store.Certificates)
                                    {
                                        // GetCertHashString returns the SHA-1 hash as uppercase
                                        // hex, and the comparison is exact, so the audit
                                        // thumbprint must match in that form.
                                        if (cert.GetCertHashString() == Thumbprint)
                                        {
                                            found = true;

                                            ISNICOMSecAPI secapi = new SNICOMSecAPIClass();
                                            // Builds a small text request naming the local machine
                                            // store and the SHA-1 thumbprint; the root store is
                                            // named "root" explicitly, other stores use the
                                            // X509Store name.
                                            string certData = "Location=Localmachine" + Environment.NewLine + "Store=" + (CertStoreName == "RootCert" ? "root" : store.Name) + Environment.NewLine + "SHA1Thumbprint=" + Thumbprint + Environment.NewLine;
                                            LogUtility.Log(LogLev.AllDebug, "DMZAliveAndSync: SendCertFileToStore: " + certData);
                                            // The byte count passed is the string length, which
                                            // equals the ASCII byte count for this all-ASCII text;
                                            // the ".EDL" extension marks the request as a delete.
                                            int ret = secapi.SendCertFileToStore(0, new ASCIIEncoding().GetBytes(certData), certData.Length, ".EDL");
                                            LogUtility.Log(LogLev.AllDebug, "DMZAliveAndSync: SendCertFileToStore returned=" + ret + " - " + secapi.GetError());
                                            if (ret == 0)
                                            {
                                                LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Delete cert was successful: " + Thumbprint);
                                            }
                                            else
                                            {
                                                LogUtility.Log(LogLev.Error, "DMZAliveAndSync: Delete cert was not successful: " + Thumbprint + " error: " + secapi.GetError());
                                            }
                                            // Only the first matching certificate is handled, then
                                            // the search stops.
                                            break;
                                        }
                                    }
                                    if (!found)
                                    {
                                        LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Delete skipped, Cert Thumb:" + CertData + " was not found in store");
                                    }
                                    store.Close();

                                }
                                else if (Operation == "STORE")
                                {
                                    ISNICOMSecAPI secapi = new SNICOMSecAPIClass();
                                    CertData = EncryptUtility.Decrypt(CertData, CGKI.GKIS(0L, 0L, 0L, 0L, 0L));
                                    // The decrypted certificate text is handed to the security API
                                    // as an ".ECR" request to add it to a store; a non-zero return
                                    // is logged as an error only.
                                    int ret = secapi.SendCertFileToStore(0, new ASCIIEncoding().GetBytes(CertData), CertData.Length, ".ECR");
                                    LogUtility.Log(LogLev.AllDebug, "DMZAliveAndSync: SendCertFileToStore(ECR) returned=" + ret + " - " + secapi.GetError());
                                    if (ret == 0)
                                    {
                                        LogUtility.Log(LogLev.SomeDebug, "DMZAliveAndSync: Store cert was successful: " + Thumbprint);
                                    }
                                    else
                                    {
                                        LogUtility.Log(LogLev.Error, "DMZAliveAndSync: Store cert was not successful: " + Thumbprint + " error: " + secapi.GetError());
                                    }
                                }
                            }
                            // Saved after the loop; together with the earlier two SetValue calls
                            // these three IDs are what the next pass sends to ips_AliveSync.
                            farm.SetValue("SyncCertID", CertID);
                        }
                        // Commits the Farm sync IDs and any other registry writes from this pass
                        // to the hive.
                        root.Flush();
                    }
                }

                // The actions above may have changed our polling interval
                if ((stateInfo != null) && (stateInfo is State))
                {
                    // Runs only when a State object is supplied; called without one, the timer
                    // interval is never adjusted.
                    State sta = (State)stateInfo;
                    // The interval can arrive through registry sync, so it is re-read after each
                    // pass; the timer is only changed when it differs from the recorded value, and
                    // both due time and period are set to it.
                    int interval = RegUtility.GetSILRegIntValue("AliveTimer", 300000);
                    if (interval != sta.Interval)
                    {
                        sta.Interval = interval;
                        // Assumes the application stored the System.Threading.Timer that drives
                        // this method under Application["AliveTimer"].
                        Timer AliveTimer = (Timer)sta.Context.Application["AliveTimer"];
                        AliveTimer.Change(sta.Interval, sta.Interval);
                    }
                }
            }
            catch (Exception e)
            {
                LogUtility.Log(LogLev.Error, "DMZAliveAndSync: Error in Refresh: " + e.Message);
                LogUtility.Log(LogLev.AllDebug, "DMZAliveAndSync: Exception stack trace:\r\n" + e.StackTrace);
                // After logging, the exception propagates to the caller, while the finally block
                // below still releases the lock.
                throw e;
            }
            finally
            {
                // Reached only when TryEnter succeeded, because the early return for a held lock
                // happens before the try.
                Monitor.Exit(g_LockObj);
            }
        }

        /// <summary>
        /// Holds one certificate gathered by StoreMySettings: the store label, its thumbprint and
        /// its PEM text, later passed to CertUtility.Audit.
        /// </summary>
        public class CertInfo
        {
            public string Store;
            public string Thumb;
            public string Data;
        }
        /// <summary>
        /// This walks the tree recursively, building the path with a trailing backslash. For
        /// example, "Standard Networks\siLock\" plus "Farm" gives "Standard Networks\siLock\Farm\".
        /// Every value except binary and multi-string ones is recorded here, and the replication filter is applied only on the
        /// receiving side in Refresh.
        /// </summary>
        static private void AuditMyRegistry(string subkey, RegistryKey rkey) // used only by StoreMySettings at runtime
        {
            // Binary and multi-string values are skipped because their ToString form cannot be
            // stored as one text value; every other value on this key is recorded with its kind.
            foreach (string k in rkey.GetValueNames())
            {
                RegistryValueKind kind = rkey.GetValueKind(k);
                if (kind == RegistryValueKind.Binary || kind == RegistryValueKind.MultiString)
                {
                    LogUtility.Log(LogLev.Warning, subkey + " - " + k + " skipped, value kind " + kind.ToString() + " cannot be stored as text");
                    continue;
                }
                // GetValue(k).ToString() gives the text form, e.g. a DWord of 5 becomes "5"; the
                // receiving Refresh pass turns it back into the recorded kind.
                RegUtility.AuditSetSILReg(subkey, k, rkey.GetValue(k).ToString(), kind);
                LogUtility.Log(LogLev.SomeDebug, subkey + " - " + k + "=" + rkey.GetValue(k).ToString());
            }
            foreach (string b in rkey.GetSubKeyNames())
            {
                // Recurses with a trailing backslash on the path, so a nested key like Farm\Sub is
                // recorded as "Standard Networks\siLock\Farm\Sub\".
                AuditMyRegistry(subkey + b + @"\", rkey.OpenSubKey(b));
            }
        }
        /// <summary>
        /// Rebuilds the audit history from this machine's state: the three audit tables are emptied
        /// first, so the rows recorded afterwards become the complete set that other nodes will
        /// sync from.
        /// </summary>
        public static void StoreMySettings() // used by the "store" and "config_store" arguments - single use ops
        {
            LogUtility.Log(LogLev.SomeDebug, "-------------------- StoreMySettings starting -------------");
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                // Uses Connect rather than the Connect2 used in Refresh; on failure nothing is
                // cleared or recorded.
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "StoreMySettings: Problem with connecting to the database, operation skipped");
                    return;
                }

                // Each table is cleared in turn, and a failure stops the operation before anything
                // new is recorded, though tables already cleared stay empty.
                if (!conn.DoExec("DELETE FROM registryaudit", null))
                {
                    LogUtility.Log(LogLev.Error, "StoreMySettings: unable to reset the registry audit table - this is a serious issue that needs to be resolved");
                    return;
                }

                if (!conn.DoExec("DELETE FROM wwwcertaudit", null))
                {
                    LogUtility.Log(LogLev.Error, "StoreMySettings: unable to reset the certificate audit table - this is a serious issue that needs to be resolved");
                    return;
                }

                if (!conn.DoExec("DELETE FROM wwwfileaudit", null))
                {
                    LogUtility.Log(LogLev.Error, "StoreMySettings: unable to reset the customization file audit table - this is a serious issue that needs to be resolved");
                    return;
                }

                LogUtility.Log(LogLev.SomeDebug, "***** STORE REGISTRY SETTINGS *****");
                // Starts from the siLock root with the full prefix as the path, which is what lets
                // Refresh's prefix check accept these rows.
                using (RegistryKey root = RegUtility.OpenSILRoot())
                {
                    AuditMyRegistry(siLockRegistryKeyName, root);
                }

                LogUtility.Log(LogLev.SomeDebug, "***** STORE CUSTOM FILES *****");
                DirectoryInfo XSLPathRootInfo = new DirectoryInfo(SystemSettings.XSLPathRoot);
                // Only files directly in the XSL root whose names contain "_custom_" are recorded
                // here; subfolders are handled next.
                foreach (FileInfo fileinfo in XSLPathRootInfo.GetFiles("*_custom_*"))
                {
                    FileUtility.AuditWWWStore(fileinfo.FullName);
                    LogUtility.Log(LogLev.SomeDebug, "Stored file: " + fileinfo.FullName);
                }

                foreach (DirectoryInfo subdir in XSLPathRootInfo.GetDirectories())
                {
                    // Only subfolders with two-character names, such as "en", are searched for a
                    // "custom" folder, and all files below that folder are recorded.
                    if (subdir.Name.Length == 2)
                    {
                        DirectoryInfo CustomDir = new DirectoryInfo(FileUtility.ConcatDirs(subdir.FullName, "custom"));
                        if (CustomDir.Exists)
                        {
                            foreach (FileInfo fileinfo in CustomDir.GetFiles("*", SearchOption.AllDirectories))
                            {
                                FileUtility.AuditWWWStore(fileinfo.FullName);
                                LogUtility.Log(LogLev.SomeDebug, "Stored file: " + fileinfo.FullName);
                            }
                        }
                    }
                }

                // we always sync the images\InstLogos subfolder of the web root
                DirectoryInfo InstLogsDir = new DirectoryInfo(FileUtility.ConcatDirs(SystemSettings.WebRoot, "images", "InstLogos"));
                // The images\InstLogos folder under the web root is recorded whole, including
                // subfolders, whenever it exists.
                if (InstLogsDir.Exists)
                {
                    foreach (FileInfo fileinfo in InstLogsDir.GetFiles("*", SearchOption.AllDirectories))
                    {
                        FileUtility.AuditWWWStore(fileinfo.FullName);
                        LogUtility.Log(LogLev.SomeDebug, "Stored file: " + fileinfo.FullName);
                    }
                }

                LogUtility.Log(LogLev.SomeDebug, "***** STORE CERTIFICATE SETTINGS *****");
                // Certificates are collected while the reader is open and recorded with
                // CertUtility.Audit only after the reader has been disposed.
                List<CertInfo> Backup = new List<CertInfo>();
                // CertType 1 or 2 rows name certificates to look up; DataType says whether
                // CertData holds a thumbprint ("1") or a subject name ("2").
                using (IDataReader reader = conn.DoRead_DR("SELECT DataType,CertData FROM certinfo WHERE CertType = 1 OR CertType = 2", null))
                {
                    while (reader.Read())
                    {
                        string type = "RootCert";
                        string datatype = reader["DataType"].ToString();
                        string cert = reader["CertData"].ToString();
                        // Every lookup is made in the local machine Root store, and every result
                        // is recorded with the "RootCert" label set just above.
                        X509Store store = new X509Store(StoreName.Root, StoreLocation.LocalMachine);
                        store.Open(OpenFlags.ReadOnly);
                        X509Certificate2Collection collection = null;
                        if (datatype == "1") // thumbprint
                        {
                            // The last argument true limits the search to certificates that pass
                            // validation, so an expired or untrusted certificate counts as not
                            // found.
                            collection = store.Certificates.Find(X509FindType.FindByThumbprint, cert, true);
                        }
                        else if (datatype == "2") //subject
                        {
                            // Subject-name search matches on part of the name, so results are
                            // narrowed to those whose simple name equals CertData exactly; for
                            // example searching "Acme" can return "Acme Root" and "Acme", and only
                            // "Acme" is kept.
                            X509Certificate2Collection partial = store.Certificates.Find(X509FindType.FindBySubjectName, cert, true);
                            collection = new X509Certificate2Collection(); // the logic above, and the old C++ code, indicate a partial find operation, not sure why
                            foreach (X509Certificate2 certpartial in partial)
                            {
                                if (certpartial.GetNameInfo(X509NameType.SimpleName, false) == cert) // make sure it is an exact name too
                                {
                                    collection.Add(certpartial);
                                }
                            }
                        }
                        else
                        {
                            LogUtility.Log(LogLev.Error, "!!!! Unsupported certificate data type: " + datatype + " cert: " + cert);
                            continue;
                        }

                        // A certificate is recorded only when exactly one match remains; none or
                        // several matches are logged as errors and that row is skipped.
                        if ((collection == null) || (collection.Count == 0))
                        {
                            LogUtility.Log(LogLev.Error, "!!!! certificate not found: " + cert);
                        }
                        else if (collection.Count > 1)
                        {
                            LogUtility.Log(LogLev.Error, "!!!! certificate not unique: " + cert + " found " + collection.Count);
                        }
                        else
                        {
                            // from the certificate we need to send PEM
                            // -----BEGIN CERTIFICATE-----
                            // base64 encoded bytes in 64 character lines, except for the last one.
                            // -----END CERTIFICATE-----
                            string data = "-----BEGIN CERTIFICATE-----" + Environment.NewLine +
                                System.Convert.ToBase64String(collection[0].RawData, Base64FormattingOptions.InsertLineBreaks) +
                                Environment.NewLine +
                                "-----END CERTIFICATE-----";

                            CertInfo info = new CertInfo();
                            info.Store = type;
                            info.Thumb = collection[0].Thumbprint;
                            info.Data = data;
                            Backup.Add(info);

                            LogUtility.Log(LogLev.SomeDebug, "Stored certificate: " + cert);
                        }
                        store.Close();
                    }
                }
                // Each collected certificate is written as a STORE audit row, which Refresh on
                // other nodes will read in its certificate result set.
                foreach (CertInfo info in Backup)
                {
                    CertUtility.Audit(info.Store, info.Thumb, info.Data, "STORE");
                }
                LogUtility.Log(LogLev.SomeDebug, "-------------------- StoreMySettings ending -------------");
            }
        }

        // used by the "nodecount" operation - single use op
        public static int AllocatedNodeCount()
        {
            // Returns -1 when the database cannot be reached, otherwise the stored AllocatedNodeID
            // plus one.
            LogUtility.Log(LogLev.SomeDebug, "-------------------- AllocatedNodeCount starting -------------");
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "AllocatedNodeCount: Problem with connecting to the database, operation skipped");
                    return -1;
                }

                int allocated = conn.ReadValueAsInt("SELECT AllocatedNodeID FROM systemsettings WHERE ID = 1", null);
                // For example a stored AllocatedNodeID of 3 is reported as 4 nodes.
                allocated += 1;

                LogUtility.Log(LogLev.SomeDebug, "AllocatedNodeCount: Success, found " + allocated + " nodes");
                return allocated;
            }
        }

        // used by the "allocate" operation - single use op
        public static int AllocateNode()
        {
            LogUtility.Log(LogLev.SomeDebug, "-------------------- AllocateNode starting -------------");  // only used by 'allocate' operation
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "AllocateNode: Problem with connecting to the database, operation skipped");
                    return -1;
                }

                // The increment and the read are separate statements, and the result of the update
                // is not checked before the value is read back.
                conn.DoExec("UPDATE systemsettings SET AllocatedNodeID = AllocatedNodeID + 1 WHERE ID = 1", null);
                // For example AllocatedNodeID 3 becomes 4, and 4 is both returned and written as
                // this node's AppNode.
                int allocated = conn.ReadValueAsInt("SELECT AllocatedNodeID FROM systemsettings WHERE ID = 1", null);

                LogUtility.Log(LogLev.SomeDebug, "AllocateNode: Got Node ID: " + allocated);

                using (RegistryKey farm = RegUtility.OpenSILSubKey("Farm", true))
                {
                    // Stored as a DWord under Farm, where Refresh and RegisterNodeID read it as
                    // AppNode.
                    farm.SetValue("AppNode", allocated, RegistryValueKind.DWord);
                }

                LogUtility.Log(LogLev.SomeDebug, "AllocateNode: Registry Updated ");
                return allocated;
            }
        }

        // atomically registers a node ID with the system, making sure that the system's internal "next node id" is "ahead"
        // of this node when doing so.
        public static Boolean RegisterNodeID()
        {
            LogUtility.Log(LogLev.SomeDebug, "-------------------- RegisterNodeID starting -------------");
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "RegisterNodeID: Problem with connecting to the database, operation skipped");
                    return false;
                }
                using (RegistryKey farm = RegUtility.OpenSILSubKey("Farm", true))
                {
                    string AppNode = farm.GetValue("AppNode", "0").ToString();
                    // The CASE keeps the larger of the two numbers, e.g. AllocatedNodeID 2 with
                    // AppNode 5 becomes 5, while 7 stays 7, so the next AllocateNode never hands
                    // out an ID at or below this node's.
                    string sql = string.Format("UPDATE systemsettings SET AllocatedNodeID = CASE WHEN AllocatedNodeID > {0} THEN AllocatedNodeID ELSE {0} END WHERE ID = 1", SqlNumber(AppNode));

                    conn.DoExec(sql, null);
                }
                LogUtility.Log(LogLev.SomeDebug, "RegisterNodeID: Success");
            }
            // Once connected the method reports success, whatever DoExec returned for the update.
            return true;
        }

        // return true if this node is logged in 
        public static Boolean AmIAlive()
        {
            Boolean alive = false;

            LogUtility.Log(LogLev.SomeDebug, "-------------------- AmIAlive starting -------------");
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "AmIAlive: Problem with connecting to the database, operation skipped");
                    return alive;
                }

                using (RegistryKey farm = RegUtility.OpenSILSubKey("Farm", true))
                {
                    string AppNode = farm.GetValue("AppNode", "0").ToString();
                    // The node counts as alive only when exactly one nodestatus row has its ID, so
                    // no row or duplicate rows both give false.
                    int res = conn.ReadValueAsInt("SELECT COUNT(*) FROM nodestatus WHERE NodeID = " + SqlNumber(AppNode), null);

                    LogUtility.Log(LogLev.SomeDebug, "AmIAlive: Got Response: " + res);
                    alive = (res == 1);
                }
                LogUtility.Log(LogLev.SomeDebug, "AmIAlive: success, status =  " + alive);
            }

            return alive;
        }

        // sets MySQL server registry value from external operation        
        public static Boolean SetMySQLServer2(string address)
        {
            LogUtility.Log(LogLev.SomeDebug, "-------------------- SetMySQLServer2 starting -------------");
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                // The connection is only a gate: the MySQL server value is written to the registry
                // only when the database can be reached, and nothing is read from it.
                if (!conn.Connect())
                {
                    LogUtility.Log(LogLev.Error, "SetMySQLServer2: Problem with connecting to the database, operation skipped");
                    return false;
                }

                using (RegistryKey mysql = RegUtility.OpenSILSubKey("MySQL", true))
                {
                    // Overwrites the Server value under the MySQL subkey as a string, with no
                    // check on the address format.
                    mysql.SetValue("Server", address, RegistryValueKind.String);
                }

                LogUtility.Log(LogLev.SomeDebug, "SetMySQLServer2: Registry Updated ");
                return true;
            }
        }
    }

    /// <summary>
    /// Used to associate a string entry (ActionString) with an entry in the "LogAction" enumeration
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public class LogActionStringAttribute : System.Attribute
    {
        /// <summary>
        /// Holds the string passed to the constructor, exposed read-only through ActionString;
        /// AllowMultiple is false, so each enum field can carry at most one such string.
        /// </summary>
        private string str;

        public LogActionStringAttribute(string ActionString)
        {
            this.str = ActionString;
        }

        public string ActionString
        {
            get { return this.str; }
        }
    }
}
