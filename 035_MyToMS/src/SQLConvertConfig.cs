using System;
using System.Collections.Generic;
using System.Reflection;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using Microsoft.Win32;
using ValvoVex.DMZ.Core;

namespace MyToMS

{
    /// <summary>
    /// Configuration info.
    /// </summary>
    public class SQLConvertConfig
    {
        // min and max versions for ValvoVex DMZ 
        public static string MIN_DMZ_VER = "5.4.9";
        public static string MAX_DMZ_VER = "5.6.99";

        // DMZ version at which to look for and load convert.dmconfig
        public static System.Version CONFIG_VER = new System.Version("5.6");

        /// <summary>
        /// This field is null until a Version attribute is read, and ValidateConfig needs it to
        /// equal CONFIG_VER.
        /// </summary>
        private System.Version m_targetversion;                                 // Expected version of the config file
        private bool m_conmode = false;                                         // true to use text console
        private bool m_silentmode = false;                                      // true to use minimal text console
        private bool m_supressprompts = false;                                  // suppress prompts
        private bool m_showsettings = false;                                    // show settings
        /// <summary>
        /// SQL by default, so the admin user and password are required unless install.xml sets
        /// AuthMode to Windows.
        /// </summary>
        private SQLAuthMode m_msadminmode = SQLAuthMode.SQL;                    // SQL auth mode for admin
        private SQLAuthMode m_authmode = SQLAuthMode.SQL;                       // SQL auth mode for user
        private DBDialectType m_dbDialect;                                      // target db type
        private SILDictionary<String, String> m_args = new SILDictionary<String, String>(String.Empty);       // Parameters
        private String m_datapath = String.Empty;                               // DMZ data path
        private List<string> m_skiptables = new List<string>();                 // SkipData
        private String m_myserver = String.Empty;                               // My SQL server
        private String m_mydb = String.Empty;                                   // My SQL database
        private String m_myuser = String.Empty;                                 // My SQL user
        private String m_mypwd = String.Empty;                                  // My SQL password
        private String m_msserver = String.Empty;                               // MS SQL server
        private String m_msuser = String.Empty;                                 // MS SQL admin user
        private String m_mspwd = String.Empty;                                  // MS SQL admin password
        /// <summary>
        /// Set to this same value again in LoadSettings, so only a Database attribute in
        /// install.xml changes it.
        /// </summary>
        private String m_dbname = "moveittransfer";                             // MS SQL database for DMZ
        private String m_username = String.Empty;                               // MS SQL user for DMZ
        private String m_password = String.Empty;                               // MS SQL password for DMZ
        private String m_mirror = String.Empty;                                 // MS SQL mirror partner
        /// <summary>
        /// Defaults to true, and nothing in LoadSettings changes it. Only the property setter does.
        /// </summary>
        private bool m_bDropAndRecreateTargetDB = true;                         // delete and rebuild target DB without a prompt?

        /// <summary>
        /// DMZ data directory
        /// </summary>
        public String DataPath
        {
            get { return m_datapath; }
        }

        /// <summary>
        /// whether to use console
        /// </summary>
        public bool IsConsoleMode
        {
            get { return m_conmode; }
        }

        /// <summary>
        /// whether to show settings
        /// </summary>
        public bool IsShowSettings
        {
            get { return m_showsettings; }
        }

        /// <summary>
        /// whether to use minimal console
        /// </summary>
        public bool IsSilentMode
        {
            get { return m_silentmode; }
        }

        /// <summary>
        /// whether to suppress prompts
        /// </summary>
        public bool IsSupressPrompts
        {
            get { return m_supressprompts; }
        }

        /// <summary>
        /// tables in MySQL to ignore
        /// </summary>
        public List<string> SkipTables
        {
            get { return m_skiptables; }
        }

        /// <summary>
        /// MySQL server
        /// </summary>
        public String MySQLServer
        {
            get { return m_myserver; }
            set { m_myserver = value; }
        }

