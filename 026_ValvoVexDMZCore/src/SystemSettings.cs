/*
 * Reads product configuration from the registry through RegUtility and exposes it as static
 * properties: install paths, database connection settings, Azure block-blob storage, gateway
 * tunnel ports and local service ports. A few values (OS category, license key, root paths, the
 * encryption flag) are cached in static fields after their first successful read, while most
 * properties go back to the registry on every access. DatabaseSettings() builds a settings
 * dictionary by layering an ODBC DSN key, then the root key, then an engine-specific subkey, each
 * later source overriding the earlier one. Stored secrets are decrypted with the Encryption or
 * EncryptUtility helpers before being returned.
 */
using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Crosscutting.Contracts;

namespace ValvoVex.DMZ.Core
{
    public static class SystemSettings
    {
        #region Global Configuration Registry SubKeys and Entries
        /// <summary>
        /// Subkey names under the root key; the Gateway, SSH server, FTP server and Azure
        /// properties below pass these to RegUtility as the subkey argument.
        /// </summary>
        public const string REG_KEY_NAME_SSHSERVER  = "SSHServer";
        public const string REG_KEY_NAME_FTPSERVER  = "siLockFTPServer";
        public const string REG_KEY_NAME_DEBUGLOGGING = "SNICOMLog";
        public const string REG_KEY_NAME_GATEWAY    = "Gateway";
        public const string REG_KEY_NAME_FSAzureBlockBlob = "FSAzureBlockBlob";
        /// <summary>
        /// 26214400 bytes is 25 × 1024 × 1024, used when the MaxBlockBytes value is absent.
        /// </summary>
        public const int DEFAULT_AZURE_BLOB_MAX_BLOCK_BYTES = 26214400;
        public const int DEFAULT_AZURE_BLOB_PARALLELISM = 3;
        #endregion
        /// <summary>
        /// Interval in seconds; RegistryPoll_Interval_MS scales it, so 5 gives 5000 ms.
        /// </summary>
        private static int RegistryPoll_Interval = 5;
        private static OSCategories g_os = OSCategories.Unknown;
        public static OSCategories OS
        {
            get
            {
                // Unknown doubles as the "not yet computed" marker, so a version below 5.1 matches
                // no branch, leaves g_os Unknown and is re-evaluated on each access.
                if (g_os == OSCategories.Unknown)
                {
                    Version winXP = new Version("5.1");
                    Version win2000 = new Version("6.0");
                    Version win2008 = new Version("6.1");
                    Version win2012 = new Version("6.2");

                    // Checked from the highest threshold down so the first match wins; for example
                    // OS version 6.1 fails the 6.2 test, passes the 6.1 test and yields Win2008R2,
                    // while 6.0 yields Win2008.
                    if (Environment.OSVersion.Version >= win2012)
                        g_os = OSCategories.Win2012;
                    else if (Environment.OSVersion.Version >= win2008)
                        g_os = OSCategories.Win2008R2;
                    else if (Environment.OSVersion.Version >= win2000)
                        g_os = OSCategories.Win2008;
                    else if (Environment.OSVersion.Version >= winXP)
                        g_os = OSCategories.Win2003;
                }
                return g_os;
            }
        }
        public static int RegistryPoll_Interval_MS { get { return (RegistryPoll_Interval * 1000); } }

        /*
         * Main product license key
         */
        static string g_LicenseKey = null;
        public static string LicenseKey
        {
            get
            {
                // Null means not yet read; if the registry read throws, the field stays null and
                // the next access tries again.
                if (g_LicenseKey == null)
                {
                    try
                    {
                        g_LicenseKey = RegUtility.GetSILRegValue("LicenseKey");
                    }
                    catch (Exception e)
                    {
                        LogUtility.Log(LogLev.Error, "SystemSettings.DatabaseSettings: Unable to read License Key: " + e.Message);
                    }
                }
                return g_LicenseKey;
            }
        }

       public static SILDictionary<string, string> DatabaseSettings()
        {
            try
            {
                // Passing a null engine makes the two-argument overload take the engine name from
                // the DBEngine registry value.
                return DatabaseSettings(RegUtility.GetSILRegValue("DSN"), null);
            }
            catch (Exception e)
            {
                LogUtility.Log(LogLev.Error, "SystemSettings.DatabaseSettings: Unable to read DSN: " + e.Message);
                // Callers get null here only when reading DSN itself fails; failures inside the
                // two-argument overload are logged there and still return a dictionary.
                return null;
            }
        }

