/*
 * Keeps an in-memory copy of one DMZ node's settings. It reads them from the node's registry area,
 * from SystemSettings and from the Windows SCHANNEL protocol keys, and writes them back. The
 * expected order is LoadCurrentDMZ, then property setters, which set m_IsAltered, then Validate,
 * then Save. Validate throws an ApplicationException at the first bad value. Save writes only when
 * something was altered and then bumps two Update counters. Most secrets are re-encrypted only
 * when their own altered flag is set. The license methods turn a key or a key file into a list of
 * feature descriptions.
 */
using Microsoft.Win32;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.Licensing;
using SNICOMSECLib;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using System.Net;
using System.Net.Mail;
using System.ServiceProcess;

namespace ValvoVex.DMZ.Core
{
    /// <summary>
    /// Stores settings for the DMZ that are located in the registry.
    /// </summary>
    public class ConfigEditor
    {
        /// <summary>
        /// True if the configuration has been altered.
        /// </summary>
        private bool m_IsAltered;
        /// <summary>
        /// License values are read from the node's own registry values by LoadCurrentDMZ and
        /// written back unchanged by Save. LicenseKey feeds DecodeLicenseKey, and LicenseFile feeds
        /// the parameterless DecodeLicenseFile.
        /// </summary>
        private string m_LicenseKey, m_LicenseFile, m_LicenseType;
        /// <summary>
        /// The four base folders come from SystemSettings on load and are written to WebBaseDir,
        /// NonWebBaseDir, FilesBaseDir and LogsBaseDir on save. Save also builds the per-protocol
        /// log file names under m_PathLogs.
        /// </summary>
        private string m_PathWebApp;
        private string m_PathNonWeb;
        private string m_PathFiles;
        private string m_PathLogs;
        /// <summary>
        /// The Files credentials matter only when the Files folder is not local. Validate and
        /// DecodeLicenseFile mount the share with them, and Save deletes both registry values when
        /// the path is local.
        /// </summary>
        private string m_PathFilesUsername;
        private string m_PathFilesPassword;
        /// <summary>
        /// Set by the PathFilesPassword setter. Save encrypts and rewrites the Files password only
        /// when this is true and the Files path is remote.
        /// </summary>
        private bool m_IsPathFilesPasswordAltered;
        /// <summary>
        /// Validate checks the ISAPI folder as a legal path, and the database folder only when the
        /// engine is MySQL.
        /// </summary>
        private string m_PathISAPI, m_PathDatabase;
        /// <summary>
        /// Both machine URLs are stored as they are. Validate requires only the first to be an
        /// absolute http or https URL.
        /// </summary>
        private string m_URLMachine, m_URLMachine2;
        /// <summary>
        /// Read from and written to the IgnoreCertProbs DWORD under siLockFTPServer, where only the
        /// integer 1 counts as true.
        /// </summary>
        private bool m_IgnoreCertProblems;
        private string m_URLBase;
        private bool m_LocalDoc;
        /// <summary>
        /// Read from SystemSettings and stored by Save as the enum value's name string.
        /// </summary>
        private FilesystemTypes m_FilesystemType;
        /// <summary>
        /// Account, key and container come from SystemSettings. Save writes them under
        /// FSAzureBlockBlob and encrypts a non-empty key every time, not only when it changed.
        /// </summary>
        private string m_AzureBlobStorageAccount, m_AzureBlobKey, m_AzureBlobContainer;
        /// <summary>
        /// The default is 25 × 1,048,576 = 26,214,400 bytes, so three such blocks, matching the
        /// parallelism default, total 78,643,200 bytes. LoadCurrentDMZ replaces both values from
        /// SystemSettings.
        /// </summary>
        private int m_AzureBlobMaxBlockBytes = 25*1048576;  // ==> Environment.InstalledNodeCount * Parallelism must be below 100 MB
        private int m_AzureBlobParallelism = 3;
        /// <summary>
        /// Email settings are kept as strings even where numeric. The timeout is later written as a
        /// DWORD, and the port falls back to 25 on load.
        /// </summary>
        private string m_EmailServer, m_EmailTimeout, m_EmailDefaultFrom, m_EmailErrorsTo, m_EmailCriticalErrorsTo, m_EmailServerAccount, m_EmailServerPwd, m_EmailServerPort;
        /// <summary>
        /// Stored in the registry as the string 1 or 0.
        /// </summary>
        private bool m_EmailServerSSL;
        private bool m_EmailServerIgnoreCertErrors;
        /// <summary>
        /// Set by the EmailServerPwd setter so that Save re-encrypts the password, and cleared
        /// again at the end of Save.
        /// </summary>
        private bool m_IsEmailPassAltered;
        /// <summary>
        /// MySQL settings come from SystemSettings.DatabaseSettings for the DSN registry value and
        /// are saved under the MySQL subkey.
        /// </summary>
        private string m_DBEngine, m_DBMyServer, m_DBMyDatabase, m_DBMyUser, m_DBMyPassword;
        /// <summary>
        /// Set only when DBMyPassword really changes. It guards the encrypt-and-write of the MySQL
        /// password in Save and is cleared afterwards.
        /// </summary>
        private bool m_IsMyPassAltered;
        private string m_DBMyPooledConnectionString, m_DBMyNonPooledConnectionString;
        /// <summary>
        /// SQL Server settings, including the read-only dialect, come from
        /// SystemSettings.DatabaseSettings with an empty DSN. Save writes all of them except the
        /// dialect under the SQLServer subkey.
        /// </summary>
        private string m_DBMSServer, m_DBMSDatabase, m_DBMSUser, m_DBMSPassword;
        /// <summary>
        /// Set only when DBMSPassword really changes, and cleared at the end of Save.
        /// </summary>
        private bool m_IsMSPassAltered;
        private string m_DBMSPooledConnectionString, m_DBMSNonPooledConnectionString, m_DBMSDialect;
        /// <summary>
        /// These initializers hold only until LoadCurrentDMZ runs, which reads each value with its
        /// own registry fallback, for example 4194304 for the web log size rather than 4.
        /// </summary>
        private string m_DiagWebLevel = "30", m_DiagWebSize = "4";
        private bool _diagFlushOnWrite;
        /// <summary>
        /// Validate rejects a negative interval, while 0 passes.
        /// </summary>
        private int _diagFlushIntervalSeconds = 60;
        private string m_DiagFTPLevel = "3", m_DiagFTPSize = "4";
        private string m_DiagSSHLevel = "30", m_DiagSSHSize = "4";
        /// <summary>
        /// Map to SysStatsOldDays, SysStatsSleepTime and SysStatsSkipByteCountEvery. Validate only
        /// checks that none of them is an empty string.
        /// </summary>
        private string m_MiscStatRetention = "30", m_MiscStatInterval = "323", m_MiscStatSkipCount = "72";
        /// <summary>
        /// Free-form strings. Validate rejects only empty ones, and Save writes all except the IP
        /// masks as DWORDs.
        /// </summary>
        private string m_MiscIPMasks, m_MiscMaxTimeout, m_MiscMinDiskSpace, m_MiscHTTPDataTimeout;
        /// <summary>
        /// Maps a key name to its stored private key. The name (default) holds the SSHServer
        /// PrivKey value, and any other name N holds PrivKey-N.
        /// </summary>
        private SILDictionary<string, string> m_SSHServerKeys;
        /// <summary>
        /// True when reading the stored keys threw part way. While it is true, Save keeps registry
        /// PrivKey- values that are missing from m_SSHServerKeys instead of deleting them.
        /// </summary>
        private bool m_SSHServerKeysIncomplete;
        /// <summary>
        /// Derived by LoadCurrentDMZ from the (default) key only. None of these three is written
        /// back by Save.
        /// </summary>
        private string m_SSHPrivateKeyFingerPrint;
        private string m_SSHPublicKeySSH2Format, m_SSHPublicKeyOpenSSHFormat;
        /// <summary>
        /// SSH binding settings (port, a single IP address and an alternate bindings list) are all
        /// read from the SSHServer subkey. An empty stored address becomes 0.0.0.0.
        /// </summary>
        private string m_SSHPort;
        private string m_SSHAddress;
        private string m_SSHAltBindings;
        /// <summary>
        /// FTP ports and limits are kept as strings. Validate checks the ports with
        /// Convert.ToUInt16, and Save writes them as DWORDs.
        /// </summary>
        private string m_FTPExplicitPort, m_FTPImplicitPort, m_FTPExplicitPortCert, m_FTPImplicitPortCert, m_FTPBindToIP, m_FTPActiveDataPort, m_FTPPassiveDataPortMin, m_FTPPassiveDataPortMax, m_FTPActiveConnectionLimit;
        private bool m_FTPEnforcePassivePortRange, m_FTPRequirePassiveTransfers, m_FTPAllowCCC;
        /// <summary>
        /// The default certificate is identified by issuer and serial. The serial is held in the
        /// order shown to the user and passes through ReverseHexString on both load and save.
        /// </summary>
        private string m_FTPCertDefaultIssuer;
        private string m_FTPCertDefaultSerial;
        private string m_FTPCertAlt;
        /// <summary>
        /// NAT and plaintext-authentication switches are stored as 1/0 DWORDs and their address
        /// lists as strings, all under siLockFTPServer.
        /// </summary>
        private bool m_NATNonSecure;
        private string m_NATAddressMap;
        private bool m_AllowNonSecure;
        private string m_NonSecureMap;
        /// <summary>
        /// Gateway settings come from SystemSettings, with numeric ports turned into strings, and
        /// are saved under the Gateway subkey. The initializers apply only before LoadCurrentDMZ.
        /// </summary>
        private bool m_GatewayEnabled;
        private string m_GatewaySSHPort = "10022", m_GatewayHostName, m_GatewayHostKeyFingerprint;
        private string m_GatewaySshPrivateKey;
        /// <summary>
        /// Set by the GatewaySshPrivateKey setter. Save encrypts and writes the gateway private key
        /// only when this is true.
        /// </summary>
        private bool m_IsGatewayPrivateKeyAltered;
        private bool m_GatewaySSHEnabled;
        private string m_GatewayTunnelSSHPort = "5022";
        private bool m_GatewayFTPEnabled;
        private string m_GatewayTunnelFTPPort = "5990";
        private bool m_GatewayHTTPSEnabled;
        /// <summary>
        /// LoadCurrentDMZ fills this from SystemSettings.LocalHttpPort, and Save writes it as
        /// HTTPSTransferTunnelPort.
        /// </summary>
        private string m_GatewayTunnelHTTPSTransferPort = "443";
        /// <summary>
        /// Validate checks the start and the end separately with Convert.ToUInt16.
        /// </summary>
        private string m_GatewayTunnelHTTPSPortRangeStart = "5443", m_GatewayTunnelHTTPSPortRangeEnd = "5543";
        /// <summary>
        /// A comma-separated list of letter|name entries. It is read with a long default in
        /// LoadCurrentDMZ and saved unchanged.
        /// </summary>
        private string m_SSLCipherSuites;
        /// <summary>
        /// Protocol switches start from these initializers. LoadCurrentDMZ then replaces them with
        /// an OS-category default and finally with whatever the SCHANNEL Server keys say.
        /// </summary>
        private bool m_SSL20 = true;
        private bool m_SSL30 = true;
        private bool m_TLS10 = true;
        private bool m_TLS11;
        private bool m_TLS12;
        /// <summary>
        /// Snapshot of the five protocol switches in y|/n| form, taken at load. Save compares
        /// against it to decide whether to touch the SCHANNEL keys at all.
        /// </summary>
        private string m_SSLVersionsString;
        /// <summary>
        /// SSH algorithm preference lists in the same comma-separated letter|name form, saved under
        /// SSHServer.
        /// </summary>
        private string m_SSHCiphers, m_SSHHashFunctions, m_SSHKexAlgs;
        /// <summary>
        /// True if the configuration has been altered and not yet saved.
        /// </summary>
        public bool IsAltered
        {
            get { return m_IsAltered; }
        }
        /// <summary>
        /// License Key.
        /// </summary>
        public string LicenseKey
        {
            // Like every setter below, this marks the whole configuration altered even when the
            // value is unchanged, so Save will then rewrite all settings.
            set { m_LicenseKey = value; m_IsAltered = true; }
            get { return m_LicenseKey; }
        }
        /// <summary>
        /// File path to the certificate file.
        /// </summary>
        public string LicenseFile
        {
            set { m_LicenseFile = value; m_IsAltered = true; }
            get { return m_LicenseFile; }
        }
        /// <summary>
        /// Type of the license to install.
        /// </summary>
        public string LicenseType
        {
            set { m_LicenseType = value; m_IsAltered = true; }
            get { return m_LicenseType; }
        }
        /// <summary>
        /// Path to the Web App.
        /// </summary>
        public string PathWebApp
        {
            set { m_PathWebApp = value; m_IsAltered = true; }
            get { return m_PathWebApp; }
        }
        /// <summary>
        /// Path to the Non Web.
        /// </summary>
        public string PathNonWeb
        {
            set { m_PathNonWeb = value; m_IsAltered = true; }
            get { return m_PathNonWeb; }
        }
        /// <summary>
        /// Path to the Files.
        /// </summary>
        public string PathFiles
        {
            set { m_PathFiles = value; m_IsAltered = true; }
            get { return m_PathFiles; }
        }
        /// <summary>
        /// Path to the Logs.
        /// </summary>
        public string PathLogs
        {
            set { m_PathLogs = value; m_IsAltered = true; }
            get { return m_PathLogs; }
        }
        /// <summary>
        /// Username for the Files path.
        /// </summary>
        public string PathFilesUsername
        {
            set { m_PathFilesUsername = value; m_IsAltered = true; }
            get { return m_PathFilesUsername; }
        }
        /// <summary>
        /// Password for the Files path.
        /// </summary>
        public string PathFilesPassword
        {
            // Besides m_IsAltered, this flags the password itself so that Save re-encrypts it when
            // the Files path is remote. Assigning the same value still counts as a change.
            set { m_PathFilesPassword = value; m_IsPathFilesPasswordAltered = true; m_IsAltered = true; }
            get { return m_PathFilesPassword; }
        }
        /// <summary>
        /// Path to the ISAPI.
        /// </summary>
        public string PathISAPI
        {
            set { m_PathISAPI = value; m_IsAltered = true; }
            get { return m_PathISAPI; }
        }
        /// <summary>
        /// Path to the Database.
        /// </summary>
        public string PathDatabase
        {
            set { m_PathDatabase = value; m_IsAltered = true; }
            get { return m_PathDatabase; }
        }
        /// <summary>
        /// Internal URL to the machine.
        /// </summary>
        public string URLMachine
        {
            // Saved as URLMachine. Validate requires an absolute http or https URL here.
            set { m_URLMachine = value; m_IsAltered = true; }
            get { return m_URLMachine; }
        }
        /// <summary>
        /// Internal URL to the machine.
        /// </summary>
        public string URLMachine2
        {
            set { m_URLMachine2 = value; m_IsAltered = true; }
            get { return m_URLMachine2; }
        }
        /// <summary>
        /// True if the DMZ should ignore certificate problems.
        /// </summary>
        public bool IgnoreMachineCertProblems
        {
            set { m_IgnoreCertProblems = value; m_IsAltered = true; }
            get { return m_IgnoreCertProblems; }
        }
        /// <summary>
        /// External URL to the machine.
        /// </summary>
        public string URLBase
        {
            // Saved as URLHuman. Validate requires an absolute http or https URL here too.
            set { m_URLBase = value; m_IsAltered = true; }
            get { return m_URLBase; }
        }
        /// <summary>
        /// File system type for file content.
        /// </summary>
        public FilesystemTypes FilesystemType {
            set { m_FilesystemType = value; m_IsAltered = true; }
            get { return m_FilesystemType; }
        }
        /// <summary>
        /// Azure Blob Storage Account.
        /// </summary>
        public string AzureBlobAccount
        {
            set { m_AzureBlobStorageAccount = value; m_IsAltered = true; }
            get { return m_AzureBlobStorageAccount; }
        }
        /// <summary>
        /// Azure Blob Storage Key.
        /// </summary>
        public string AzureBlobKey
        {
            set { m_AzureBlobKey = value; m_IsAltered = true; }
            get { return m_AzureBlobKey; }
        }
        /// <summary>
        /// Azure Blob Storage Container.
        /// </summary>
        public string AzureBlobContainer
        {
            set { m_AzureBlobContainer = value; m_IsAltered = true; }
            get { return m_AzureBlobContainer; }
        }
        /// <summary>
        /// True if the appliance should display documentation from a local consolidated source
        /// </summary>
        public bool LocalDoc
        {
            set { m_LocalDoc = value; m_IsAltered = true; }
            get { return m_LocalDoc; }
        }
        /// <summary>
        /// SMTP server for email notifications.
        /// </summary>
        public string EmailServer
        {
            // An empty server string makes Validate skip every email address check.
            set { m_EmailServer = value; m_IsAltered = true; }
            get { return m_EmailServer; }
        }
        /// <summary>
        /// Email address for notification of errors.
        /// </summary>
        public string EmailErrorsTo
        {
            // Comma-separated. When a server is set, Validate requires at least one entry and
            // checks each one.
            set { m_EmailErrorsTo = value; m_IsAltered = true; }
            get { return m_EmailErrorsTo; }
        }
        /// <summary>
        /// Email address for notification of critical errors.
        /// </summary>
        public string EmailCriticalErrorsTo
        {
            set { m_EmailCriticalErrorsTo = value; m_IsAltered = true; }
            get { return m_EmailCriticalErrorsTo; }
        }
        /// <summary>
        /// Timeout in seconds.
        /// </summary>
        public string EmailTimeout
        {
            set { m_EmailTimeout = value; m_IsAltered = true; }
            get { return m_EmailTimeout; }
        }
        /// <summary>
        /// Default email sender address.
        /// </summary>
        public string EmailDefaultFrom
        {
            set { m_EmailDefaultFrom = value; m_IsAltered = true; }
            get { return m_EmailDefaultFrom; }
        }
        /// <summary>
        /// Username to the SMTP server.
        /// </summary>
        public string EmailServerAccount
        {
            set { m_EmailServerAccount = value; m_IsAltered = true; }
            get { return m_EmailServerAccount; }
        }
        /// <summary>
        /// Password to the SMTP server.
        /// </summary>
        public string EmailServerPwd
        {
            // Also flags the password so that Save re-encrypts it. An empty string is saved as an
            // empty value rather than being encrypted.
            set { m_EmailServerPwd = value; m_IsAltered = true; m_IsEmailPassAltered = true; }
            get { return m_EmailServerPwd; }
        }
        /// <summary>
        /// SMTP server alternate transport port.
        /// </summary>
        public string EmailServerPort
        {
            set { m_EmailServerPort = value; m_IsAltered = true; }
            get { return m_EmailServerPort; }
        }
        /// <summary>
        /// Use SSL with SMTP server.
        /// </summary>
        public bool EmailServerSSL
        {
            set { m_EmailServerSSL = value; m_IsAltered = true; }
            get { return m_EmailServerSSL; }
        }
        /// <summary>
        /// On SSL negotiation ignore certificate errors.
        /// </summary>
        public bool EmailServerIgnoreCertErrors
        {
            set { m_EmailServerIgnoreCertErrors = value; m_IsAltered = true; }
            get { return m_EmailServerIgnoreCertErrors; }
        }
        /// <summary>
        /// The database engine this node talks to
        /// </summary>
        public string DBEngine
        {
            // Validate knows only MySQL and SQLServer. The load falls back to MySQL when nothing
            // is stored.
            set { m_DBEngine = value; m_IsAltered = true; }
            get { return m_DBEngine; }
        }
        /// <summary>
        /// Database server specification for MySQL.
        /// </summary>
        public string DBMyServer
        {
            set { m_DBMyServer = value; m_IsAltered = true; }
            get { return m_DBMyServer; }
        }
        /// <summary>
        /// Database name for MySQL.
        /// </summary>
        public string DBMyDatabase
        {
            set { m_DBMyDatabase = value; m_IsAltered = true; }
            get { return m_DBMyDatabase; }
        }
        /// <summary>
        /// Username for the database for MySQL.
        /// </summary>
        public string DBMyUser
        {
            set { m_DBMyUser = value; m_IsAltered = true; }
            get { return m_DBMyUser; }
        }
        /// <summary>
        /// Password for the database for MySQL.
        /// </summary>
        public string DBMyPassword
        {
            // Only a different value marks anything. Writing back the loaded password leaves both
            // flags false, so Save keeps the stored MySQL password as it is.
            set { if (m_DBMyPassword != value) { m_DBMyPassword = value; m_IsMyPassAltered = true; m_IsAltered = true; } }
            get { return m_DBMyPassword; }
        }
        /// <summary>
        /// Pooled Connection String for MySQL.
        /// </summary>
        public string DBMyPooledConnectionString
        {
            set { m_DBMyPooledConnectionString = value; m_IsAltered = true; }
            get { return m_DBMyPooledConnectionString; }
        }
        /// <summary>
        /// Non Pooled Connection String for MySQL.
        /// </summary>
        public string DBMyNonPooledConnectionString
        {
            set { m_DBMyNonPooledConnectionString = value; m_IsAltered = true; }
            get { return m_DBMyNonPooledConnectionString; }
        }
        /// <summary>
        /// Database server specification for SQL Server.
        /// </summary>
        public string DBMSServer
        {
            set { m_DBMSServer = value; m_IsAltered = true; }
            get { return m_DBMSServer; }
        }
        /// <summary>
        /// Database name for SQL Server.
        /// </summary>
        public string DBMSDatabase
        {
            set { m_DBMSDatabase = value; m_IsAltered = true; }
            get { return m_DBMSDatabase; }
        }
        /// <summary>
        /// Username for the database for SQL Server.
        /// </summary>
        public string DBMSUser
        {
            set { m_DBMSUser = value; m_IsAltered = true; }
            get { return m_DBMSUser; }
        }
        /// <summary>
        /// Password for the database for SQL Server.
        /// </summary>
        public string DBMSPassword
        {
            // Same change test as DBMyPassword: an equal value sets neither m_IsAltered nor
            // m_IsMSPassAltered.
            set { if (m_DBMSPassword != value) { m_DBMSPassword = value; m_IsAltered = true; m_IsMSPassAltered = true; } }
            get { return m_DBMSPassword; }
        }
        /// <summary>
        /// Pooled Connection String for SQL Server.
        /// </summary>
        public string DBMSPooledConnectionString
        {
            set { m_DBMSPooledConnectionString = value; m_IsAltered = true; }
            get { return m_DBMSPooledConnectionString; }
        }
        /// <summary>
        /// SQL Server Dialect
        /// </summary>
        /// <remarks>Read-only</remarks>
        public string DBMSDialect
        {
            // Has no setter. It is filled only by LoadCurrentDMZ from the Dialect entry of the SQL
            // Server settings and is not written by Save.
            get { return m_DBMSDialect; }
        }
        /// <summary>
        /// Non Pooled Connection String for SQL Server.
        /// </summary>
        public string DBMSNonPooledConnectionString
        {
            set { m_DBMSNonPooledConnectionString = value; m_IsAltered = true; }
            get { return m_DBMSNonPooledConnectionString; }
        }
        /// <summary>
        /// Web Log Level.
        /// </summary>
        public string DiagWebLevel
        {
            set { m_DiagWebLevel = value; m_IsAltered = true; }
            get { return m_DiagWebLevel; }
        }
        /// <summary>
        /// Web Log Size.
        /// </summary>
        public string DiagWebSize
        {
            set { m_DiagWebSize = value; m_IsAltered = true; }
            get { return m_DiagWebSize; }
        }
        /// <summary>
        /// Whether to flush on write or not
        /// </summary>
        public bool DiagFlushOnWrite
        {
            set { _diagFlushOnWrite = value; m_IsAltered = true; }
            get { return _diagFlushOnWrite; }
        }
        /// <summary>
        /// Flush interval seconds
        /// </summary>
        public int DiagFlushIntervalSeconds
        {
            set { _diagFlushIntervalSeconds = value; m_IsAltered = true; }
            get { return _diagFlushIntervalSeconds; }
        }
        /// <summary>
        /// FTP/SSH Log Level.
        /// </summary>
        public string DiagFTPLevel
        {
            set { m_DiagFTPLevel = value; m_IsAltered = true; }
            get { return m_DiagFTPLevel; }
        }
        /// <summary>
        /// FTP/SSH Log Size.
        /// </summary>
        public string DiagFTPSize
        {
            set { m_DiagFTPSize = value; m_IsAltered = true; }
            get { return m_DiagFTPSize; }
        }
        /// <summary>
        /// SSH Log Level.
        /// </summary>
        public string DiagSSHLevel
        {
            set { m_DiagSSHLevel = value; m_IsAltered = true; }
            get { return m_DiagSSHLevel; }
        }
        /// <summary>
        /// SSH Log Size.
        /// </summary>
        public string DiagSSHSize
        {
            set { m_DiagSSHSize = value; m_IsAltered = true; }
            get { return m_DiagSSHSize; }
        }