        /// <summary>
        /// MySQL Database
        /// </summary>
        public String MySQLDatabase
        {
            get { return m_mydb; }
            set { m_mydb = value; }
        }

        /// <summary>
        /// MySQL User
        /// </summary>
        public String MySQLUser
        {
            get { return m_myuser; }
            set { m_myuser = value; }
        }

        /// <summary>
        /// MySQL Password
        /// </summary>
        public String MySQLPassword
        {
            get { return m_mypwd; }
            set { m_mypwd = value; }
        }

        /// <summary>
        /// MS SQL Server
        /// </summary>
        public String MSSQLServer
        {
            get { return m_msserver; }
            set { m_msserver = value; }
        }

        /// <summary>
        /// MS SQL Admin auth
        /// </summary>
        public SQLAuthMode MSSQLAdminAuth
        {
            get { return m_msadminmode; }
            set { m_msadminmode = value;  }
        }

        /// <summary>
        /// MS SQL Admin User
        /// </summary>
        public String MSSQLAdminUser
        {
            get { return m_msuser; }
            set { m_msuser = value; }
        }

        /// <summary>
        /// MS SQL Admin Password
        /// </summary>
        public String MSSQLAdminPassword
        {
            get { return m_mspwd; }
            set { m_mspwd = value; }
        }

        /// <summary>
        /// MS SQL Database
        /// </summary>
        public String MSSQLDatabase
        {
            get { return m_dbname; }
            set { m_dbname = value; }
        }

        /// <summary>
        /// MS SQL ValvoVex auth
        /// </summary>
        public SQLAuthMode MSSQLMOVEitAuth
        {
            get { return m_authmode; }
            set { m_authmode = value; }
        }

        /// <summary>
        /// MS SQL User
        /// </summary>
        public String MSSQLMOVEitUser
        {
            get { return m_username; }
            set { m_username = value; }
        }

        /// <summary>
        /// MS SQL Password
        /// </summary>
        public String MSSQLMOVEitPassword
        {
            get { return m_password; }
            set { m_password = value; }
        }

        /// <summary>
        /// target db type
        /// </summary>
        public DBDialectType DBDialect
        {
            get { return m_dbDialect; }
            set { m_dbDialect = value; }
        }

        /// <summary>
        /// MS SQL Mirror Partner
        /// </summary>
        public String MSSQLMirror
        {
            get { return m_mirror; }
            set { m_mirror = value; }
        }

        /// <summary>
        /// delete and rebuild target DB without a prompt
        /// </summary>
        public bool ShouldDropAndRecreateTargetDB
        {
            get { return m_bDropAndRecreateTargetDB; }
            set { m_bDropAndRecreateTargetDB = value; }
        }

        public SQLConvertConfig()
        {
        }

        /// <summary>
        /// Load from standard install.xml file
        /// </summary>
        public void LoadSettings()
        {
            String sFile = System.IO.Path.Combine(m_datapath, "install.xml");
            LoadSettings(sFile);
        }

