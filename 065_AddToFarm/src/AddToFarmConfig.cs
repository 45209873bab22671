/*
 * Holds the database, file share and Azure blob storage settings for this server, and writes them
 * either to the registry or to an INI file. The boolean constructor reads the current values from
 * SystemSettings.DatabaseSettings() and the configuration provider. The path constructor runs that
 * first, then replaces the database, file share and Azure values with those in the INI file,
 * decrypting secrets with the same key field used when writing. The INI constructor and the
 * changing property setters raise m_dbchanged, which WriteSettingsToRegistry checks before
 * rewriting database keys; file share and Azure keys are written on every call. ValidateSettings
 * proves the values by opening a test connection and mounting the share, wrapping each failure in
 * an ApplicationException.
 */
using ValvoVex.DMZ.Core;
using System;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

using System.Data.Common;
using MySql.Data.MySqlClient;
using System.Data.SqlClient;
using ValvoVex.DMZ.Core.Win32;

namespace AddToFarm
{
    /// <summary>
    /// A mutable bag of settings filled by one of the two constructors or through the properties;
    /// callers must set SaveINIPath before WriteSettingsToINIFile, because every INI write targets
    /// it.
    /// </summary>
    class AddToFarmConfig
    {
        /// <summary>
        /// Taken from the boolean constructor argument; the INI constructor passes false.
        /// </summary>
        public bool NewWebFarm;
        // Settings will be loaded from an INI file, instead of MySQL or registry
        public bool LoadFromINI;

        public bool CopyFilesToShare;
        public bool SaveINI;


        /// <summary>
        /// UNC path of the file share, stored in the registry as FilesBaseDir and mounted by
        /// ValidateSettings.
        /// </summary>
        public string FSUNC = string.Empty;
        public string FSUser = string.Empty;
        /// <summary>
        /// Held as plain text in memory; it is encrypted with the key field only when written to
        /// the registry or INI file, and decrypted when read from INI.
        /// </summary>
        public string FSPassword = string.Empty;

        /// <summary>
        /// Target file for every entry written by WriteSettingsToINIFile; it starts empty.
        /// </summary>
        public string SaveINIPath = string.Empty;


        // DB settings
        private DBEngineType m_dbengine;
        /// <summary>
        /// Only meaningful for SQL Server; DBTypeEnglish reports AzureSQL as Azure SQL, and both
        /// writers persist it.
        /// </summary>
        private DBDialectType m_dbmssqldialect;
        /// <summary>
        /// Chooses between user and password credentials and integrated security, in the test
        /// connection string and in the keys that are written.
        /// </summary>
        private SQLServerAuthType m_mssqlauthtype;

        /// <summary>
        /// Each engine has its own fields, so switching DBEngine keeps both sets; readers and
        /// writers use only the set that matches m_dbengine.
        /// </summary>
        private string m_mysqlserver = string.Empty;
        private string m_mysqldatabase = string.Empty;
        private string m_mysqluser = string.Empty;
        private string m_mysqlpassword = string.Empty;

        private string m_mssqlserver = string.Empty;
        private string m_mssqldatabase = string.Empty;
        private string m_mssqluser = string.Empty;
        private string m_mssqlpassword = string.Empty;

        /// <summary>
        /// Raised by the INI constructor and by any setter that gets a different value; after the
        /// boolean constructor alone it stays false, so WriteSettingsToRegistry skips the database
        /// keys.
        /// </summary>
        private bool m_dbchanged = false;

        SILDictionary<string, string> m_currentdbsettings;

        /// <summary>
        /// Used by every Encrypt and Decrypt call in the class, for database, file share and Azure
        /// secrets alike, so values this class writes can be read back by the INI constructor.
        /// </summary>
        private string SIL_REGVAL_DB_MYSQL_PW_ENC_KEY = CGKI.GKIS(3960369033076850811L, 3433965075738782673L, 2154737929165505311L, 8884162516603350226L, 2009012712797093812L);