        /// <summary>
        /// Statistics retention, read from SysStatsOldDays (fallback 30) and saved as a DWORD.
        /// Validate only rejects an empty string.
        /// </summary>
        public string MiscStatRetention
        {
            set { m_MiscStatRetention = value; m_IsAltered = true; }
            get { return m_MiscStatRetention; }
        }
        /// <summary>
        /// Statistics interval, read from SysStatsSleepTime (fallback 323) and saved as a DWORD.
        /// </summary>
        public string MiscStatInterval
        {
            set { m_MiscStatInterval = value; m_IsAltered = true; }
            get { return m_MiscStatInterval; }
        }
        /// <summary>
        /// Read from SysStatsSkipByteCountEvery (fallback 72) and saved as a DWORD.
        /// </summary>
        public string MiscStatSkipCount
        {
            set { m_MiscStatSkipCount = value; m_IsAltered = true; }
            get { return m_MiscStatSkipCount; }
        }
        /// <summary>
        /// The IP masks that tells us which addresses not to look up in DNS.
        /// </summary>
        public string MiscIPMasks
        {
            set { m_MiscIPMasks = value; m_IsAltered = true; }
            get { return m_MiscIPMasks; }
        }
        /// <summary>
        /// Max Session Timeout.
        /// </summary>
        public string MiscMaxTimeout
        {
            set { m_MiscMaxTimeout = value; m_IsAltered = true; }
            get { return m_MiscMaxTimeout; }
        }
        /// <summary>
        /// HTTP Data Timeout.
        /// </summary>
        public string MiscHTTPDataTimeout
        {
            set { m_MiscHTTPDataTimeout = value; m_IsAltered = true; }
            get { return m_MiscHTTPDataTimeout; }
        }
        /// <summary>
        /// Minimum Free Space Available.
        /// </summary>
        public string MiscMinDiskSpace
        {
            set { m_MiscMinDiskSpace = value; m_IsAltered = true; }
            get { return m_MiscMinDiskSpace; }
        }
        /// <summary>
        /// SSH server public key.
        /// </summary>
        public SILDictionary<string, string> SSHServerKeys
        {
            // Replacing the dictionary clears the incomplete flag, so Save will delete every
            // registry PrivKey-N value whose N is not a key here. For example, a dictionary
            // holding only (default) and backup removes PrivKey-old.
            set { m_SSHServerKeys = value; m_SSHServerKeysIncomplete = false; m_IsAltered = true; }
            get { return m_SSHServerKeys; }
        }
        /// <summary>
        /// SSH server public key fingerprint.
        /// </summary>
        /// <remarks>Value set by LoadCurrentDMZ.</remarks>
        public string SSHPrivateKeyFingerPrint
        {
            // Read-only. It is computed in LoadCurrentDMZ from the SSH2 text of the (default) key
            // before that text's line breaks are converted.
            get { return m_SSHPrivateKeyFingerPrint; }
        }
        /// <summary>
        /// SSH server public key in SSH2 format.
        /// </summary>
        /// <remarks>Value set by LoadCurrentDMZ.</remarks>
        public string SSHPublicKeySSH2Format
        {
            get { return m_SSHPublicKeySSH2Format; }
        }
        /// <summary>
        /// SSH server public key in OpenSSH format.
        /// </summary>
        /// <remarks>Value set by LoadCurrentDMZ.</remarks>
        public string SSHPublicKeyOpenSSHFormat
        {
            get { return m_SSHPublicKeyOpenSSHFormat; }
        }
        /// <summary>
        /// IP port to bind to for the SSH protocol.
        /// </summary>
        public string SSHPort
        {
            set { m_SSHPort = value; m_IsAltered = true; }
            get { return m_SSHPort; }
        }
        /// <summary>
        /// IP address to bind to for the SSH protocol.
        /// </summary>
        public string SSHAddress
        {
            set { m_SSHAddress = value; m_IsAltered = true; }
            get { return m_SSHAddress; }
        }
        /// <summary>
        /// IP port and address list on which to bind to for the SSH protocol.
        /// </summary>
        public string SSHAltBindings
        {
            set { m_SSHAltBindings = value; m_IsAltered = true; }
            get { return m_SSHAltBindings; }
        }
        /// <summary>
        /// Issuer to identify as default certificate to use for FTP.
        /// </summary>
        public string FTPCertDefaultIssuer
        {
            set { m_FTPCertDefaultIssuer = value; m_IsAltered = true; }
            get { return m_FTPCertDefaultIssuer; }
        }
        /// <summary>
        /// Serial number of certificate to identify as default certificate to use for FTP.
        /// </summary>
        public string FTPCertDefaultSerial
        {
            set { m_FTPCertDefaultSerial = value; m_IsAltered = true; }
            // Held in the order the user sees. Save reverses it with ReverseHexString and passes
            // it through AddSpaces(2) before writing CertSerial.
            get { return m_FTPCertDefaultSerial; }
        }
        /// <summary>
        /// Alternate certifictes (IPs and certificates listing).
        /// </summary>
        public string FTPCertAlt
        {
            set { m_FTPCertAlt = value; m_IsAltered = true; }
            get { return m_FTPCertAlt; }
        }
        /// <summary>
        /// Address NAT translations may behave without SSL or MS encrypted authentication.
        /// </summary>
        public bool NATNonSecure
        {
            set { m_NATNonSecure = value; m_IsAltered = true; }
            get { return m_NATNonSecure; }
        }
        /// <summary>
        /// Address and port NAT pairings for outside access.
        /// </summary>
        public string NATAddressMap
        {
            set { m_NATAddressMap = value; m_IsAltered = true; }
            get { return m_NATAddressMap; }
        }
        /// <summary>
        /// True to allow plaintext authentication.
        /// </summary>
        public bool AllowNonSecure
        {
            set { m_AllowNonSecure = value; m_IsAltered = true; }
            get { return m_AllowNonSecure; }
        }
        /// <summary>
        /// Listing of IPs that may perform plaintext authentication.
        /// </summary>
        public string NonSecureMap
        {
            set { m_NonSecureMap = value; m_IsAltered = true; }
            get { return m_NonSecureMap; }
        }
        /// <summary>
        /// Port to use for FTP command channel.
        /// </summary>
        public string FTPExplicitPort
        {
            set { m_FTPExplicitPort = value; m_IsAltered = true; }
            get { return m_FTPExplicitPort; }
        }
        /// <summary>
        /// Port to use for FTP command channel.
        /// </summary>
        public string FTPImplicitPort
        {
            set { m_FTPImplicitPort = value; m_IsAltered = true; }
            get { return m_FTPImplicitPort; }
        }
        /// <summary>
        /// Port to use for FTP command channel with client certificate.
        /// </summary>
        public string FTPExplicitPortCert
        {
            set { m_FTPExplicitPortCert = value; m_IsAltered = true; }
            get { return m_FTPExplicitPortCert; }
        }
        /// <summary>
        /// Port to use for FTP command channel with client certificate.
        /// </summary>
        public string FTPImplicitPortCert
        {
            set { m_FTPImplicitPortCert = value; m_IsAltered = true; }
            get { return m_FTPImplicitPortCert; }
        }
        /// <summary>
        /// IP address to bind to for the FTP protocol.
        /// </summary>
        public string FTPBindToIP
        {
            set { m_FTPBindToIP = value; m_IsAltered = true; }
            get { return m_FTPBindToIP; }
        }
        /// <summary>
        /// Port to use for outgoing FTP data channel.
        /// </summary>
        public string FTPActiveDataPort
        {
            set { m_FTPActiveDataPort = value; m_IsAltered = true; }
            get { return m_FTPActiveDataPort; }
        }
        /// <summary>
        /// Port to use for incoming FTP data channel. (Low range)
        /// </summary>
        public string FTPPassiveDataPortMin
        {
            set { m_FTPPassiveDataPortMin = value; m_IsAltered = true; }
            // Validate requires PassiveDataPortMax minus this value to be at least 3.
            get { return m_FTPPassiveDataPortMin; }
        }
        /// <summary>
        /// Port to use for incoming FTP data channel. (High range)
        /// </summary>
        public string FTPPassiveDataPortMax
        {
            set { m_FTPPassiveDataPortMax = value; m_IsAltered = true; }
            get { return m_FTPPassiveDataPortMax; }
        }
        /// <summary>
        /// Maximum number of concurrent active data connections.
        /// </summary>
        public string FTPActiveConnectionLimit
        {
            set { m_FTPActiveConnectionLimit = value; m_IsAltered = true; }
            get { return m_FTPActiveConnectionLimit; }
        }
        /// <summary>
        /// True to restrict passive connections to the passive port range.
        /// </summary>
        public bool FTPEnforcePassivePortRange
        {
            set { m_FTPEnforcePassivePortRange = value; m_IsAltered = true; }
            get { return m_FTPEnforcePassivePortRange; }
        }
        /// <summary>
        /// True if all transfers are passive.
        /// </summary>
        public bool FTPRequirePassiveTransfers
        {
            set { m_FTPRequirePassiveTransfers = value; m_IsAltered = true; }
            get { return m_FTPRequirePassiveTransfers; }
        }
        /// <summary>
        /// True to allow clearing the command channel.
        /// </summary>
        /// <remarks>CCC = Clear Command Channel</remarks>
        public bool FTPAllowCCC
        {
            set { m_FTPAllowCCC = value; m_IsAltered = true; }
            get { return m_FTPAllowCCC; }
        }
        /// <summary>
        /// List of SSL ciphersuites according to preference.
        /// </summary>
        public string SSLCipherSuites
        {
            set { m_SSLCipherSuites = value; m_IsAltered = true; }
            get { return m_SSLCipherSuites; }
        }
        /// <summary>
        /// True to enable SSL 2.0.
        /// </summary>
        public bool SSL20
        {
            // Protocol switches reach Windows only through Save, which writes the SCHANNEL keys
            // when any of the five differs from the load snapshot.
            set { m_SSL20 = value; m_IsAltered = true; }
            get { return m_SSL20; }
        }
        /// <summary>
        /// True to enable SSL 3.0.
        /// </summary>
        public bool SSL30
        {
            set { m_SSL30 = value; m_IsAltered = true; }
            get { return m_SSL30; }
        }
        /// <summary>
        /// True to enable TLS 1.0.
        /// </summary>
        public bool TLS10
        {
            set { m_TLS10 = value; m_IsAltered = true; }
            get { return m_TLS10; }
        }
        /// <summary>
        /// True to enable TLS 1.1.
        /// </summary>
        public bool TLS11
        {
            set { m_TLS11 = value; m_IsAltered = true; }
            get { return m_TLS11; }
        }
        /// <summary>
        /// True to enable TLS 1.2.
        /// </summary>
        public bool TLS12
        {
            set { m_TLS12 = value; m_IsAltered = true; }
            get { return m_TLS12; }
        }
        /// <summary>
        /// List of SSH ciphers according to preference.
        /// </summary>
        public string SSHCiphers
        {
            set { m_SSHCiphers = value; m_IsAltered = true; }
            get { return m_SSHCiphers; }
        }
        /// <summary>
        /// List of SSH hash functions according to preference.
        /// </summary>
        public string SSHHashFunctions
        {
            set { m_SSHHashFunctions = value; m_IsAltered = true; }
            get { return m_SSHHashFunctions; }
        }
        /// <summary>
        /// List of SSH kex algorithms according to preference.
        /// </summary>
        public string SSHKexAlgs
        {
            set { m_SSHKexAlgs = value; m_IsAltered = true; }
            get { return m_SSHKexAlgs; }
        }
        /// <summary>
        /// Whether the gateway is configured or not.
        /// </summary>
        public bool GatewayEnabled
        {
            // Validate checks every gateway port even when this is false.
            set { m_GatewayEnabled = value; m_IsAltered = true; }
            get { return m_GatewayEnabled; }
        }
        /// <summary>
        /// The SSH port to communicate with the Gateway.
        /// </summary>
        public string GatewaySSHPort
        {
            set { m_GatewaySSHPort = value; m_IsAltered = true; }
            get { return m_GatewaySSHPort; }
        }
        /// <summary>
        /// The host name of the Gateway.
        /// </summary>
        public string GatewayHostName
        {
            set { m_GatewayHostName = value; m_IsAltered = true; }
            get { return m_GatewayHostName; }
        }
        /// <summary>
        /// The host key fingerprint of the Gateway.
        /// </summary>
        public string GatewayHostKeyFingerprint
        {
            set { m_GatewayHostKeyFingerprint = value; m_IsAltered = true; }
            get { return m_GatewayHostKeyFingerprint; }
        }
        /// <summary>
        /// The SSH private key for the Gateway.
        /// </summary>
        public string GatewaySshPrivateKey
        {
            // Flags the key for re-encryption in Save. A null or empty key is written as an empty
            // string.
            set { m_GatewaySshPrivateKey = value; m_IsGatewayPrivateKeyAltered = true; m_IsAltered = true; }
            get { return m_GatewaySshPrivateKey; }
        }
        /// <summary>
        /// The beginning port number in the range allocated for Gateway HTTPS tunnels.
        /// </summary>
        public string GatewayTunnelHTTPSPortRangeStart
        {
            set { m_GatewayTunnelHTTPSPortRangeStart = value; m_IsAltered = true; }
            get { return m_GatewayTunnelHTTPSPortRangeStart; }
        }
        /// <summary>
        /// The ending port number in the range allocated for Gateway HTTPS tunnels.
        /// </summary>
        public string GatewayTunnelHTTPSPortRangeEnd
        {
            set { m_GatewayTunnelHTTPSPortRangeEnd = value; m_IsAltered = true; }
            get { return m_GatewayTunnelHTTPSPortRangeEnd; }
        }
        /// <summary>
        /// The port for the Gateway HTTPS transfer tunnel.
        /// </summary>
        public string GatewayTunnelHTTPSTransferPort
        {
            set { m_GatewayTunnelHTTPSTransferPort = value; m_IsAltered = true; }
            get { return m_GatewayTunnelHTTPSTransferPort; }
        }
        /// <summary>
        /// The port for the Gateway FTP tunnel.
        /// </summary>
        public string GatewayTunnelFTPPort
        {
            set { m_GatewayTunnelFTPPort = value; m_IsAltered = true; }
            get { return m_GatewayTunnelFTPPort; }
        }
        /// <summary>
        /// The port for the Gateway SSH tunnel.
        /// </summary>
        public string GatewayTunnelSSHPort
        {
            set { m_GatewayTunnelSSHPort = value; m_IsAltered = true; }
            get { return m_GatewayTunnelSSHPort; }
        }
        /// <summary>
        /// True if SSH traffic should be tunneled.
        /// </summary>
        public bool GatewaySSHEnabled
        {
            set { m_GatewaySSHEnabled = value; m_IsAltered = true; }
            get { return m_GatewaySSHEnabled; }
        }
        /// <summary>
        /// True if FTP traffic should be tunneled.
        /// </summary>
        public bool GatewayFTPEnabled
        {
            set { m_GatewayFTPEnabled = value; m_IsAltered = true; }
            get { return m_GatewayFTPEnabled; }
        }
        /// <summary>
        /// True if HTTPS traffic should be tunneled.
        /// </summary>
        public bool GatewayHTTPSEnabled
        {
            set { m_GatewayHTTPSEnabled = value; m_IsAltered = true; }
            get { return m_GatewayHTTPSEnabled; }
        }