        /// <summary>
        /// Load from install.xml file
        /// </summary>
        /// <param name="ConfigFilePath">Path to config</param>
        public void LoadSettings(String ConfigFilePath)
        {
            // Both stored-settings blocks run before the file is read, so any attribute in
            // install.xml overrides them. Each block swallows every failure, and a failure partway
            // through keeps whatever fields were already assigned from that dictionary.
            try
            {
                // The SQL Server block runs first. Any of its fields it assigns stay in place even
                // if the MySQL block below fails.
                SILDictionary<String, String> dbinfo = ValvoVex.DMZ.Core.SystemSettings.DatabaseSettings(null, "SQLServer");
                m_msserver = dbinfo["Server"];
                // We could load the Database value from the SQLServer DSN below and use that as a default,
                // but besides looking a bit odd in an install, it would break upgrades in some cases where users had deviated
                // from the default value.
                m_dbname = "moveittransfer";
                m_username = dbinfo["User"];
                m_password = dbinfo["Password"];
            }
            catch { /*noop*/}
            try
            {
                //
                // Initialize MySQL Defaults from DMZ Data Source
                //
                SILDictionary<String, String> dbinfo = ValvoVex.DMZ.Core.SystemSettings.DatabaseSettings(RegUtility.GetSILRegValue("DSN"), "MySQL");
                m_myserver = dbinfo["Server"];
                m_mydb = dbinfo["Database"];
                m_myuser = dbinfo["User"];
                m_mypwd = dbinfo["Password"];
            }
            catch { /*noop*/}

            // A missing file is not an error. The stored defaults stand, SkipTables stays as it
            // was, and the mode flags keep their previous values.
            if (!File.Exists(ConfigFilePath)) return; // we're good, continue on with the upgrade

            // Load
            XmlDocument xdoc;
            try
            {
                xdoc = Xml.GetSafeNonValidatingXmlDocument(ConfigFilePath);
            }
            catch (Exception ex)
            {
                throw (ex);
            }

            // An empty document has no root element, so the stored defaults are kept and nothing
            // else in the file is read.
            if (xdoc.DocumentElement == null) return;

            //
            // Load in config settings
            //

            // Target Version
            if (xdoc.DocumentElement.HasAttribute("Version"))
            {
                // System.Version throws on a malformed value, such as "5" or "abc", and that
                // exception leaves LoadSettings.
                m_targetversion = new System.Version(xdoc.DocumentElement.GetAttribute("Version"));
            }

            // Skip Data
            foreach (XmlElement xeTable in xdoc.SelectNodes(@"/Install/SkipData/SkipTable"))
            {
                // The list is never cleared, so calling LoadSettings again appends the same names
                // a second time. A SkipTable element without a Name attribute adds an empty
                // string.
                m_skiptables.Add(xeTable.GetAttribute("Name"));
            }

            // Modes
            XmlElement xelMode = (XmlElement)xdoc.SelectSingleNode(@"/Install/Settings/Mode");
            if (xelMode != null)
            {
                // The match is exact and case-sensitive, so "true" reads as false. Once a Mode
                // element exists, a missing attribute also sets its flag to false.
                m_conmode = (xelMode.GetAttribute("Console") == "True");
                m_silentmode = (xelMode.GetAttribute("Silent") == "True");
                m_supressprompts = (xelMode.GetAttribute("NoPrompt") == "True");
            }

            // MySQL DB settings
            XmlElement xelMySQL = (XmlElement)xdoc.SelectSingleNode(@"/Install/Settings/MySQL"); // DB Server
            if (xelMySQL != null)
            {
                // Only an attribute that is present overrides the stored default. A present but
                // empty attribute does replace it, and ValidateConversion then rejects that empty
                // value.
                if (xelMySQL.HasAttribute("Server"))
                {
                    m_myserver = xelMySQL.GetAttribute("Server");
                }
                if (xelMySQL.HasAttribute("Database"))
                {
                    m_mydb = xelMySQL.GetAttribute("Database");
                }
                if (xelMySQL.HasAttribute("User"))
                {
                    m_myuser = xelMySQL.GetAttribute("User");
                }
                if (xelMySQL.HasAttribute("Password"))
                {
                    m_mypwd = xelMySQL.GetAttribute("Password");
                }
            }

            // SQL Server DB settings
            XmlElement xelDB = (XmlElement)xdoc.SelectSingleNode(@"/Install/Settings/SQLServer");
            if (xelDB != null)
            {
                // db settings
                if (xelDB.HasAttribute("Server"))
                {
                    m_msserver = xelDB.GetAttribute("Server");
                }
                if (xelDB.HasAttribute("Database"))
                {
                    m_dbname = xelDB.GetAttribute("Database");
                }
                if (xelDB.HasAttribute("Mirror"))
                {
                    m_mirror = xelDB.GetAttribute("Mirror");
                }

                // This XPath is relative, so only an Admin element directly under SQLServer is
                // read.
                XmlElement xelAdmin = (XmlElement)xelDB.SelectSingleNode("Admin");
                if (xelAdmin != null)
                {
                    if (xelAdmin.HasAttribute("AuthMode"))
                    {
                        // Any value other than exactly "Windows", an empty one included, selects
                        // SQL authentication.
                        m_msadminmode = (xelAdmin.GetAttribute("AuthMode") == "Windows") ? SQLAuthMode.Windows : SQLAuthMode.SQL;
                    }
                    if (xelAdmin.HasAttribute("User"))
                    {
                        m_msuser = xelAdmin.GetAttribute("User");
                    }
                    if (xelAdmin.HasAttribute("Password"))
                    {
                        m_mspwd = xelAdmin.GetAttribute("Password");
                    }
                }

                // This XPath is relative, so only a ValvoVex element directly under SQLServer is
                // read.
                XmlElement xelValvoVex = (XmlElement)xelDB.SelectSingleNode("ValvoVex");
                if (xelValvoVex != null)
                {
                    if (xelValvoVex.HasAttribute("AuthMode"))
                    {
                        // Any value other than exactly "Windows" selects SQL authentication.
                        m_authmode = (xelValvoVex.GetAttribute("AuthMode") == "Windows") ? SQLAuthMode.Windows : SQLAuthMode.SQL;
                    }
                    if (xelValvoVex.HasAttribute("User"))
                    {
                        m_username = xelValvoVex.GetAttribute("User");
                    }
                    if (xelValvoVex.HasAttribute("Password"))
                    {
                        m_password = xelValvoVex.GetAttribute("Password");
                    }
                }
            }
        }