        /// <summary>
        /// Seeds every field from the settings now in effect, so a caller can edit them and write
        /// them back.
        /// </summary>
        public AddToFarmConfig(bool NewWebFarm)
        {
            this.NewWebFarm = NewWebFarm;

            // Load current DB settings
            m_currentdbsettings = SystemSettings.DatabaseSettings();
            // An engine value that Enum.Parse rejects, including null, falls back to MySQL instead
            // of failing.
            try
            {
                m_dbengine = (DBEngineType)Enum.Parse(typeof(DBEngineType), m_currentdbsettings["Engine"], true);
            }
            catch
            {
                m_dbengine = DBEngineType.MySQL;
            }
            switch (m_dbengine)
            {
                case DBEngineType.MySQL:
                    // Only the selected engine's fields are filled; the other engine's fields stay
                    // empty strings.
                    m_mysqlserver = m_currentdbsettings["Server"];
                    m_mysqldatabase = m_currentdbsettings["Database"];
                    m_mysqluser = m_currentdbsettings["User"];
                    m_mysqlpassword = m_currentdbsettings["Password"];
                    break;
                case DBEngineType.SQLServer:
                    m_mssqlserver = m_currentdbsettings["Server"];
                    m_mssqldatabase = m_currentdbsettings["Database"];
                    m_mssqluser = m_currentdbsettings["User"];
                    m_mssqlpassword = m_currentdbsettings["Password"];
                    // The auth type is inferred from the stored OptionA template: Windows when it
                    // contains the exact, case-sensitive text Integrated Security=True; as
                    // WriteSettingsToRegistry writes it, otherwise Server.
                    m_mssqlauthtype = (m_currentdbsettings["OptionA"].Contains("Integrated Security=True;") ? SQLServerAuthType.Windows : SQLServerAuthType.Server);
                    // Default is set first, so a missing Dialect key, or a value Enum.Parse
                    // rejects in the catch below, leaves Default in place.
                    m_dbmssqldialect = DBDialectType.Default;
                    if (m_currentdbsettings.ContainsKey("Dialect"))
                    {
                        try
                        {
                            m_dbmssqldialect = (DBDialectType)Enum.Parse(typeof(DBDialectType), m_currentdbsettings["Dialect"], true);
                        }
                        catch
                        {
                            
                        }
                    }
                    break;
            }

            // AzureBlobSettings is created here, so the INI constructor, which runs this
            // constructor first through this(false), has an object to overwrite.
            var configProvider = new DefaultConfigurationProvider();
            AzureBlobSettings = configProvider.GetConfiguration<AzureBlobSettings>();
        }