        public static SILDictionary<string, string> DatabaseSettings(string dsn, string engine)
        {
            // Every later lookup and assignment goes through this dictionary, which is returned
            // even when both registry blocks fail partway.
            SILDictionary<string, string> settings = new SILDictionary<string, string>(string.Empty);

            const string prefix = "SystemSettings.DatabaseSettings";

            // initialize these so the hashtable is guaranteed to have a row for each
            settings.Add("Server", null);
            // Pre-seeding these keys lets the rest of the method assign through the indexer and
            // lets callers read them even when no source supplies a value.
            settings.Add("Database", null);
            settings.Add("User", null);
            string pw = null;

            // A null dsn skips the ODBC key entirely, leaving Server, Database and User null
            // unless the engine subkey sets them.
            if (null != dsn)
            {
                // read from the ODBC key if present
                using (RegistryKey odbc = RegUtility.OpenODBCRoot(dsn))
                {
                    try
                    {
                        // Throwing here drops into the catch below, so a missing ODBC key is
                        // logged at debug level rather than as an error and processing continues
                        // with the root key.
                        if (null == odbc)
                            throw new ApplicationException("ODBC registry key not present");

                        object odbcServer = odbc.GetValue("Server");
                        string server = null != odbcServer ? odbcServer.ToString() : null;
                        if (null == server)
                            LogUtility.Log(LogLev.Error, prefix + ": Server setting is not present");
                        else
                            settings["Server"] = server;

                        object odbcDb = odbc.GetValue("Database");
                        string db = (null != odbcDb ? odbcDb.ToString() : null);
                        if (null == db)
                            LogUtility.Log(LogLev.Error, prefix + ": Database setting is not present");
                        else
                            settings["Database"] = db;

                        // UID is preferred; User is read only when UID is absent.
                        object odbcUser = odbc.GetValue("UID");
                        if (null == odbcUser)
                            odbcUser = odbc.GetValue("User");
                        string user = null != odbcUser ? odbcUser.ToString() : null;
                        // A missing user is logged at the most verbose debug level only, because
                        // the engine subkey may still provide one.
                        if (null == user)
                            LogUtility.Log(LogLev.AllDebug, prefix + ": User is not present");
                        else
                            settings["User"] = user;
                    }
                    catch (Exception e)
                    {
                        LogUtility.Log(LogLev.MoreDebug, prefix + ": Unable to read DB settings from ODBC registry key: " + e.Message);
                    }
                }
            }

            // siLock key wins unless it doesn't exist
            using (RegistryKey sil = RegUtility.OpenSILRoot())
            {
                try
                {
                    // A missing root key is reported through the catch at Error level, and the
                    // settings gathered from ODBC so far are still returned.
                    if (null == sil)
                        throw new ApplicationException("siLock registry key not present");

                    // siLock has the name of the registry key for the options of the parameter engine
                    if(engine==null)
                    {
                        object engineOption = sil.GetValue("DBEngine");
                        // When DBEngine is absent the engine defaults to MySQL, which also selects
                        // the MySQL subkey and templates below.
                        engine = null != engineOption ? engineOption.ToString() : "MySQL";
                    }
                    settings.Add("Engine", engine);

                    // The fixed default database name applies only if ODBC supplied none; an
                    // engine-subkey Database value read later still overrides it.
                    if (settings["Database"] == null)
                        settings["Database"] = "moveitdmz";

                    // The engine name is also the subkey name; OpenSubKey gives null when it is
                    // missing, which the null check below handles.
                    using (RegistryKey engineOptions = sil.OpenSubKey(engine))
                    {
                        // Only MySQL and SQLServer get default templates; any other engine name
                        // gets OptionA, OptionN and the other option keys only if the engine
                        // subkey defines them.
                        switch (engine)
                        {
                            case "MySQL":
                                // The templates take format arguments in the order server,
                                // database, user, password ({0} to {3}); OptionN differs from
                                // OptionA in having pooling off and a short timeout.
                                settings.Add("OptionA", "Server={0};Database={1};Uid={2};Password={3};Min Pool Size=5;Max Pool Size=100;Connect Timeout=8;");
                                settings.Add("OptionB", null);
                                settings.Add("OptionC", null);
                                settings.Add("OptionRO", null);
                                settings.Add("OptionN", "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=2;");
                                // For MySQL the password starts from this root-key value; an
                                // engine-subkey Password read later replaces it.
                                object silPw = sil.GetValue("MySQLValvovexPW");
                                pw = (null != silPw ? silPw.ToString() : null);
                                break;

                            case "SQLServer":
                                settings.Add("OptionA", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=True;Connect Timeout=2;");
                                settings.Add("OptionB", null);
                                settings.Add("OptionC", null);
                                settings.Add("OptionRO", null);
                                settings.Add("OptionN", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False;Connect Timeout=2;");
                                // Dialect is added as null only for SQLServer; for other engines
                                // it is assigned through the indexer later only if the engine
                                // subkey holds a value.
                                settings.Add("Dialect", null);
                                break;
                        }

                        // set default values
                        settings.Add("RetryCount", "1");
                        settings.Add("RetryPause", "750");

                        // read from the engine's key if present
                        if (null != engineOptions)
                        {
                            object options = engineOptions.GetValue("RetryConnectCount");
                            if (null != options)
                                settings["RetryCount"] = options.ToString();

                            options = engineOptions.GetValue("RetryConnectSleep");
                            if (null != options)
                                settings["RetryPause"] = options.ToString();

                            options = engineOptions.GetValue("OptionA");
                            if (null != options)
                                settings["OptionA"] = options.ToString();

                            options = engineOptions.GetValue("OptionB");
                            if (null != options)
                                settings["OptionB"] = options.ToString();

                            options = engineOptions.GetValue("OptionC");
                            if (null != options)
                                settings["OptionC"] = options.ToString();

                            options = engineOptions.GetValue("OptionRO");
                            if (null != options)
                                settings["OptionRO"] = options.ToString();

                            options = engineOptions.GetValue("OptionN");
                            if (null != options)
                                settings["OptionN"] = options.ToString();

                            options = engineOptions.GetValue("Server");
                            if (null != options)
                                settings["Server"] = options.ToString();

                            options = engineOptions.GetValue("Database");
                            if (null != options)
                                settings["Database"] = options.ToString();

                            options = engineOptions.GetValue("User");
                            if (null != options)
                                settings["User"] = options.ToString();

                            // The password is kept in a local rather than the dictionary because
                            // it is still encrypted at this point.
                            object engPw = engineOptions.GetValue("Password");
                            if (null != engPw)
                                pw = engPw.ToString();

                            options = engineOptions.GetValue("Dialect");
                            if (null != options)
                                settings["Dialect"] = options.ToString();

                            engineOptions.Close();
                        }

                    }
                    // Password is added only when a non-empty value was found, so callers must
                    // expect the key to be absent.
                    if (null == pw)
                        LogUtility.Log(LogLev.AllDebug, prefix + ": Password is not present");
                    else if (pw.Length == 0)
                        LogUtility.Log(LogLev.AllDebug, prefix + ": Password is empty");
                    else
                    {
                        // Decryption happens after every source has been read, so only the winning
                        // encrypted value is decrypted; a decryption failure is caught below and
                        // Password is then not added.
                        pw = Encryption.DecryptStringUTF8(pw,CGKI.GKIS("KEY_ID_PLACEHOLDER"));
                        settings.Add("Password", pw);
                    }
                }
                catch (Exception e)
                {
                    LogUtility.Log(LogLev.Error, prefix + ": Unable to read DB settings from siLock registry key: " + e.Message);
                    // Logs both the short message and the full exception at Error level before
                    // returning the partly filled settings.
                    LogUtility.LogException(LogLev.Error, prefix, e);
                }
            }
            return settings;
        }

        static string g_NonWebRoot = string.Empty;
        public static string NonWebRoot
        {
            get
            {
                // An empty string marks "not read", so a failed read or an empty registry value
                // causes a fresh registry read on the next access.
                if (g_NonWebRoot.Length == 0)
                {
                    try
                    {
                        g_NonWebRoot = RegUtility.GetSILRegValue("NonWebBaseDir");
                    }
                    catch (Exception e)
                    {
                        LogUtility.Log(LogLev.Error, "SystemSettings.nonWebRoot: Unable to get non-web root setting: " + e.Message);
                    }
                }
                return g_NonWebRoot;
            }
        }
        static string g_WebRoot = string.Empty;
        public static string WebRoot
        {
            get
            {
                if (g_WebRoot.Length == 0)
                {
                    // When WebBaseDir is empty the web root is derived as NonWebRoot\wwwroot,
                    // which in turn may trigger the NonWebRoot registry read.
                    g_WebRoot = RegUtility.GetSILRegValueDef("WebBaseDir");
                    if(g_WebRoot.Length==0)
                        g_WebRoot = Path.Combine(NonWebRoot, "wwwroot");
                }
                return g_WebRoot;
            }
        }

        static string g_XSLPathRoot = string.Empty;

        public static string XSLPathRoot
        {
            get
            {
                if (g_XSLPathRoot.Length == 0)
                {
                    // Cached from WebRoot on first use, so later changes to WebRoot are not
                    // reflected.
                    g_XSLPathRoot = Path.Combine(WebRoot, "templates");
                }
                return g_XSLPathRoot;
            }
        }

        public static string FilesBaseDir
        {
            get
            {
                // Not cached: read on each access, defaulting to NonWebRoot\Files when
                // FilesBaseDir is absent.
                return RegUtility.GetSILRegValueDef("FilesBaseDir", Path.Combine(NonWebRoot, "Files"));
            }
        }

        public static string LogsBaseDir
        {
            get
            {
                return RegUtility.GetSILRegValueDef("LogsBaseDir", Path.Combine(NonWebRoot, "Logs"));
            }
        }

        public static string FilesBaseDirUsername
        {
            get
            {
                // FilesBaseDirUsername under the root key takes precedence over the NASUser value
                // under the Resil subkey.
                if (RegUtility.SILRegValueExists("FilesBaseDirUsername"))
                    return RegUtility.GetSILRegValueDef("FilesBaseDirUsername", "");
                else if (RegUtility.SILRegValueExists("Resil", "NASUser"))
                    return RegUtility.GetSILRegValueDef("Resil", "NASUser", "");
                else
                    return "";
            }
        }

        public static string FilesBaseDirPassword
        {
            get
            {
                string pw = "";
                if (RegUtility.SILRegValueExists("FilesBaseDirPassword"))
                    pw = RegUtility.GetSILRegValueDef("FilesBaseDirPassword", "");
                // This is a separate if, not else-if, so when both values exist the Resil NASPW
                // value replaces FilesBaseDirPassword.
                if (RegUtility.SILRegValueExists("Resil", "NASPW"))
                    pw = RegUtility.GetSILRegValueDef("Resil", "NASPW", "");

                // Only a non-empty value is decrypted; an absent password comes back as an empty
                // string.
                if (pw != "")
                    pw = Encryption.DecryptStringUTF8(pw, CGKI.GKIS("KEY_ID_PLACEHOLDER"));

                return pw;
            }
        }

        public static string SyncWWWPath
        {
            get
            {
                return Path.Combine(SystemSettings.FilesBaseDir, "DMZ_SYNC_WWW");
            }
        }

        public static FilesystemTypes FilesystemType
        {
            get
            {
                // Enum.Parse is case-sensitive here and throws ArgumentException when the stored
                // text matches no FilesystemTypes name; absent values default to Windows.
                return (FilesystemTypes)Enum.Parse(typeof(FilesystemTypes), RegUtility.GetSILRegValueDef(        "FilesystemType", FilesystemTypes.Windows.ToString()));
            }
        }

        public static string AzureBlobStorageAccount
        {
            get
            {
                return RegUtility.GetSILRegValueDef(REG_KEY_NAME_FSAzureBlockBlob, "Account", "");
            }
        }

        public static string AzureBlobKey
        {
            get
            {
                string azureBlobKey = RegUtility.GetSILRegValueDef(REG_KEY_NAME_FSAzureBlockBlob, "Key", "");
                // An empty or missing key is returned unchanged; only a stored value is decrypted,
                // with EncryptUtility rather than the Encryption helper used elsewhere.
                if (!string.IsNullOrEmpty(azureBlobKey))
                {
                    string defKey = CGKI.GKIS("KEY_ID_PLACEHOLDER");
                    azureBlobKey = EncryptUtility.Decrypt(azureBlobKey, defKey);
                }
                return azureBlobKey;
            }
        }

        public static string AzureBlobContainer
        {
            get
            {
                return RegUtility.GetSILRegValueDef(REG_KEY_NAME_FSAzureBlockBlob, "Container", "");
            }
        }

        public static int AzureBlobMaxBlockBytes
        {
            get
            {
                return RegUtility.GetSILRegIntValue(REG_KEY_NAME_FSAzureBlockBlob, "MaxBlockBytes", DEFAULT_AZURE_BLOB_MAX_BLOCK_BYTES);
            }
        }

        public static int AzureBlobParallelism
        {
            get
            {
                return RegUtility.GetSILRegIntValue(REG_KEY_NAME_FSAzureBlockBlob, "Parallelism", DEFAULT_AZURE_BLOB_PARALLELISM);
            }
        }

        public static string AzureBlobCustomConnectionString
        {
            get
            {
                return RegUtility.GetSILRegValueDef(REG_KEY_NAME_FSAzureBlockBlob, "ConnectionString", "");
            }
        }

        // Always get the new value from registry rather than caching it
        public static bool EnforceUniqueLoginNames
        {
            // Only the integer 1 counts as true; the default of 1 means the setting is on when the
            // value is absent.
            get { return (RegUtility.GetSILRegIntValue("EnforceUniqueLoginNames", 1) == 1) ? true : false; }
            // Writes the flag back as the string "1" or "0", so the getter sees it on its next
            // read.
            set { RegUtility.SetSILRegValue("EnforceUniqueLoginNames", (value==true) ? "1" : "0"); }
        }

        public static bool DisableEncryption
        {
            get
            {
                // Computed once from the Key value of Institutions\0 and the DisableEncryption
                // value, then cached in _disableEncryption for the life of the process.
                if(!_disableEncryption.HasValue)
                {
                    string key = RegUtility.GetSILRegValueDef("Institutions\\0", "Key", "");
                    string val = RegUtility.GetSILRegValueDef("DisableEncryption", "");
                    _disableEncryption = DisEnc.CheckDisEncValue(key, val);
                }
                return _disableEncryption.Value;
            }
        }

        public static int NodeID
        {
            get
            {
                // Farm\AppNode takes precedence over Resil\DMZNode; with neither present the node
                // ID is 0.
                if (RegUtility.SILRegValueExists("Farm", "AppNode"))
                    return RegUtility.GetSILRegIntValue("Farm", "AppNode", 0);
                else if (RegUtility.SILRegValueExists("Resil", "DMZNode"))
                    return RegUtility.GetSILRegIntValue("Resil", "DMZNode", 0);
                else
                    return 0;
            }
        }

        /// <summary>
        /// The gateway defaults to disabled: only an Enabled value of exactly 1 turns it on.
        /// </summary>
        public static bool GatewayEnabled { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "Enabled", 0).Equals(1); } }
        public static int GatewaySshPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "SSHPort", 10022); } }
        public static string GatewayHost { get { return RegUtility.GetSILRegValueDef(REG_KEY_NAME_GATEWAY, "HostName", ""); ; } }
        public static string GatewayHostKeyFingerprint { get { return RegUtility.GetSILRegValueDef(REG_KEY_NAME_GATEWAY, "HostKeyFingerprint", ""); } }
        public static string GatewaySshPrivateKey
        {
            get
            {
                // An absent key returns an empty string without attempting decryption.
                string pk = RegUtility.GetSILRegValueDef(REG_KEY_NAME_GATEWAY, "PrivateKey", "");
                if (string.IsNullOrEmpty(pk))
                    return "";
                return Encryption.DecryptStringUTF8(pk, CGKI.GKIS("KEY_ID_PLACEHOLDER"));
            }
        }
        /// <summary>
        /// Unlike the gateway itself, each tunnel defaults to enabled (1) when its value is absent.
        /// </summary>
        public static bool GatewaySshTunnelEnabled { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "SSHEnabled", 1).Equals(1); } }
        public static int GatewaySshTunnelPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "SSHTunnelPort", 5022); } }
        public static bool GatewayFtpTunnelEnabled { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "FTPEnabled", 1).Equals(1); } }
        public static int GatewayFtpTunnelPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "FTPTunnelPort", 5990); } }
        public static bool GatewayHttpsTunnelEnabled { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "HTTPSEnabled", 1).Equals(1); } }
        /// <summary>
        /// The HTTPS tunnel ports form a range bounded by HTTPSTunnelPortLow and
        /// HTTPSTunnelPortHigh, 5443 and 5543 by default.
        /// </summary>
        public static int GatewayHttpsTunnelPortRangeStart { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "HTTPSTunnelPortLow", 5443); } }
        public static int GatewayHttpsTunnelPortRangeEnd { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "HTTPSTunnelPortHigh", 5543); } }
        /// <summary>
        /// Read from the Gateway subkey, not the SSH or FTP server subkeys used by the two local
        /// ports below.
        /// </summary>
        public static int LocalHttpPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_GATEWAY, "HTTPSTransferTunnelPort", 443); } }
        public static int LocalSshPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_SSHSERVER, "Port", 22); } }
        public static int LocalFtpImplicitPort { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_FTPSERVER, "SecurePort", 990); } }
        public static int LocalFtpPassivePortRangeStart { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_FTPSERVER, "PassivePortLow", 3000); } }
        public static int LocalFtpPassivePortRangeEnd { get { return RegUtility.GetSILRegIntValue(REG_KEY_NAME_FTPSERVER, "PassivePortHigh", 3100); } }

        static string m_Email_Address_Automation = string.Empty;
        static string m_Email_Server = string.Empty;
        static string m_Base_URL = string.Empty;

        /// <summary>
        /// Null means DisableEncryption has not been computed yet; once set it is never cleared.
        /// </summary>
        static bool? _disableEncryption = null;
    }
}