        /// <summary>
        /// Computes the setting for one protocol that belongs to the registry entry for ValvoVex SSLVersions
        /// at HKEY_LOCAL_MACHINE\SOFTWARE\ValvoVex DMZ, value name SSLVersions. An example value is 
        ///     y|SSL20,y|SSL30,y|TLS10,n|TLS11,n|TLS12
        /// where the first character of each item indicates whether the protocol is enabled or disabled.
        /// </summary>
        /// <param name="bEnabled">True or false, whether this SSL version is enabled or not</param>
        /// <param name="CipherString">e.g., "SSL20"</param>
        /// <returns>e.g., "y|SSL20"</returns>
        private string ComputeOneSSLVersionString(bool bEnabled, string CipherString)
        {
            // Example: (false, "TLS12") gives n|TLS12. ComputeSSLVersionsString joins five of
            // these with commas.
            return (bEnabled ? "y" : "n") + "|" + CipherString;
        }
        /// <summary>
        /// This function computes the registry entry for ValvoVex SSLVersions at
        /// HKEY_LOCAL_MACHINE\SOFTWARE\ValvoVex DMZ, value name SSLVersions.
        /// An example value is 
        ///     y|SSL20,y|SSL30,y|TLS10,n|TLS11,n|TLS12
        /// where the first character of each item indicates whether the protocol is enabled or disabled
        /// </summary>
        /// <param name="bSSL20">True or false, whether SSL 2.0 is enabled or not</param>
        /// <param name="bSSL30">True or false, whether SSL 3.0 is enabled or not</param>
        /// <param name="bTLS10">True or false, whether TLS 1.0 is enabled or not</param>
        /// <param name="bTLS11">True or false, whether TLS 1.1 is enabled or not</param>
        /// <param name="bTLS12">True or false, whether TLS 1.2 is enabled or not</param>
        public string ComputeSSLVersionsString(bool bSSL20, bool bSSL30, bool bTLS10, bool bTLS11, bool bTLS12) 
        {
            // Uses the fixed order SSL20, SSL30, TLS10, TLS11, TLS12. For example, (false, false,
            // true, true, true) yields n|SSL20,n|SSL30,y|TLS10,y|TLS11,y|TLS12. Save compares such
            // strings, so changing the order or the names would make every Save look like a
            // protocol change.
            return ComputeOneSSLVersionString(bSSL20, "SSL20") + "," +
                    ComputeOneSSLVersionString(bSSL30, "SSL30") + "," +
                    ComputeOneSSLVersionString(bTLS10, "TLS10") + "," +
                    ComputeOneSSLVersionString(bTLS11, "TLS11") + "," +
                    ComputeOneSSLVersionString(bTLS12, "TLS12");
        }