        /// <summary>
        /// Chains to this(false), so the current system values and AzureBlobSettings are loaded
        /// first and then replaced by the values read below; unlike the boolean constructor, bad
        /// enum text here throws ApplicationException instead of falling back to a default.
        /// </summary>
        public AddToFarmConfig(string ConfigFilePath) : this(false)
        {
            LoadFromINI = true;

            // Load the database parameters from the INI file
            string engine = INIUtility.ReadINIFileEntry("DATABASE", "Engine", ConfigFilePath);
            try
            {
                m_dbengine = (DBEngineType)Enum.Parse(typeof(DBEngineType), engine, true);
            }
            catch
            {
                throw new ApplicationException("Invalid database engine value '" + engine + "'");
            }
            switch (m_dbengine)
            {
                case DBEngineType.MySQL:
                    m_mysqlserver = INIUtility.ReadINIFileEntry("DATABASE", "Server", ConfigFilePath);
                    m_mysqldatabase = INIUtility.ReadINIFileEntry("DATABASE", "Name", ConfigFilePath);
                    m_mysqluser = INIUtility.ReadINIFileEntry("DATABASE", "User", ConfigFilePath);
                    // The INI file stores the password encrypted with the key field, as
                    // WriteSettingsToINIFile writes it.
                    string mysqlpw = INIUtility.ReadINIFileEntry("DATABASE", "Password", ConfigFilePath);
                    m_mysqlpassword = EncryptUtility.Decrypt(mysqlpw, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY);
                    break;
                case DBEngineType.SQLServer:
                    m_mssqlserver = INIUtility.ReadINIFileEntry("DATABASE", "Server", ConfigFilePath);
                    m_mssqldatabase = INIUtility.ReadINIFileEntry("DATABASE", "Name", ConfigFilePath);
                    string authtype = INIUtility.ReadINIFileEntry("DATABASE", "AuthType", ConfigFilePath);
                    try
                    {
                        m_mssqlauthtype = (SQLServerAuthType)Enum.Parse(typeof(SQLServerAuthType), authtype, true);
                    }
                    catch
                    {
                        throw new ApplicationException("Invalid SQL Server authtype value '" + authtype + "'");
                    }
                    string dialect = INIUtility.ReadINIFileEntry("DATABASE", "Dialect", ConfigFilePath);
                    // An empty Dialect means Default, but any other text that does not parse as
                    // DBDialectType is rejected.
                    if (dialect.Length == 0)
                    {
                        m_dbmssqldialect = DBDialectType.Default;
                    }
                    else
                    {
                        try
                        {
                            m_dbmssqldialect = (DBDialectType)Enum.Parse(typeof(DBDialectType), dialect, true);
                        }
                        catch
                        {
                            throw new ApplicationException("Invalid database dialect value '" + dialect + "'");
                        }
                    }
                    m_mssqluser = INIUtility.ReadINIFileEntry("DATABASE", "User", ConfigFilePath);
                    string sqlserverpw = INIUtility.ReadINIFileEntry("DATABASE", "Password", ConfigFilePath);
                    m_mssqlpassword = EncryptUtility.Decrypt(sqlserverpw, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY);
                    break;
            }
            // Marks the database values as changed so WriteSettingsToRegistry writes them, even
            // when they match what the boolean constructor loaded.
            m_dbchanged = true;

            FSUNC = INIUtility.ReadINIFileEntry("FILESHARE", "UNC", ConfigFilePath);
            FSUser = INIUtility.ReadINIFileEntry("FILESHARE", "User", ConfigFilePath);
            string fileenc = INIUtility.ReadINIFileEntry("FILESHARE", "Password", ConfigFilePath);
            FSPassword = EncryptUtility.Decrypt(fileenc, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY);

            // Azure File System
            string account = INIUtility.ReadINIFileEntry("AZUREBLOBSTORAGE", "StorageAccount", ConfigFilePath);
            string container = INIUtility.ReadINIFileEntry("AZUREBLOBSTORAGE", "Container", ConfigFilePath);
            string key = INIUtility.ReadINIFileEntry("AZUREBLOBSTORAGE", "Key", ConfigFilePath);
            // All three values must be non-blank to enable Azure; otherwise AzureBlobSettings
            // keeps whatever the configuration provider returned, including its IsEnabled value.
            if (!string.IsNullOrWhiteSpace(account)
                && !string.IsNullOrWhiteSpace(container)
                && !string.IsNullOrWhiteSpace(key))
            {
                AzureBlobSettings.IsEnabled = true;
                AzureBlobSettings.Account = account;
                AzureBlobSettings.Container = container;
                AzureBlobSettings.Key = EncryptUtility.Decrypt(key, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY);
            }
        }