        /// <summary>
        /// Validate the config
        /// </summary>
        public void ValidateConfig()
        {
            // m_targetversion stays null unless install.xml exists and its root has a Version
            // attribute, and null never equals CONFIG_VER, so this check throws whenever no
            // versioned file was loaded. The comparison is by value and counts every component:
            // "5.6" passes, but "5.6.0" fails because its build number is 0 rather than undefined.
            if (this.m_targetversion != CONFIG_VER)
                throw new System.ApplicationException(
                    "This conversion detected a config file with an unsupported version: " +
                    this.m_targetversion);

            if (!ValvoVex.DMZ.Core.VersionUtility.IsDMZVersionBetween(MIN_DMZ_VER, MAX_DMZ_VER))
                throw new System.ApplicationException(
                    "This conversion utility only supports conversions for Transfer " + m_targetversion +
                    ".  It appears you are running version " + ValvoVex.DMZ.Core.VersionUtility.QueryMaxDMZVersion());
        }

        /// <summary>
        /// Validate the conversion settings
        /// </summary>
        public void ValidateConversion()
        {
            // MySQL
            if (m_myserver.Length == 0)
                throw new System.ApplicationException("Missing name of MySQL Server");

            if (m_mydb.Length == 0)
                throw new System.ApplicationException("Missing database for MySQL Server");

            if (m_myuser.Length == 0)
                throw new System.ApplicationException("Missing user for MySQL Server");

            if (m_mypwd.Length == 0)
                throw new System.ApplicationException("Missing password for MySQL Server");

            // SQL
            if (m_msserver.Length == 0)
                throw new System.ApplicationException("Missing name of MS SQL Server");

            if (m_dbname.Length == 0)
                throw new System.ApplicationException("Missing database name for MS SQL Server");

            // With Windows authentication the admin user and password are never checked, so empty
            // values pass.
            if (m_msadminmode == SQLAuthMode.SQL)
            {
                if (m_msuser.Length == 0)
                    throw new System.ApplicationException("Missing admin user for MS SQL Server");

                if (m_mspwd.Length == 0)
                    throw new System.ApplicationException("Missing admin password for MS SQL Server");
            }

            // With Windows authentication the ValvoVex user and password are never checked.
            if (m_authmode == SQLAuthMode.SQL)
            {
                if (m_username.Length == 0)
                    throw new System.ApplicationException("Missing ValvoVex user for MS SQL Server");

                if (m_password.Length == 0)
                    throw new System.ApplicationException("Missing ValvoVex password for MS SQL Server");
            }
        }
    }
}