        /// <summary>
        /// This function computes whether the protocol is enabled or not according to the operating system. The
        /// 'Enabled' value overrides the 'DisabledByDefault' value; if neither is found in the registry, the
        /// given default value for the operating system is returned.
        /// </summary>
        /// <param name="protocol">The SCHANNEL protocol name, e.g., "TLS 1.2".</param>
        /// <param name="defaultprotocol">The value to assume if the registry does not specify the protocol</param>
        public bool ComputeSChannelProtocol(string protocol, bool defaultprotocol)
        {
            // Check for 'Enabled' value
            if (RegUtility.OSRegValueExists(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + protocol + @"\Server", "Enabled"))
            {
                // Only the Server subkey is read, although SaveSSLVersionSetting writes both
                // Server and Client. An existing Enabled value decides on its own: Enabled 0
                // returns false even when DisabledByDefault is also 0.
                int value = RegUtility.GetOSIntRegValueDef(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + protocol + @"\Server", "Enabled", 0);
                return value != 0;
            }

            // Check for 'DisabledByDefault' value, note the negation of the value
            if (RegUtility.OSRegValueExists(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + protocol + @"\Server", "DisabledByDefault"))
            {
                // Reached only when Enabled is absent. DisabledByDefault 0 means enabled and any
                // other value means disabled, so DisabledByDefault 1 returns false.
                int value = RegUtility.GetOSIntRegValueDef(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + protocol + @"\Server", "DisabledByDefault", 0);
                return value == 0;
            }

            // Neither value is present, so the caller's default, the OS-category value in
            // LoadCurrentDMZ, stands.
            return defaultprotocol;
        }