        /// <summary>
        /// Writes the DATABASE, AZUREBLOBSTORAGE and FILESHARE sections under the same key names
        /// the INI constructor reads, encrypting secrets, so the file can be loaded back later; any
        /// failure is rethrown wrapped in ApplicationException.
        /// </summary>
        public void WriteSettingsToINIFile()
        {
            try
            {
                INIUtility.WriteINIFileEntry("DATABASE", "Engine", m_dbengine.ToString(), SaveINIPath);
                // Dialect is written for both engines; the INI constructor reads it only in its
                // SQL Server branch.
                INIUtility.WriteINIFileEntry("DATABASE", "Dialect", m_dbmssqldialect.ToString(), SaveINIPath);
                INIUtility.WriteINIFileEntry("DATABASE", "Server", (m_dbengine == DBEngineType.MySQL ? m_mysqlserver : m_mssqlserver), SaveINIPath);
                INIUtility.WriteINIFileEntry("DATABASE", "Name", (m_dbengine == DBEngineType.MySQL ? m_mysqldatabase : m_mssqldatabase), SaveINIPath);
                if (m_dbengine == DBEngineType.SQLServer)
                {
                    INIUtility.WriteINIFileEntry("DATABASE", "AuthType", m_mssqlauthtype.ToString(), SaveINIPath);
                }
                // User and Password are written for MySQL and for SQL Server with Server auth;
                // with Windows auth they are left out, because integrated security uses no stored
                // credentials.
                if (m_dbengine != DBEngineType.SQLServer || m_mssqlauthtype == SQLServerAuthType.Server)
                {
                    INIUtility.WriteINIFileEntry("DATABASE", "User", (m_dbengine == DBEngineType.MySQL ? m_mysqluser : m_mssqluser), SaveINIPath);
                    string s = (m_dbengine == DBEngineType.MySQL ? m_mysqlpassword : m_mssqlpassword);
                    INIUtility.WriteINIFileEntry("DATABASE", "Password", EncryptUtility.Encrypt(s, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY), SaveINIPath);
                }
                // The Azure section is written only when enabled; on reading, the INI constructor
                // enables Azure only when account, container and key are all non-blank.
                if (AzureBlobSettings.IsEnabled)
                {
                    INIUtility.WriteINIFileEntry("AZUREBLOBSTORAGE", "StorageAccount", AzureBlobSettings.Account, SaveINIPath);
                    INIUtility.WriteINIFileEntry("AZUREBLOBSTORAGE", "Container", AzureBlobSettings.Container, SaveINIPath);
                    INIUtility.WriteINIFileEntry("AZUREBLOBSTORAGE", "Key", EncryptUtility.Encrypt(AzureBlobSettings.Key, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY), SaveINIPath);
                }
                // File share values are written in every case, encrypted password included.
                INIUtility.WriteINIFileEntry("FILESHARE", "UNC", FSUNC, SaveINIPath);
                INIUtility.WriteINIFileEntry("FILESHARE", "User", FSUser, SaveINIPath);
                INIUtility.WriteINIFileEntry("FILESHARE", "Password", EncryptUtility.Encrypt(FSPassword, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY), SaveINIPath);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Error writing settings to INI file", ex);
            }
        }
        