        /// <summary>
        /// Loads the settings from the current DMZ configuration.
        /// </summary>
        public void LoadCurrentDMZ()
        {
            // Must be the same key that Save passes to Encrypt, otherwise the stored email
            // password cannot be decrypted here.
            string sEncryptionKey = "<encryption-key>";
            // With null as the fallback, a null license type or file is replaced below by 1 and by
            // an empty string. The key gets no such replacement and may stay null.
            m_LicenseType = RegUtility.GetSILRegValueDef("LicenseType", null);
            m_LicenseFile = RegUtility.GetSILRegValueDef("LicenseFile", null);
            m_LicenseKey = RegUtility.GetSILRegValueDef("LicenseKey", null);
            if (m_LicenseType == null) m_LicenseType = "1";
            if (m_LicenseFile == null) m_LicenseFile = "";
            // Folder paths and Files credentials come from SystemSettings. Save writes them back
            // to WebBaseDir, NonWebBaseDir, FilesBaseDir, LogsBaseDir and the FilesBaseDir
            // credential values.
            m_PathWebApp = SystemSettings.WebRoot;
            m_PathNonWeb = SystemSettings.NonWebRoot;
            m_PathFiles = SystemSettings.FilesBaseDir;
            m_PathLogs = SystemSettings.LogsBaseDir;
            m_PathFilesUsername = SystemSettings.FilesBaseDirUsername;
            m_PathFilesPassword = SystemSettings.FilesBaseDirPassword;
            m_PathDatabase = RegUtility.GetSILRegValueDef("MySQLDir", null);
            m_PathISAPI = RegUtility.GetSILRegValueDef("ISAPIDir", null);
            m_URLMachine = RegUtility.GetSILRegValueDef("URLMachine", null);
            m_URLMachine2 = RegUtility.GetSILRegValueDef("URLMachine2", null);
            m_URLBase = RegUtility.GetSILRegValueDef("URLHuman", null);
            // Only the exact string 1 counts as true. Any other stored text, including true, gives
            // false.
            m_LocalDoc = (RegUtility.GetSILRegValueDef("LocalDoc", "0") == "1");
            // An integer read under siLockFTPServer: only 1 is true, and 2 or any other number is
            // false.
            m_IgnoreCertProblems = (RegUtility.GetSILRegIntValue("siLockFTPServer", "IgnoreCertProbs", 0) == 1);
            m_FilesystemType = SystemSettings.FilesystemType;
            m_AzureBlobStorageAccount = SystemSettings.AzureBlobStorageAccount;
            m_AzureBlobKey = SystemSettings.AzureBlobKey;
            m_AzureBlobContainer = SystemSettings.AzureBlobContainer;
            m_AzureBlobMaxBlockBytes = SystemSettings.AzureBlobMaxBlockBytes;
            m_AzureBlobParallelism = SystemSettings.AzureBlobParallelism;
            m_EmailServer = RegUtility.GetSILRegValueDef("EmailServer", null);
            m_EmailTimeout = RegUtility.GetSILRegValueDef("EmailServerConnectionTimeout", "30");
            m_EmailDefaultFrom = RegUtility.GetSILRegValueDef("EmailAddrAutomation", null);
            m_EmailErrorsTo = RegUtility.GetSILRegValueDef("EmailAddrForErrors", null);
            m_EmailCriticalErrorsTo = RegUtility.GetSILRegValueDef("EmailAddrForCriticalErrors", null);
            m_EmailServerAccount = RegUtility.GetSILRegValueDef("EmailServerAccount", null);
            // Stored encrypted. It is decrypted only when non-empty, so an empty or null result
            // stays as read.
            m_EmailServerPwd = RegUtility.GetSILRegValueDef("EmailServerPwd", null);
            if (!string.IsNullOrEmpty(m_EmailServerPwd))
                m_EmailServerPwd = EncryptUtility.Decrypt(m_EmailServerPwd, sEncryptionKey);
            m_EmailServerPort = RegUtility.GetSILRegValueDef("EmailServerPort", "25");
            m_EmailServerSSL = RegUtility.GetSILRegValueDef("EmailServerSSL", "0") == "1";
            m_EmailServerIgnoreCertErrors = RegUtility.GetSILRegValueDef("EmailServerIgnoreCertErrors", "0") == "1";
            // The engine name selects which folder and database checks Validate runs. Only MySQL
            // and SQLServer have cases there.
            m_DBEngine = RegUtility.GetSILRegValueDef("DBEngine", "MySQL");
            // MySQL settings are parsed from the DSN registry value. The keys read here (Server,
            // Database, User, Password, OptionA, OptionN) are the value names Save writes under
            // the MySQL subkey.
            SILDictionary<string, string> dbSettings = SystemSettings.DatabaseSettings(RegUtility.GetSILRegValue("DSN"), "MySQL");
            m_DBMyServer = dbSettings["Server"];
            m_DBMyDatabase = dbSettings["Database"];
            m_DBMyUser = dbSettings["User"];
            m_DBMyPassword = dbSettings["Password"];
            m_DBMyPooledConnectionString = dbSettings["OptionA"];
            m_DBMyNonPooledConnectionString = dbSettings["OptionN"];
            // SQL Server settings are requested with an empty DSN. Dialect is read only here and
            // never saved.
            SILDictionary<string, string> msDbSettings = SystemSettings.DatabaseSettings(string.Empty, "SQLServer");
            m_DBMSServer = msDbSettings["Server"];
            m_DBMSDatabase = msDbSettings["Database"];
            m_DBMSUser = msDbSettings["User"];
            m_DBMSPassword = msDbSettings["Password"];
            m_DBMSPooledConnectionString = msDbSettings["OptionA"];
            m_DBMSNonPooledConnectionString = msDbSettings["OptionN"];
            m_DBMSDialect = msDbSettings["Dialect"];
            // Web log level and size come from the SNICOMLog subkey. The size fallback 4194304 is
            // 4 × 1,048,576.
            m_DiagWebLevel = RegUtility.GetSILRegValueDef("SNICOMLog", "Debug", "30");
            m_DiagWebSize = RegUtility.GetSILRegValueDef("SNICOMLog", "MaxLogFileSize", "4194304");
            // FlushOnWrite is a DWORD. The fallback Convert.ToInt32(false) is 0, and
            // Convert.ToBoolean maps 0 to false and any other integer, such as 2, to true.
            _diagFlushOnWrite = Convert.ToBoolean(RegUtility.GetSILRegIntValue("SNICOMLog", "FlushOnWrite", Convert.ToInt32(false)));
            _diagFlushIntervalSeconds = RegUtility.GetSILRegIntValue("SNICOMLog", "FlushIntervalSeconds", 60);
            // FTP and SSH log settings come from their own subkeys, with level fallbacks 3 and 30
            // and the same 4194304 size fallback.
            m_DiagFTPLevel = RegUtility.GetSILRegValueDef("siLockFTPServer", "MsgLevel", "3");
            m_DiagFTPSize = RegUtility.GetSILRegValueDef("siLockFTPServer", "MaxLogSize", "4194304");
            m_DiagSSHLevel = RegUtility.GetSILRegValueDef("SSHServer", "MsgLevel", "30");
            m_DiagSSHSize = RegUtility.GetSILRegValueDef("SSHServer", "MaxLogSize", "4194304");
            m_MiscStatRetention = RegUtility.GetSILRegValueDef("SysStatsOldDays", "30");
            m_MiscStatInterval = RegUtility.GetSILRegValueDef("SysStatsSleepTime", "323");
            m_MiscStatSkipCount = RegUtility.GetSILRegValueDef("SysStatsSkipByteCountEvery", "72");
            // Added with 5.7 to tell the IP masks that should not be looked up.
            m_MiscIPMasks = RegUtility.GetSILRegValueDef("SNICOMUtil", "IPMasksToIgnoreDNS", string.Empty);
            // Fallbacks are 120 for the session timeout in minutes, 1024 for the disk warning in
            // MB and 60 for the HTTP data timeout in seconds, going by the value names.
            m_MiscMaxTimeout = RegUtility.GetSILRegValueDef("MaxSessionTimeoutMinutes", "120");
            m_MiscMinDiskSpace = RegUtility.GetSILRegValueDef("SysCheckMinDiskSpaceMB", "1024");
            m_MiscHTTPDataTimeout = RegUtility.GetSILRegValueDef("HTTPDataTimeoutSecs", "60");
            // Each load starts from an empty dictionary, so keys from a previous load do not
            // linger.
            m_SSHServerKeys = new SILDictionary<string, string>(string.Empty);
            m_SSHServerKeysIncomplete = false;
            try
            {
                // Any exception from this read, from opening the subkey or from the enumeration
                // lands in the catch below. That leaves the keys collected so far and marks the
                // set incomplete, so Save will not prune registry keys it never saw.
                m_SSHServerKeys.Add("(default)", RegUtility.GetSILRegValue("SSHServer", "PrivKey"));
                // Each value named PrivKey-N is added under N. Substring(8) drops the eight
                // characters of PrivKey-, so PrivKey-backup becomes backup. The prefix test is
                // case-sensitive, so privkey-x is skipped.
                using (RegistryKey k = RegUtility.OpenSILSubKey("SSHServer"))
                    new List<string>(k.GetValueNames()).FindAll(name => name.StartsWith("PrivKey-")).ForEach(name => m_SSHServerKeys.Add(name.Substring(8), RegUtility.GetSILRegValue("SSHServer", name)));
            }
            catch { m_SSHServerKeysIncomplete = true; }
            // The COM security API turns the stored (default) key into public-key text. It runs
            // only when the (default) key was read.
            SNICOMSECLib.SNICOMSecAPIClass secAPI = new SNICOMSECLib.SNICOMSecAPIClass();
            if (m_SSHServerKeys.ContainsKey("(default)"))
            {
                // Format argument 0 fills the SSH2 field and 1 fills the OpenSSH field, both from
                // the same stored key.
                m_SSHPublicKeySSH2Format = secAPI.DecodeSSHKey(m_SSHServerKeys["(default)"], "<ssh-key-passphrase>", 0);
                m_SSHPublicKeyOpenSSHFormat = secAPI.DecodeSSHKey(m_SSHServerKeys["(default)"], "<ssh-key-passphrase>", 1);
                // The fingerprint is taken from the SSH2 text before the newline conversion below,
                // so it sees bare \n line breaks.
                m_SSHPrivateKeyFingerPrint = secAPI.GetFingerPrintFromKey(m_SSHPublicKeySSH2Format);
                // Converts \n to Environment.NewLine for display, so on Windows each \n becomes
                // \r\n.
                m_SSHPublicKeySSH2Format = m_SSHPublicKeySSH2Format.Replace("\n", Environment.NewLine);
                m_SSHPublicKeyOpenSSHFormat = m_SSHPublicKeyOpenSSHFormat.Replace("\n", Environment.NewLine);
            }
            // The SSH port falls back to 22 when nothing is stored.
            m_SSHPort = RegUtility.GetSILRegValueDef("SSHServer", "Port", "22");
            m_SSHAddress = RegUtility.GetSILRegValueDef("SSHServer", "RestrictedBindIP", "0.0.0.0");
            if (m_SSHAddress == string.Empty) m_SSHAddress = "0.0.0.0";
            m_SSHAltBindings = RegUtility.GetSILRegValueDef("SSHServer", "AltBindings", string.Empty);

            // Issuer and serial are read as strings with an empty fallback. The serial is then
            // passed through ReverseHexString.
            m_FTPCertDefaultIssuer = RegUtility.GetSILRegValueDef("siLockFTPServer", "CertIssuer", string.Empty);
            m_FTPCertDefaultSerial = RegUtility.GetSILRegValueDef("siLockFTPServer", "CertSerial", string.Empty);
            // As seen by the user, the number is reversed according to the ASN the format
            m_FTPCertDefaultSerial = m_FTPCertDefaultSerial.ReverseHexString();
            // The alternate certificate list and the NAT and non-secure settings are read as
            // stored. Booleans count as true only for the string 1.
            m_FTPCertAlt = RegUtility.GetSILRegValueDef("siLockFTPServer", "MoreCerts", string.Empty);
            m_NATNonSecure = RegUtility.GetSILRegValueDef("siLockFTPServer", "NATNonSecure", "0") == "1";
            m_NATAddressMap = RegUtility.GetSILRegValueDef("siLockFTPServer", "NATMappings", string.Empty);
            m_AllowNonSecure = RegUtility.GetSILRegValueDef("siLockFTPServer", "AllowNonSecure", "0") == "1";
            m_NonSecureMap = RegUtility.GetSILRegValueDef("siLockFTPServer", "NonSecureIPs", string.Empty);
            // FTP fallbacks are command ports 21 and 990, client-certificate ports 0, active data
            // port 20, passive range 3000 to 3100 and 32 connections. The passive span of 100
            // clears the minimum of 3 that Validate requires.
            m_FTPExplicitPort = RegUtility.GetSILRegValueDef("siLockFTPServer", "Port", "21");
            m_FTPImplicitPort = RegUtility.GetSILRegValueDef("siLockFTPServer", "SecurePort", "990");
            m_FTPExplicitPortCert = RegUtility.GetSILRegValueDef("siLockFTPServer", "CertPort", "0");
            m_FTPImplicitPortCert = RegUtility.GetSILRegValueDef("siLockFTPServer", "CertImplicitPort", "0");
            m_FTPBindToIP = RegUtility.GetSILRegValueDef("siLockFTPServer", "RestrictedBindIP", "0.0.0.0");
            if (m_FTPBindToIP == string.Empty) m_FTPBindToIP = "0.0.0.0";
            m_FTPActiveDataPort = RegUtility.GetSILRegValueDef("siLockFTPServer", "LocalPort", "20");
            m_FTPPassiveDataPortMin = RegUtility.GetSILRegValueDef("siLockFTPServer", "PassivePortLow", "3000");
            m_FTPPassiveDataPortMax = RegUtility.GetSILRegValueDef("siLockFTPServer", "PassivePortHigh", "3100");
            m_FTPActiveConnectionLimit = RegUtility.GetSILRegValueDef("siLockFTPServer", "ConnectionLimit", "32");
            // Passive-range, passive-only and CCC switches are true only for the stored string 1.
            m_FTPEnforcePassivePortRange = (RegUtility.GetSILRegValueDef("siLockFTPServer", "RestrictPassivePortRange", "0") == "1");
            m_FTPRequirePassiveTransfers = (RegUtility.GetSILRegValueDef("siLockFTPServer", "RequirePassive", "0") == "1");
            m_FTPAllowCCC = (RegUtility.GetSILRegValueDef("siLockFTPServer", "AllowCCC", "0") == "1");
            // Numeric gateway ports are turned into strings so that the Convert.ToUInt16 checks in
            // Validate and the DWORD writes in Save apply to them.
            m_GatewayEnabled = SystemSettings.GatewayEnabled;
            m_GatewaySSHPort = SystemSettings.GatewaySshPort.ToString();
            m_GatewayHostName = SystemSettings.GatewayHost;
            m_GatewayHostKeyFingerprint = SystemSettings.GatewayHostKeyFingerprint;
            m_GatewaySshPrivateKey = SystemSettings.GatewaySshPrivateKey;
            m_GatewaySSHEnabled = SystemSettings.GatewaySshTunnelEnabled;
            m_GatewayTunnelSSHPort = SystemSettings.GatewaySshTunnelPort.ToString();
            m_GatewayFTPEnabled = SystemSettings.GatewayFtpTunnelEnabled;
            m_GatewayTunnelFTPPort = SystemSettings.GatewayFtpTunnelPort.ToString();
            m_GatewayHTTPSEnabled = SystemSettings.GatewayHttpsTunnelEnabled;
            // The HTTPS transfer tunnel port is taken from the local HTTP port setting.
            m_GatewayTunnelHTTPSTransferPort = SystemSettings.LocalHttpPort.ToString();
            m_GatewayTunnelHTTPSPortRangeStart = SystemSettings.GatewayHttpsTunnelPortRangeStart.ToString();
            m_GatewayTunnelHTTPSPortRangeEnd = SystemSettings.GatewayHttpsTunnelPortRangeEnd.ToString();
            // A stored SSLCipherSuites value replaces this default list completely. Entries are
            // comma-separated in letter|name form.
            m_SSLCipherSuites = RegUtility.GetSILRegValueDef("SSLCipherSuites",
                "u|TLS_RSA_WITH_AES_128_CBC_SHA256" + "," +
                "u|TLS_RSA_WITH_AES_128_CBC_SHA" + "," +
                "u|TLS_RSA_WITH_AES_256_CBC_SHA256" + "," +
                "u|TLS_RSA_WITH_AES_256_CBC_SHA" + "," +
                "u|TLS_RSA_WITH_RC4_128_SHA" + "," +
                "u|TLS_RSA_WITH_3DES_EDE_CBC_SHA" + "," +
                "u|TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256_P256,u|TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA256_P384," +
                "u|TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA_P256,u|TLS_ECDHE_RSA_WITH_AES_128_CBC_SHA_P384," +
                "u|TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA_P256,u|TLS_ECDHE_RSA_WITH_AES_256_CBC_SHA_P384," +
                "u|TLS_ECDHE_ECDSA_WITH_AES_128_GCM_SHA256_P256,u|TLS_ECDHE_ECDSA_WITH_AES_256_GCM_SHA384_P384," +
                "u|TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA256_P256," +
                "u|TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA_P256,u|TLS_ECDHE_ECDSA_WITH_AES_128_CBC_SHA_P384," +
                "u|TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA_P256,u|TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA_P384," +
                "u|TLS_ECDHE_ECDSA_WITH_AES_256_CBC_SHA384_P384," +
                "u|TLS_DHE_DSS_WITH_AES_128_CBC_SHA256" + "," +
                "u|TLS_DHE_DSS_WITH_AES_128_CBC_SHA" + "," +
                "u|TLS_DHE_DSS_WITH_AES_256_CBC_SHA256" + "," +
                "u|TLS_DHE_DSS_WITH_AES_256_CBC_SHA" + "," +
		        "u|TLS_DHE_DSS_WITH_3DES_EDE_CBC_SHA" + "," +
                "u|TLS_RSA_WITH_RC4_128_MD5" + "," +
                "u|SSL_CK_RC4_128_WITH_MD5" + "," +
                "u|SSL_CK_DES_192_EDE3_CBC_WITH_MD5" + "," +
                "u|TLS_RSA_WITH_NULL_SHA256" + "," +
                "u|TLS_RSA_WITH_NULL_SHA"
                );

            // Get the current recommended defaults for this operating system.
            switch (SystemSettings.OS)
            {
                // OS-category defaults. Categories without a case keep the values the fields
                // already hold, which are the initializers on a first load or the previous load's
                // results otherwise.
                case OSCategories.Win2008:    m_SSL20 = true;    m_SSL30 = true;    m_TLS10 = true;    m_TLS11 = false;   m_TLS12 = false;  break;
                case OSCategories.Win2008R2:  m_SSL20 = false;   m_SSL30 = true;    m_TLS10 = true;    m_TLS11 = false;   m_TLS12 = false;  break;
                case OSCategories.Win2012:    m_SSL20 = false;   m_SSL30 = true;    m_TLS10 = true;    m_TLS11 = true;    m_TLS12 = true;   break;
            }

            // Override current settings here.
            m_SSL20 = ComputeSChannelProtocol("SSL 2.0", m_SSL20);
            // Each protocol then takes the SCHANNEL Server setting when one exists, with the OS
            // default above only as the fallback. For example, TLS 1.2 on Win2008 is false unless
            // Enabled or DisabledByDefault says otherwise.
            m_SSL30 = ComputeSChannelProtocol("SSL 3.0", m_SSL30);
            m_TLS10 = ComputeSChannelProtocol("TLS 1.0", m_TLS10);
            m_TLS11 = ComputeSChannelProtocol("TLS 1.1", m_TLS11);
            m_TLS12 = ComputeSChannelProtocol("TLS 1.2", m_TLS12);
            // Snapshot that lets Save skip rewriting the SCHANNEL keys when no protocol switch
            // changed.
            m_SSLVersionsString = ComputeSSLVersionsString(m_SSL20, m_SSL30, m_TLS10, m_TLS11, m_TLS12);

            // SSH Algorithms
            m_SSHCiphers = RegUtility.GetSILRegValueDef("SSHServer", "SSHCiphers",
                "y|aes256-ctr," +
                "y|twofish256-ctr," +
                "y|twofish-ctr," +
                "y|aes128-ctr," +
                "y|twofish128-ctr," +
                "y|3des-ctr," +
                "y|cast128-ctr," +
                "y|aes256-cbc," +
                "y|twofish256-cbc," +
                "y|twofish-cbc," +
                "y|aes128-cbc," +
                "y|twofish128-cbc," +
                "y|blowfish-cbc," +
                "y|3des-cbc," +
                "n|arcfour," +
                "y|cast128-cbc"
                );
            // The check below is a plain substring test for sha2. A stored list
            // y|hmac-sha1,n|hmac-md5 becomes
            // y|hmac-sha2-512,y|hmac-sha2-256,y|hmac-sha1,n|hmac-md5. A list containing
            // n|hmac-sha2-256 is left as it is because the text matches.
            m_SSHHashFunctions = RegUtility.GetSILRegValueDef("SSHServer", "SSHHashFunctions",
                "y|hmac-sha2-512," +
                "y|hmac-sha2-256," +
                "y|hmac-sha1," +
                "n|hmac-md5," +
                "n|hmac-sha1-96," +
                "n|hmac-md5-96"
                );
            // Stored SSH2 hash function lists may not include SHA-2;
            // the simplest answer is to add SHA-2 items to the front of that list
            if (!m_SSHHashFunctions.Contains("sha2"))
                m_SSHHashFunctions = "y|hmac-sha2-512,y|hmac-sha2-256," + m_SSHHashFunctions;

            // The key exchange list is read as stored, with no patching.
            m_SSHKexAlgs = RegUtility.GetSILRegValueDef("SSHServer", "SSHKexAlgs",
                "y|diffie-hellman-group-exchange-sha256," +
                "y|diffie-hellman-group14-sha1," +
                "y|diffie-hellman-group-exchange-sha1," +
                "n|diffie-hellman-group1-sha1"
                );
        }