        /// <summary>
        /// Writes the settings to the registry under the names the boolean constructor's data
        /// source uses, such as OptionA, whose integrated-security text that constructor checks to
        /// detect Windows auth.
        /// </summary>
        public void WriteSettingsToRegistry()
        {
            // Database keys are rewritten only when m_dbchanged is set, so building the object
            // with the boolean constructor and changing nothing leaves them untouched.
            if (m_dbchanged)
            {
                RegUtility.SetSILRegValue("DBEngine", m_dbengine.ToString());
                switch (m_dbengine)
                {
                    case DBEngineType.MySQL:
                        RegUtility.SetSILRegValue("MySQL", "Server", m_mysqlserver);
                        RegUtility.SetSILRegValue("MySQL", "Database", m_mysqldatabase);
                        RegUtility.SetSILRegValue("MySQL", "User", m_mysqluser);
                        RegUtility.SetSILRegValue("MySQL", "Password", EncryptUtility.Encrypt(m_mysqlpassword, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY));
                        // OptionA and OptionN are composite-format templates whose {0} to {3}
                        // placeholders (server, database, user, password) are stored unfilled;
                        // OptionA pools 5 to 100 connections with an 8 second timeout, and OptionN
                        // turns pooling off with a 2 second timeout.
                        RegUtility.SetSILRegValue("MySQL", "OptionA", "Server={0};Database={1};Uid={2};Password={3};Min Pool Size=5;Max Pool Size=100;Connect Timeout=8;");
                        RegUtility.SetSILRegValue("MySQL", "OptionN", "Server={0};Database={1};Uid={2};Password={3};Pooling=false;Connect Timeout=2;");
                        break;
                    case DBEngineType.SQLServer:
                        RegUtility.SetSILRegValue("SQLServer", "Dialect", m_dbmssqldialect.ToString());
                        RegUtility.SetSILRegValue("SQLServer", "Server", m_mssqlserver);
                        RegUtility.SetSILRegValue("SQLServer", "Database", m_mssqldatabase);
                        if (m_mssqlauthtype == SQLServerAuthType.Server)
                        {
                            RegUtility.SetSILRegValue("SQLServer", "User", m_mssqluser);
                            RegUtility.SetSILRegValue("SQLServer", "Password", EncryptUtility.Encrypt(m_mssqlpassword, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY));
                            // SQL Server templates use Pwd and a 10 second timeout, with pooling
                            // on in OptionA and off in OptionN.
                            RegUtility.SetSILRegValue("SQLServer", "OptionA", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=True;Connect Timeout=10;");
                            RegUtility.SetSILRegValue("SQLServer", "OptionN", "Server={0};Database={1};Uid={2};Pwd={3};Pooling=False;Connect Timeout=10;");
                        }
                        else
                        {
                            // This Integrated Security=True; text is what the boolean constructor
                            // searches for in OptionA to detect Windows auth, so changing it here
                            // breaks that round trip.
                            RegUtility.SetSILRegValue("SQLServer", "OptionA", "Server={0};Database={1};Integrated Security=True;Pooling=True;Connect Timeout=10;");
                            RegUtility.SetSILRegValue("SQLServer", "OptionN", "Server={0};Database={1};Integrated Security=True;Pooling=False;Connect Timeout=10;");
                        }
                        break;
                }
            }

            // Azure File System
            if (AzureBlobSettings.IsEnabled)
            {
                // The filesystem type follows AzureBlobSettings.IsEnabled: AzureBlockBlob with its
                // account, encrypted key and container, or LocalOrNSF.
                RegUtility.SetSILRegValue("FilesystemType", FilesystemTypes.AzureBlockBlob.ToString());
                RegUtility.SetSILRegValue("FSAzureBlockBlob", "Account", AzureBlobSettings.Account);
                var enc = EncryptUtility.Encrypt(AzureBlobSettings.Key, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY);
                RegUtility.SetSILRegValue("FSAzureBlockBlob", "Key", enc);
                RegUtility.SetSILRegValue("FSAzureBlockBlob", "Container", AzureBlobSettings.Container);
            }
            else
            {
                RegUtility.SetSILRegValue("FilesystemType", FilesystemTypes.LocalOrNSF.ToString());
            }
            // File share keys are written on every call, whatever the state of m_dbchanged.
            RegUtility.SetSILRegValue("FilesBaseDir", FSUNC);
            RegUtility.SetSILRegValue("FilesBaseDirUsername", FSUser);
            RegUtility.SetSILRegValue("FilesBaseDirPassword", EncryptUtility.Encrypt(FSPassword, SIL_REGVAL_DB_MYSQL_PW_ENC_KEY));
        }

        /// <summary>
        /// Checks the selected engine's values by opening and closing a connection, then checks the
        /// share by mounting and unmounting it; the first failure stops the method as an
        /// ApplicationException holding the original exception.
        /// </summary>
        public void ValidateSettings()
        {
            // Validate DB settings
            switch (m_dbengine)
            {
                case DBEngineType.MySQL:
                    try
                    {
                        // Pooling=False makes Close really end the test connection instead of
                        // returning it to a pool.
                        var conn = new MySqlConnection(string.Format("Server={0};Database={1};Uid={2};Password={3};Pooling=False", m_mysqlserver, m_mysqldatabase, m_mysqluser, m_mysqlpassword));
                        conn.Open();
                        conn.Close();
                    }
                    catch (Exception ex)
                    {
                        throw new ApplicationException("Invalid database settings", ex);
                    }
                    break;
                case DBEngineType.SQLServer:
                    try
                    {
                        string connstr = string.Empty;
                        // An auth type other than Server or Windows leaves connstr empty, so Open
                        // fails and the failure is reported as invalid database settings.
                        switch (m_mssqlauthtype)
                        {
                            case SQLServerAuthType.Server:
                                connstr = string.Format("Server={0};Database={1};Uid={2};Pwd={3};Pooling=False", m_mssqlserver, m_mssqldatabase, m_mssqluser, m_mssqlpassword);
                                break;
                            case SQLServerAuthType.Windows:
                                connstr = string.Format("Server={0};Database={1};Integrated Security=True;Pooling=False", m_mssqlserver, m_mssqldatabase);
                                break;
                        }
                        var conn = new SqlConnection(connstr);
                        conn.Open();
                        conn.Close();
                    }
                    catch(Exception ex)
                    {
                        throw new ApplicationException("Invalid database settings", ex);
                    }
                    break;
            }

            // Validate fileshare settings
            try
            {
                // The mount proves the UNC path, user and password together; the unmount runs only
                // after a successful mount.
                MountUtility.MountShare(FSUNC, FSUser, FSPassword);
                MountUtility.UnmountShare(FSUNC);
            }
            catch (Exception ex)
            {
                throw new ApplicationException("Invalid fileshare settings", ex);
            }
        }

        /// <summary>
        /// Each setter raises m_dbchanged only when the value really differs, so assigning the
        /// current value leaves a clean object clean.
        /// </summary>
        public DBEngineType DBEngine
        { get { return m_dbengine; } set { if (value != m_dbengine) { m_dbengine = value; m_dbchanged = true; } } }

        public DBDialectType DBMSSQLDialect
        { get { return m_dbmssqldialect; } set { if (value != m_dbmssqldialect) { m_dbmssqldialect = value; m_dbchanged = true; } } }

        /// <summary>
        /// Display name: Azure SQL for SQL Server with the AzureSQL dialect, otherwise the enum
        /// name, for example MySQL or SQLServer.
        /// </summary>
        public string DBTypeEnglish
        { get
            {
                if (DBEngine == DBEngineType.SQLServer && DBMSSQLDialect == DBDialectType.AzureSQL)
                    return "Azure SQL";
                return DBEngine.ToString();
            } }

        /// <summary>
        /// The per-engine setters raise m_dbchanged even when they change the engine that is not
        /// selected.
        /// </summary>
        public string MySQLServer
        { get { return m_mysqlserver; } set { if (value != m_mysqlserver) { m_mysqlserver = value; m_dbchanged = true; } } }
        public string MySQLDatabase
        { get { return m_mysqldatabase; } set { if (value != m_mysqldatabase) { m_mysqldatabase = value; m_dbchanged = true; } } }
        public string MySQLUser
        { get { return m_mysqluser; } set { if (value != m_mysqluser) { m_mysqluser = value; m_dbchanged = true; } } }
        public string MySQLPassword
        { get { return m_mysqlpassword; } set { if (value != m_mysqlpassword) { m_mysqlpassword = value; m_dbchanged = true; } } }

        public string MSSQLServer
        { get { return m_mssqlserver; } set { if (value != m_mssqlserver) { m_mssqlserver = value; m_dbchanged = true; } } }
        public string MSSQLDatabase
        { get { return m_mssqldatabase; } set { if (value != m_mssqldatabase) { m_mssqldatabase = value; m_dbchanged = true; } } }
        public SQLServerAuthType MSSQLAuthType
        { get { return m_mssqlauthtype; } set { if (value != m_mssqlauthtype) { m_mssqlauthtype = value; m_dbchanged = true; } } }
        public string MSSQLUser
        { get { return m_mssqluser; } set { if (value != m_mssqluser) { m_mssqluser = value; m_dbchanged = true; } } }
        public string MSSQLPassword
        { get { return m_mssqlpassword; } set { if (value != m_mssqlpassword) { m_mssqlpassword = value; m_dbchanged = true; } } }

        /// <summary>
        /// Set by the boolean constructor; changes made through it never touch m_dbchanged, and
        /// WriteSettingsToRegistry writes the Azure values on every call in any case.
        /// </summary>
        public AzureBlobSettings AzureBlobSettings { get; set; }
    }
}