        /// <summary>
        /// Checks to make sure the data awkwardly entered into this form by a human administrator is formatted correctly.
        /// </summary>
        public void Validate()
        {
            // Checks run in order, and the first failure throws an ApplicationException naming the
            // field. The folder checks only build a DirectoryInfo: a null, empty or malformed path
            // throws, but a well-formed path that does not exist passes.
            try
            { DirectoryInfo dirtest = new DirectoryInfo(m_PathWebApp); }
            catch { throw new ApplicationException("Invalid Web App folder"); }
            try
            { DirectoryInfo dirtest = new DirectoryInfo(m_PathNonWeb); }
            catch { throw new ApplicationException(string.Format("Invalid Non Web folder")); }
            try
            { DirectoryInfo dirtest = new DirectoryInfo(m_PathFiles); }
            catch { throw new ApplicationException(string.Format("Invalid Files folder")); }
            try
            { DirectoryInfo dirtest = new DirectoryInfo(m_PathLogs); }
            catch { throw new ApplicationException(string.Format("Invalid Logs folder")); }
            // A remote Files folder is tested for real: mount the share with the stored
            // credentials, create and delete a temporary file, then unmount.
            if (!FileUtility.IsLocal(m_PathFiles))
            {
                try
                {
                    MountUtility.MountShare(m_PathFiles, m_PathFilesUsername, m_PathFilesPassword);
                }
                catch (ErrorUtility.WinAPIException ex)
                {
                    // Windows API failures carry the system error code and its description into
                    // the message.
                    throw new ApplicationException(string.Format("Invalid Files folder settings: {0}: {1} - {2}", ex.Message, ex.SystemErrorCode.ToString(), ex.SystemErrorDescription));
                }
                catch (Exception ex)
                {
                    throw new ApplicationException("Invalid Files folder settings: Error mounting share: " + ex.Message);
                }
                try
                {
                    // Creating and removing DMZConfig2.tmp proves write and delete access. Any
                    // failure here is reported as access denied.
                    File.CreateText(Path.Combine(m_PathFiles, "DMZConfig2.tmp")).Close();
                    File.Delete(Path.Combine(m_PathFiles, "DMZConfig2.tmp"));
                }
                catch
                { throw new ApplicationException("Invalid Files folder access settings: access denied"); }
                finally
                {
                    // Unmounting runs in finally even after an access failure, and its own errors
                    // are ignored so they cannot replace the exception above.
                    try
                    {
                        MountUtility.UnmountShare(m_PathFiles);
                    }
                    catch {}
                }
            }
            try
            { DirectoryInfo dirtest = new DirectoryInfo(m_PathISAPI); }
            catch { throw new ApplicationException(string.Format("Invalid ISAPI folder")); }
            // The database folder is checked only for the MySQL engine.
            if (m_DBEngine == "MySQL")
            {
                try
                { DirectoryInfo dirtest = new DirectoryInfo(m_PathDatabase); }
                catch { throw new ApplicationException(string.Format("Invalid Database folder")); }
            }
            try
            {
                // new Uri throws on a relative or malformed string, and a scheme other than http
                // or https is turned into an exception here, so both cases give the same message.
                Uri urltest = new Uri(m_URLMachine);
                if (!ListUtility.InList(urltest.Scheme, new string[] { Uri.UriSchemeHttp, Uri.UriSchemeHttps }))
                    throw new Exception();
            }
            catch { throw new ApplicationException("Invalid Machine URL"); }
            try
            {
                Uri urltest = new Uri(m_URLBase);
                if (!ListUtility.InList(urltest.Scheme, new string[] { Uri.UriSchemeHttp, Uri.UriSchemeHttps }))
                    throw new Exception();
            }
            catch { throw new ApplicationException("Invalid Base URL"); }
            // Only an empty timeout is rejected. Its number is not checked here.
            if (m_EmailTimeout == string.Empty) throw new ApplicationException("Invalid SMTP Timeout value");
            // The address checks run only when an SMTP server is set, and an empty server string
            // skips them all.
            if (m_EmailServer != string.Empty)
            {
                try
                { MailAddress m = new MailAddress(m_EmailDefaultFrom); }
                catch { throw new ApplicationException("Invalid Default From email address"); }
                if (m_EmailErrorsTo == string.Empty) throw new ApplicationException("Invalid Send Errors To email address");
                // Recipients are comma-separated, and each piece must parse as a MailAddress. A
                // trailing comma produces an empty piece, which fails.
                foreach (string s in m_EmailErrorsTo.Split(",".ToCharArray()))
                {
                    try
                    { MailAddress m = new MailAddress(s); }
                    catch { throw new ApplicationException("Invalid Send Errors To email address"); }
                }
                // Critical-alert recipients are optional. When given, each entry follows the same
                // rule.
                if (!string.IsNullOrEmpty(m_EmailCriticalErrorsTo))
                {
                    foreach (string s in m_EmailCriticalErrorsTo.Split(",".ToCharArray()))
                    {
                        try
                        { MailAddress m = new MailAddress(s); }
                        catch { throw new ApplicationException("Invalid Send Critical Alerts To email address"); }
                    }
                }
            }
            if (_diagFlushIntervalSeconds < 0) throw new ApplicationException("Invalid Flush Interval Seconds value");
            if (m_MiscStatRetention == string.Empty) throw new ApplicationException("Invalid Statistics Gathering Retention value");
            if (m_MiscStatInterval == string.Empty) throw new ApplicationException("Invalid Statistics Gathering Interval value");
            if (m_MiscStatSkipCount == string.Empty) throw new ApplicationException("Invalid Statistics Gathering Skip Count value");
            if (m_MiscMaxTimeout == string.Empty) throw new ApplicationException("Invalid Max Session Timeout value");
            if (m_MiscMinDiskSpace == string.Empty) throw new ApplicationException("Invalid Disk Space Low Warning value");
            if (m_MiscHTTPDataTimeout == string.Empty) throw new ApplicationException("Invalid HTTP Data Timeout value");
            // Server and database name must be non-empty for the selected engine. Any other engine
            // value skips these checks.
            switch (m_DBEngine)
            {
                case "MySQL":
                    if (m_DBMyServer == string.Empty) throw new ApplicationException("Invalid Database Server");
                    if (m_DBMyDatabase == string.Empty) throw new ApplicationException("Invalid Database Name");
                    break;
                case "SQLServer":
                    if (m_DBMSServer == string.Empty) throw new ApplicationException("Invalid Database Server");
                    if (m_DBMSDatabase == string.Empty) throw new ApplicationException("Invalid Database Name");
                    break;
            }
            // At least one TLS version must stay on. Turning all three off is rejected even when
            // SSL 2.0 or 3.0 is enabled.
            if (!m_TLS10 && !m_TLS11 && !m_TLS12) throw new ApplicationException("At least one TLS protocol must be selected under SSL Versions.");
            // Convert.ToUInt16 accepts 0 through 65535. 70000 fails with an overflow and abc with
            // a format error, and both give the same message.
            try
            { Convert.ToUInt16(m_SSHPort); }
            catch { throw new ApplicationException("Invalid SSH Port"); }
            try
            { IPAddress.Parse(m_SSHAddress); }
            catch { throw new ApplicationException("Invalid SSH Binding IP Address"); }
            try
            { Convert.ToUInt16(m_FTPExplicitPort); }
            catch { throw new ApplicationException("Invalid FTP Command Port (Explicit)"); }
            try
            { Convert.ToUInt16(m_FTPImplicitPort); }
            catch { throw new ApplicationException("Invalid FTP Command Port (Implicit)"); }
            // Client-certificate ports fall back to 0 on load, which passes this check.
            try
            { Convert.ToUInt16(m_FTPExplicitPortCert); }
            catch { throw new ApplicationException("Invalid FTP Client Certificate Command Port (Explicit)"); }
            try
            { Convert.ToUInt16(m_FTPImplicitPortCert); }
            catch { throw new ApplicationException("Invalid FTP Client Certificate Command Port (Implicit)"); }
            try
            { Convert.ToUInt16(m_FTPActiveDataPort); }
            catch { throw new ApplicationException("Invalid FTP Active Data Port"); }
            // The ushort values are promoted to int before subtracting, so a reversed range gives
            // a negative difference instead of wrapping. Min 3000 with Max 3100 gives 100 and
            // passes, Max 3002 gives 2 and fails, and Max 2999 gives -1 and fails.
            try
            { if ((Convert.ToUInt16(m_FTPPassiveDataPortMax) - Convert.ToUInt16(m_FTPPassiveDataPortMin)) < 3) throw new Exception(); }
            catch { throw new ApplicationException("Invalid FTP Passive Data Port Range"); }
            // Same IPAddress.Parse rule as the SSH binding address.
            try
            { IPAddress.Parse(m_FTPBindToIP); }
            catch { throw new ApplicationException("Invalid FTP Binding IP Address"); }

            // Gateway ports are checked whether or not the gateway is enabled. This first message
            // uses the same wording as the SSH server port check.
            try
            { Convert.ToUInt16(m_GatewaySSHPort); }
            catch { throw new ApplicationException("Invalid SSH Port"); }
            try
            { Convert.ToUInt16(m_GatewayTunnelSSHPort); }
            catch { throw new ApplicationException("Invalid SSH Tunnel Port"); }
            try
            { Convert.ToUInt16(m_GatewayTunnelFTPPort); }
            catch { throw new ApplicationException("Invalid FTP Tunnel Port"); }
            try
            { Convert.ToUInt16(m_GatewayTunnelHTTPSPortRangeStart); }
            catch { throw new ApplicationException("Invalid HTTPS Tunnel Port Range Start"); }
            try
            { Convert.ToUInt16(m_GatewayTunnelHTTPSPortRangeEnd); }
            catch { throw new ApplicationException("Invalid HTTPS Tunnel Port Range End"); }
            try
            { Convert.ToUInt16(m_GatewayTunnelHTTPSTransferPort); }
            catch { throw new ApplicationException("Invalid HTTPS Transfer Tunnel Port"); }
        }

        /// <summary>
        /// Given an abbreviation in code of a ciphersuite, yields the version as displayed by Microsoft.
        /// </summary>
        /// <param name="SSLVersionAbbrev">e.g., SSL20</param>
        /// <returns>e.g., "SSL 2.0"</returns>
        public static string SSLVersionAbbrevToFull(string SSLVersionAbbrev) 
        {
            // Unknown abbreviations return the empty string.
            string mssslversion = "";
            // normally retrieved from... @"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\"
            switch (SSLVersionAbbrev) 
            {
                // The full names are the SCHANNEL Protocols subkey names that
                // ComputeSChannelProtocol and SaveSSLVersionSetting take.
                case "SSL20":   mssslversion = "SSL 2.0"; break;
                case "SSL30":   mssslversion = "SSL 3.0"; break;
                case "TLS10":   mssslversion = "TLS 1.0"; break;
                
                // NOTE: the following require Win2008 R2 and Win7 systems
                case "TLS11":   mssslversion = "TLS 1.1"; break;
                case "TLS12":   mssslversion = "TLS 1.2"; break;
            }
            return mssslversion;
        }
        /// <summary>
        /// Writes four DWORDs under the protocol's SCHANNEL key, for Server and Client alike.
        /// Enabled gives Enabled 1 and DisabledByDefault 0, and disabled gives the reverse.
        /// ComputeSChannelProtocol reads Enabled first, so the next load returns the value set
        /// here.
        /// </summary>
        public static void SaveSSLVersionSetting(string SSLVersion, bool bEnabled) 
        {
            RegUtility.SetOSIntRegValue(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + SSLVersion + @"\Server", "Enabled", (bEnabled ? 1 : 0));
            RegUtility.SetOSIntRegValue(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + SSLVersion + @"\Client", "Enabled", (bEnabled ? 1 : 0));
            RegUtility.SetOSIntRegValue(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + SSLVersion + @"\Server", "DisabledByDefault", (bEnabled ? 0 : 1));
            RegUtility.SetOSIntRegValue(@"SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\Protocols\" + SSLVersion + @"\Client", "DisabledByDefault", (bEnabled ? 0 : 1));
        }

        /// <summary>
        /// Stores the DMZ configuration to the registry.
        /// </summary>
        public void Save()
        {
            // Nothing is written, not even the Update counters, unless a setter ran since the last
            // load or save.
            if (!m_IsAltered) return;
            // Make a database connection
            DbConn conn = DbConn.PrimaryConn;
            // A temporary connection is opened only when no primary connection exists. A failure
            // to open it is swallowed, and Save carries on writing the registry.
            bool bTempDBConn = false;
            if (conn == null)
            {
                try
                {
                    conn = new DbConn(SystemSettings.DatabaseSettings());
                    conn.Connect();
                    bTempDBConn = true;
                }
                catch {}
            }
            // The same key LoadCurrentDMZ uses to decrypt the email password. Every Encrypt call
            // below uses it.
            string sEncryptionKey = "<encryption-key>";
            // Write to the registry
            RegUtility.SetSILRegValue("LicenseType", m_LicenseType);
            RegUtility.SetSILRegValue("LicenseFile", m_LicenseFile);
            RegUtility.SetSILRegValue("LicenseKey", m_LicenseKey);
            RegUtility.SetSILRegValue("WebBaseDir", m_PathWebApp);
            RegUtility.SetSILRegValue("NonWebBaseDir", m_PathNonWeb);
            RegUtility.SetSILRegValue("FilesBaseDir", m_PathFiles);
            RegUtility.SetSILRegValue("LogsBaseDir", m_PathLogs);
            // The Files credentials belong in the registry only for a remote path. For a local
            // path, both the username and password values are deleted.
            if (!FileUtility.IsLocal(m_PathFiles))
                RegUtility.SetSILRegValue("FilesBaseDirUsername", m_PathFilesUsername);
            else
                RegUtility.DeleteSILRegKeyPair("FilesBaseDirUsername");
            // A remote path rewrites the password only if it was set since the last save. An empty
            // password is stored as an empty string rather than encrypted.
            if (!FileUtility.IsLocal(m_PathFiles) && m_IsPathFilesPasswordAltered)
            {
                string encrypted = m_PathFilesPassword.Length > 0 ? EncryptUtility.Encrypt(m_PathFilesPassword, sEncryptionKey) : string.Empty;
                RegUtility.SetSILRegValue("FilesBaseDirPassword", encrypted);
            }
            else if (FileUtility.IsLocal(m_PathFiles))
            {
                RegUtility.DeleteSILRegKeyPair("FilesBaseDirPassword");
            }
            RegUtility.SetSILRegValue("MySQLDir", m_PathDatabase);
            RegUtility.SetSILRegValue("ISAPIDir", m_PathISAPI);
            // The enum is stored by its name.
            RegUtility.SetSILRegValue("FilesystemType", m_FilesystemType.ToString());
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Account", m_AzureBlobStorageAccount);
            // The Azure key is encrypted and rewritten on every save, not only when it changed.
            string encryptedKey = m_AzureBlobKey.Length > 0 ? EncryptUtility.Encrypt(m_AzureBlobKey, sEncryptionKey) : string.Empty;
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Key", encryptedKey);
            RegUtility.SetSILRegValue("FSAzureBlockBlob", "Container", m_AzureBlobContainer);
            RegUtility.SetSILRegValue("URLMachine", m_URLMachine);
            RegUtility.SetSILRegValue("URLMachine2", m_URLMachine2);
            RegUtility.SetSILRegValue("URLHuman", m_URLBase);
            // Booleans are written as the strings 1 or 0 together with a DWORD kind.
            RegUtility.SetSILRegValue("siLockFTPServer", "IgnoreCertProbs", (m_IgnoreCertProblems ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("EmailServer", m_EmailServer);
            // The timeout string is written with a DWORD kind.
            RegUtility.SetSILRegValue("EmailServerConnectionTimeout", m_EmailTimeout, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("EmailAddrAutomation", m_EmailDefaultFrom);
            RegUtility.SetSILRegValue("EmailAddrForErrors", m_EmailErrorsTo);
            RegUtility.SetSILRegValue("EmailAddrForCriticalErrors", m_EmailCriticalErrorsTo);
            RegUtility.SetSILRegValue("EmailServerAccount", m_EmailServerAccount);
            // An untouched email password leaves the stored ciphertext in place.
            if (m_IsEmailPassAltered)
            {
                string encrypted = m_EmailServerPwd.Length > 0 ? EncryptUtility.Encrypt(m_EmailServerPwd, sEncryptionKey) : string.Empty;
                RegUtility.SetSILRegValue("EmailServerPwd", encrypted, RegistryValueKind.String);
            }
            RegUtility.SetSILRegValue("EmailServerPort", m_EmailServerPort);
            RegUtility.SetSILRegValue("EmailServerSSL", m_EmailServerSSL ? "1" : "0");
            RegUtility.SetSILRegValue("EmailServerIgnoreCertErrors", m_EmailServerIgnoreCertErrors ? "1" : "0");
            // The MySQL password is rewritten only after a real change. An empty one is stored as
            // an empty string.
            if (m_IsMyPassAltered)
            {
                string encrypted = m_DBMyPassword.Length > 0 ? EncryptUtility.Encrypt(m_DBMyPassword, sEncryptionKey) : string.Empty;
                RegUtility.SetSILRegValue(@"MySQL", "Password", encrypted, RegistryValueKind.String);
            }
            RegUtility.SetSILRegValue(@"MySQL", "Server", m_DBMyServer, RegistryValueKind.String);
            RegUtility.SetSILRegValue(@"MySQL", "Database", m_DBMyDatabase, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"MySQL", "User", m_DBMyUser, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"MySQL", "OptionA", m_DBMyPooledConnectionString, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"MySQL", "OptionN", m_DBMyNonPooledConnectionString, RegistryValueKind.String); ;
            // Same rule for the SQL Server password.
            if (m_IsMSPassAltered)
            {
                string encrypted = m_DBMSPassword.Length > 0 ? EncryptUtility.Encrypt(m_DBMSPassword, sEncryptionKey) : string.Empty;
                RegUtility.SetSILRegValue(@"SQLServer", "Password", encrypted, RegistryValueKind.String);
            }
            RegUtility.SetSILRegValue(@"SQLServer", "Server", m_DBMSServer, RegistryValueKind.String);
            RegUtility.SetSILRegValue(@"SQLServer", "Database", m_DBMSDatabase, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"SQLServer", "User", m_DBMSUser, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"SQLServer", "OptionA", m_DBMSPooledConnectionString, RegistryValueKind.String); ;
            RegUtility.SetSILRegValue(@"SQLServer", "OptionN", m_DBMSNonPooledConnectionString, RegistryValueKind.String); ;
            // Diagnostic levels and sizes are strings written with a DWORD kind. The flush
            // settings are first turned into integer strings, so true becomes 1.
            RegUtility.SetSILRegValue("SNICOMLog", "Debug", m_DiagWebLevel, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SNICOMLog", "MaxLogFileSize", m_DiagWebSize, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SNICOMLog", "FlushOnWrite", Convert.ToInt32(_diagFlushOnWrite).ToString(), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SNICOMLog", "FlushIntervalSeconds", _diagFlushIntervalSeconds.ToString(), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "MsgLevel", m_DiagFTPLevel, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "MaxLogSize", m_DiagFTPSize, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SSHServer", "MsgLevel", m_DiagSSHLevel, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SSHServer", "MaxLogSize", m_DiagSSHSize, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SysStatsOldDays", m_MiscStatRetention, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SysStatsSleepTime", m_MiscStatInterval, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SysStatsSkipByteCountEvery", m_MiscStatSkipCount, RegistryValueKind.DWord);
            // Added in 5.7.
            RegUtility.SetSILRegValue("SNICOMUtil", "IPMasksToIgnoreDNS", m_MiscIPMasks, RegistryValueKind.String);
            // Misc timeouts and the disk threshold are written as DWORDs. The IP mask list above
            // is the only misc value written as a string.
            RegUtility.SetSILRegValue("MaxSessionTimeoutMinutes", m_MiscMaxTimeout, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SysCheckMinDiskSpaceMB", m_MiscMinDiskSpace, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("HTTPDataTimeoutSecs", m_MiscHTTPDataTimeout, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SSLCipherSuites", m_SSLCipherSuites, RegistryValueKind.String);
            // If the SSL versions changed
            string newSSLVersionsString = ComputeSSLVersionsString(m_SSL20, m_SSL30, m_TLS10, m_TLS11, m_TLS12);
            // The SCHANNEL keys are touched only when the switches differ from the snapshot taken
            // at load. An editor that was never loaded has no snapshot, so the string always
            // differs.
            if (newSSLVersionsString != m_SSLVersionsString) {
                m_SSLVersionsString = newSSLVersionsString;
                // Records the new string in the node's own SSLVersions value, then pushes each
                // protocol to the Windows SCHANNEL keys.
                RegUtility.SetSILRegValue("SSLVersions", m_SSLVersionsString, RegistryValueKind.String);
                SaveSSLVersionSetting("SSL 2.0", m_SSL20);
                SaveSSLVersionSetting("SSL 3.0", m_SSL30);
                SaveSSLVersionSetting("TLS 1.0", m_TLS10);
                SaveSSLVersionSetting("TLS 1.1", m_TLS11);
                SaveSSLVersionSetting("TLS 1.2", m_TLS12);
            }
            RegUtility.SetSILRegValue("SSHServer", "SSHCiphers", m_SSHCiphers, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SSHServer", "SSHHashFunctions", m_SSHHashFunctions, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SSHServer", "SSHKexAlgs", m_SSHKexAlgs, RegistryValueKind.String);
            // Log file names carry a two-digit node number when NodeID is positive: NodeID 3 gives
            // DMZ_WEB_03.log and NodeID 12 gives DMZ_WEB_12.log. NodeID 0 or less gives
            // DMZ_WEB.log.
            if (SystemSettings.NodeID > 0)
            {
                string NodeString = SystemSettings.NodeID.ToString().PadLeft(2, '0');
                RegUtility.SetSILRegValue("SNICOMLog", "LogFile", Path.Combine(m_PathLogs, "DMZ_WEB_" + NodeString + ".log"), RegistryValueKind.String);
                RegUtility.SetSILRegValue("siLockFTPServer", "MsgLogFilename", Path.Combine(m_PathLogs, "DMZ_FTP_" + NodeString + ".log"), RegistryValueKind.String);
                RegUtility.SetSILRegValue("SSHServer", "MsgLogFilename", Path.Combine(m_PathLogs, "DMZ_SSH_" + NodeString + ".log"), RegistryValueKind.String);
            }
            else
            {
                RegUtility.SetSILRegValue("SNICOMLog", "LogFile", Path.Combine(m_PathLogs, "DMZ_WEB.log"), RegistryValueKind.String);
                RegUtility.SetSILRegValue("siLockFTPServer", "MsgLogFilename", Path.Combine(m_PathLogs, "DMZ_FTP.log"), RegistryValueKind.String);
                RegUtility.SetSILRegValue("SSHServer", "MsgLogFilename", Path.Combine(m_PathLogs, "DMZ_SSH.log"), RegistryValueKind.String);
            }
            // Each key name is written back under its value name: (default) as PrivKey and any
            // other name N as PrivKey-N.
            m_SSHServerKeys.KeysToList().ForEach(name =>
            {
                if (name != "(default)")
                    RegUtility.SetSILRegValue("SSHServer", "PrivKey-" + name, m_SSHServerKeys[name]);
                else
                    RegUtility.SetSILRegValue("SSHServer", "PrivKey", m_SSHServerKeys[name]);
            });
            // Then prune: each PrivKey-N in the registry whose N is no longer in the dictionary is
            // deleted. When loading was incomplete nothing is deleted, so keys that were never
            // read survive.
            using (RegistryKey k = RegUtility.OpenSILSubKey("SSHServer"))
                new List<string>(k.GetValueNames()).FindAll(name => name.StartsWith("PrivKey-")).ForEach(name =>
                {
                    if (!m_SSHServerKeysIncomplete && !m_SSHServerKeys.ContainsKey(name.Substring(8))) RegUtility.DeleteSILRegKeyPair("SSHServer", name);
                });
            RegUtility.SetSILRegValue("SSHServer", "Port", m_SSHPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("SSHServer", "RestrictedBindIP", m_SSHAddress, RegistryValueKind.String);
            RegUtility.SetSILRegValue("SSHServer", "AltBindings", m_SSHAltBindings, RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "CertIssuer", m_FTPCertDefaultIssuer, RegistryValueKind.String);
            // Reverses the serial back from the user's order and passes it through AddSpaces(2)
            // before storing it.
            RegUtility.SetSILRegValue("siLockFTPServer", "CertSerial", m_FTPCertDefaultSerial.ReverseHexString().AddSpaces(2), RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "MoreCerts", m_FTPCertAlt, RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "NATNonSecure", (m_NATNonSecure ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "NATMappings", m_NATAddressMap, RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "AllowNonSecure", (m_AllowNonSecure ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "NonSecureIPs", m_NonSecureMap, RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "Port", m_FTPExplicitPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "SecurePort", m_FTPImplicitPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "CertPort", m_FTPExplicitPortCert, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "CertImplicitPort", m_FTPImplicitPortCert, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "RestrictedBindIP", m_FTPBindToIP, RegistryValueKind.String);
            RegUtility.SetSILRegValue("siLockFTPServer", "LocalPort", m_FTPActiveDataPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "PassivePortLow", m_FTPPassiveDataPortMin, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "PassivePortHigh", m_FTPPassiveDataPortMax, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "ConnectionLimit", m_FTPActiveConnectionLimit, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "RestrictPassivePortRange", (m_FTPEnforcePassivePortRange ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "RequirePassive", (m_FTPRequirePassiveTransfers ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("siLockFTPServer", "AllowCCC", (m_FTPAllowCCC ? "1" : "0"), RegistryValueKind.DWord);
            // Gateway switches are written as 1/0 DWORDs and ports as DWORDs. Host name and
            // fingerprint are written as strings.
            RegUtility.SetSILRegValue("Gateway", "Enabled", (m_GatewayEnabled ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "SSHPort", m_GatewaySSHPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "HostName", m_GatewayHostName, RegistryValueKind.String);
            RegUtility.SetSILRegValue("Gateway", "HostKeyFingerprint", m_GatewayHostKeyFingerprint, RegistryValueKind.String);
            // The gateway private key is encrypted and written only after the setter ran.
            if (m_IsGatewayPrivateKeyAltered)
            {
                string encrypted = string.IsNullOrEmpty(m_GatewaySshPrivateKey) ? string.Empty : EncryptUtility.Encrypt(m_GatewaySshPrivateKey, sEncryptionKey);
                RegUtility.SetSILRegValue("Gateway", "PrivateKey", encrypted, RegistryValueKind.String);
            }
            RegUtility.SetSILRegValue("Gateway", "SSHEnabled", (m_GatewaySSHEnabled ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "SSHTunnelPort", m_GatewayTunnelSSHPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "FTPEnabled", (m_GatewayFTPEnabled ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "FTPTunnelPort", m_GatewayTunnelFTPPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "HTTPSEnabled", (m_GatewayHTTPSEnabled ? "1" : "0"), RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "HTTPSTransferTunnelPort", m_GatewayTunnelHTTPSTransferPort, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "HTTPSTunnelPortLow", m_GatewayTunnelHTTPSPortRangeStart, RegistryValueKind.DWord);
            RegUtility.SetSILRegValue("Gateway", "HTTPSTunnelPortHigh", m_GatewayTunnelHTTPSPortRangeEnd, RegistryValueKind.DWord);
            // Write a fake update to the responsible registry keys so that the service notices we've changed something.  That way,
            // it can install or modify any non-config file or live database bits accordingly, in real-time, as if we had sent Start->RestartService
            int nRegTag = RegUtility.GetSILRegIntValue("", "Update", 0);
            // Each Update counter is read, incremented and written back: a stored 5 becomes 6, and
            // a missing value goes from the fallback 0 to 1. Both the root counter and the
            // siLockFTPServer counter change.
            nRegTag++;
            RegUtility.SetSILRegValue("", "Update", nRegTag.ToString(), RegistryValueKind.DWord);
            nRegTag = RegUtility.GetSILRegIntValue("siLockFTPServer", "Update", 0);
            nRegTag++;
            RegUtility.SetSILRegValue("siLockFTPServer", "Update", nRegTag.ToString(), RegistryValueKind.DWord);
            // Clear the tracking variables
            m_IsAltered = false;
            // The password flags are cleared together with m_IsAltered so that the next Save does
            // not re-encrypt unchanged passwords.
            m_IsMyPassAltered = false;
            m_IsMSPassAltered = false;
            m_IsEmailPassAltered = false;
            // Release the temp connection
            if (bTempDBConn && conn != null)
            {
                // Only a connection this method opened is disposed. Errors while disposing are
                // ignored.
                try
                {
                    conn.Dispose();
                    conn = null;
                }
                catch {}
            }
        }

        /// <summary>
        /// Analyze the license key and determine information regarding the limits of the system.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<LicenseFeatureInfo> DecodeLicenseKey()
        {
            // Loads the key with mode argument 1. Any nonzero code becomes an ApplicationException
            // carrying the decoder's description.
            LicenseKeyDecoder decoder = new LicenseKeyDecoder();
            int errorcode = decoder.LoadKey(m_LicenseKey, 1);
            if (errorcode != 0) throw new ApplicationException(decoder.ErrorCodeToDesc(errorcode));
            // The result is a lazy LINQ sequence: decoder.CheckFeature runs only when the caller
            // enumerates it, once per feature on each pass. Serials are not filled in for keys.
            return GetFeatures(decoder.CheckFeature, false);
        }

        /// <summary>
        /// Analyze the license key file and determine information regarding the limits of the system.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<LicenseFeatureInfo> DecodeLicenseFile()
        {
            // Uses the LicenseFile value currently held, which may be one the caller set but has
            // not yet saved.
            return DecodeLicenseFile(m_LicenseFile);
        }

        /// <summary>
        /// Analyze the license key file and determine information regarding the limits of the system.
        /// </summary>
        /// <returns></returns>
        public IEnumerable<LicenseFeatureInfo> DecodeLicenseFile(string filepath)
        {
            List<LicenseFeatureInfo> result = new List<LicenseFeatureInfo>();
            LicenseFileDecoder decoder = new LicenseFileDecoder();
            // A blank or whitespace-only path returns an empty list without touching the decoder.
            if (!string.IsNullOrEmpty(filepath.Trim()))
            {
                // For a non-local path, the Files share (m_PathFiles with its stored credentials)
                // is mounted just around LoadFile and unmounted before the error code is checked.
                if (!FileUtility.IsLocal(filepath)) MountUtility.MountShare(m_PathFiles, m_PathFilesUsername, m_PathFilesPassword);
                int errorcode = decoder.LoadFile(filepath);
                if (!FileUtility.IsLocal(filepath)) MountUtility.UnmountShare(m_PathFiles);
                if (errorcode != 0) throw new ApplicationException(decoder.ErrorCodeToDesc(errorcode));
                // AddRange enumerates the feature sequence at once, so every feature check runs
                // here and serials are included.
                result.AddRange(GetFeatures(decoder.CheckFeature, true));
            }
            return result;
        }

        /// <summary>
        /// Signature shared by both decoders' CheckFeature methods. It takes a feature number and
        /// returns an error code, which the getters treat as success only when 0, and fills limit,
        /// days left, production flag and serial through ref parameters.
        /// </summary>
        private delegate int CheckFeatureDelegate(int feature, ref int limit, ref int daysLeft, ref bool isProduction, ref string serial);

        /// <summary>
        /// Builds the feature list from nine getters in a fixed order, for feature numbers 1, 2, 4,
        /// 6, 9, 10, 12, 13 and 14. Each getter calls the checker once with its own number.
        /// </summary>
        private static IEnumerable<LicenseFeatureInfo> GetFeatures(CheckFeatureDelegate checker, bool withSerial)
        {
            return new List<Func<CheckFeatureDelegate, bool, LicenseFeatureInfo>>
            {
                GetDMZOrgsFeature,
                GetAPIFeature,
                GetSecureMessageFeature,
                GetResilFeature,
                GetFilesFoldersFeature,
                GetUsersFeature,
                GetFailoverFeature,
                GetGatewayFeature,
                GetFolderSharingFeature,
            }.Select(fg => fg(checker, withSerial));
        }
        /// <summary>
        /// Feature 1. Every getter follows one pattern: start from zero limit and days, production
        /// true and an empty serial, call the checker once, and create a LicenseFeatureInfo with
        /// the number and a base description. Only when the code is 0 are status, expiration, any
        /// limit text and, for files, the serial filled in. Here limit 5 gives Base License -- 5
        /// organizations.
        /// </summary>
        private static LicenseFeatureInfo GetDMZOrgsFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(1, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(1);
            info.Description = "Base License";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                info.Description += string.Format(" -- {0} organizations", limit);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 2, with no limit text. A nonzero code leaves only the number and the
        /// description.
        /// </summary>
        private static LicenseFeatureInfo GetAPIFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(2, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(2);
            info.Description = "ValvoVex Transfer API";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        [Obsolete("External authentication is no longer licensed.", true)]
        private static LicenseFeatureInfo GetExternalAuthFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(3, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(3);
            info.Description = "External Authentication";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 4, the ad hoc transfer entry, with no limit text.
        /// </summary>
        private static LicenseFeatureInfo GetSecureMessageFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(4, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(4);
            info.Description = "Ad Hoc Transfer";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        [Obsolete("SSH is no longer licensed.", true)]
        private static LicenseFeatureInfo GetSSHFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(5, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(5);
            info.Description = "SSH/FTP";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 6. The limit is added as a node count, so limit 2 gives Web Farm -- 2 nodes.
        /// </summary>
        private static LicenseFeatureInfo GetResilFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(6, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(6);
            info.Description = "Web Farm";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                info.Description += string.Format(" -- {0} nodes", limit);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        [Obsolete("Language support is no longer licensed.", true)]
        private static LicenseFeatureInfo GetLanguagesFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(7, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(7);
            info.Description = "End User Languages";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                info.Description += string.Format(" -- {0} languages", limit);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 9 also needs a positive limit. Code 0 with limit 0 still leaves status,
        /// expiration and serial unset, as if the check had failed.
        /// </summary>
        private static LicenseFeatureInfo GetFilesFoldersFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(9, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(9);
            info.Description = "Files and Folders";
            if (errorcode == 0 && limit > 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 10. int.MaxValue as the limit reads as unlimited, and any other value, for
        /// example 250, gives User Bands -- 250 Users.
        /// </summary>
        private static LicenseFeatureInfo GetUsersFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(10, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(10);
            info.Description = "User Bands";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                info.Description += limit == int.MaxValue ?  " -- Unlimited Users" : string.Format(" -- {0} Users", limit);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        [Obsolete("Mobile Interface is deprecated.", true)]
        private static LicenseFeatureInfo GetMobileFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(11, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(11);
            info.Description = "Mobile Interface";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 12. Limit 2 or 3 adds a dual or tri configuration suffix, and any other limit
        /// adds nothing.
        /// </summary>
        private static LicenseFeatureInfo GetFailoverFeature(CheckFeatureDelegate checker, bool withSerial)
        {

            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(12, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(12);
            info.Description = "Contoso Failover";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                switch (limit)
                {
                    case 2: info.Description += " -- Dual config"; break;
                    case 3: info.Description += " -- Tri config"; break;
                }
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 13, with no limit text.
        /// </summary>
        private static LicenseFeatureInfo GetGatewayFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(13, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(13);
            info.Description = "ValvoVex Gateway";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        /// <summary>
        /// Feature 14, with no limit text.
        /// </summary>
        private static LicenseFeatureInfo GetFolderSharingFeature(CheckFeatureDelegate checker, bool withSerial)
        {
            LicenseFeatureInfo info;
            int limit = 0;
            int daysLeft = 0;
            bool production = true;
            string serialinfo = string.Empty;
            int errorcode = checker(14, ref limit, ref daysLeft, ref production, ref serialinfo);
            info = new LicenseFeatureInfo(14);
            info.Description = "Secure Folder Sharing";
            if (errorcode == 0)
            {
                info.Status = GetLicenseStatus(production);
                info.Expiration = GetExpirationDateTime(daysLeft);
                if (withSerial) info.Serial = serialinfo;
            }
            return info;
        }
        #region Helpers

        /// <summary>
        /// Returns the status of the license
        /// </summary>
        /// <param name="isProduction"></param>
        /// <returns></returns>
        private static LicenseFeatureStatus GetLicenseStatus(bool isProduction)
        {
            // A false production flag from the checker maps to Evaluation and true maps to
            // Production. The getters set the flag to true before the call, so a checker that
            // leaves it alone yields Production.
            if (!isProduction) return LicenseFeatureStatus.Evaluation; else return LicenseFeatureStatus.Production;
        }

        /// <summary>
        /// Given the 'daysleft' value returned by an entitlement decoder calculates when the license expires
        /// </summary>
        /// <param name="daysLeft"></param>
        /// <returns></returns>
        /// <remarks>Used within class above.</remarks>
        private static DateTime GetExpirationDateTime(int daysLeft)
        {
            // Add a day because what's being returned is negative in nature
            DateTime when ;

            try
            {
                // The expiry is the current local time plus daysLeft + 1 days, keeping the time of
                // day. daysLeft 30 gives 31 days from now, and daysLeft 0 gives this time
                // tomorrow.
                when = DateTime.Now;
                when = when.AddDays(daysLeft + 1);
            }
            catch (Exception)
            {
                // A day count whose result falls outside the DateTime range throws, and the expiry
                // is then reported as DateTime.MaxValue.
                when = DateTime.MaxValue;
            }
            return when;
            
        }
        #endregion
    }

}
