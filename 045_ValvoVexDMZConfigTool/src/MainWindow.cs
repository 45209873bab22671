/*
 * Defines the main form of the configuration tool and loads its settings without blocking the
 * window. The constructor builds the controls, shows a version read from the class library under
 * the web root, and takes the webfarm and gateway tabs out of the tab control. LoadConfig disables
 * the UI on the calling thread and then starts a worker thread that runs RunLoad. RunLoad reads
 * the current configuration into m_Config and fills the certificate, SSH and cipher data sets.
 * Whether that load works or fails, it then marshals LoadConfigEnd back to the UI thread, which
 * calls PopulateControls and re-enables the UI. m_DuringLoad stays true for that whole span.
 */
using System;
using System.Diagnostics;
using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;

using ValvoVex.DMZ.Core;


namespace ValvoVex.DMZ.ConfigTool
{
    /// <summary>
    /// Main window for Config Tool
    /// </summary>
    public partial class MainWindow : System.Windows.Forms.Form
    {
        /// <summary>
        /// Two spellings of the same name, one with a space and one without. Both are private, so
        /// only this class, across all its partial parts, can read them.
        /// </summary>
        private const string AZURE_SQL_DISPLAY = "Azure SQL";
        private const string AZURE_SQL = "AzureSQL";
        /// <summary>
        /// Public const, so any other assembly that reads it gets the value copied in when that
        /// assembly is built; a change here reaches such callers only after they are rebuilt. It is
        /// separate from the run-time version that the constructor puts into txtDMZConfigVersion.
        /// </summary>
        public const string VERSION = "13.0.3.41";
        /// <summary>
        /// Holds the configuration read by LoadConfigData, which runs on the worker thread. It is
        /// null until that first load, and each load replaces it with a new ConfigEditor rather
        /// than reloading the existing one.
        /// </summary>
        private ValvoVex.DMZ.Core.ConfigEditor m_Config;
        /// <summary>
        /// Private lock objects, one for service-status work and one for webfarm-status work. No
        /// outside code can reach them, so locks taken on them cannot contend with locks taken on
        /// the form itself.
        /// </summary>
        private object m_SvcStatusLockObj = new object();
        private object m_WebfarmStatusLockObj = new object();

        /// <summary>
        /// Change-tracking flags, each starting false when the form is built.
        /// </summary>
        private bool m_AllNeedsRestart = false;
        private bool m_FTPNeedsRestart = false;
        private bool m_SSHNeedsRestart = false;
        private bool m_SSLCiphersChanged = false;
        private bool m_SSLVersionsChanged = false;
        private bool m_GatewaySettingsChanged = false;
        private bool m_GatewayEnabledChanged = false;
        private bool m_FTPPassivePortChanged = false;

        /// <summary>
        /// Starts true, so the form counts as loading even before LoadConfig is first called.
        /// LoadConfigBegin sets it again, and LoadConfigEnd clears it as its very last step.
        /// </summary>
        bool m_DuringLoad = true;
        bool m_CtlHA = false;
        bool m_CtlWLBS = false;
        bool m_CtlGateway = false;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabLicense;
        private System.Windows.Forms.TabPage tabPaths;
        private System.Windows.Forms.TabPage tabEmail;
        private System.Windows.Forms.TabPage tabDatabase;
        private System.Windows.Forms.TabPage tabDebug;
        private System.Windows.Forms.TabPage tabSSH;
        private System.Windows.Forms.TabPage tabFTPPorts;
        private System.Windows.Forms.TabPage tabFTPCerts;
        private System.Windows.Forms.TabPage tabFTPIPs;
        private System.Windows.Forms.ListView lvLicenseStatus;
        private System.Windows.Forms.ColumnHeader colLicenseStatus;
        private System.Windows.Forms.ColumnHeader colLicenseDesc;
        private System.Windows.Forms.ColumnHeader colLicenseExpiration;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Button btnOK;
        private System.Windows.Forms.Button btnCancel;
        private System.Windows.Forms.Button btnApply;
        private System.Windows.Forms.Button btnHelp;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.GroupBox groupBox1;
        private System.Windows.Forms.Label lblPathDatabaseExample;
        private System.Windows.Forms.Label lblPathDatabase;
        private System.Windows.Forms.Label label8;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label7;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.Button btnPathWebApp;
        private System.Windows.Forms.TextBox txtPathWebApp;
        private System.Windows.Forms.Button btnPathNonWeb;
        private System.Windows.Forms.TextBox txtPathNonWeb;
        private System.Windows.Forms.FolderBrowserDialog folderBrowserDialogShared;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.TextBox txtPathMachine;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.Button btnPathDatabase;
        private System.Windows.Forms.TextBox txtPathDatabase;
        private System.Windows.Forms.Button btnPathISAPI;
        private System.Windows.Forms.TextBox txtPathISAPI;
        private System.Windows.Forms.Button btnPathFiles;
        private System.Windows.Forms.TextBox txtPathFiles;
        private System.Windows.Forms.TextBox txtPathBaseURL;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.TextBox txtPathMachine2;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.CheckBox cbIgnoreCertProblems;
        private System.Windows.Forms.GroupBox groupBox3;
        private NumericTextBox txtEmailTimeout;
        private System.Windows.Forms.Label label21;
        private System.Windows.Forms.Label label22;
        private System.Windows.Forms.TextBox txtEmailServer;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.Label label20;
        private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Label label25;
        private System.Windows.Forms.TextBox txtEmailErrors;
        private System.Windows.Forms.Label label107;
        private System.Windows.Forms.Label label108;
        private System.Windows.Forms.Label label109;
        private System.Windows.Forms.TextBox txtEmailCriticalErrors;
        private System.Windows.Forms.Label label26;
        private System.Windows.Forms.Label label24;
        private System.Windows.Forms.TextBox txtEmailReturn;
        private System.Windows.Forms.Label label23;
        private System.Windows.Forms.GroupBox groupBox8;
        private System.Windows.Forms.Label label53;
        private System.Windows.Forms.Label label45;
        private System.Windows.Forms.ComboBox cbDiagWebLevel;
        private System.Windows.Forms.NumericUpDown nudDiagWebSize;
        private System.Windows.Forms.Label label46;
        private System.Windows.Forms.NumericUpDown nudDiagSSHSize;
        private System.Windows.Forms.ComboBox cbDiagSSHLevel;
        private System.Windows.Forms.Label label48;
        private System.Windows.Forms.NumericUpDown nudDiagFTPSize;
        private System.Windows.Forms.ComboBox cbDiagFTPLevel;
        private System.Windows.Forms.Label label47;
        private System.Windows.Forms.GroupBox gbSvcStatus;
        private System.Windows.Forms.Label label56;
        private System.Windows.Forms.Label label55;
        private System.Windows.Forms.Label label54;
        private System.Windows.Forms.Label label52;
        private System.Windows.Forms.Label label51;
        private System.Windows.Forms.Label label50;
        private System.Windows.Forms.Label label49;
        private System.Windows.Forms.TextBox txtDiagStatusScheduler;
        private System.Windows.Forms.TextBox txtDiagStatusHelper;
        private System.Windows.Forms.TextBox txtDiagStatusSysStat;
        private System.Windows.Forms.TextBox txtDiagStatusDatabase;
        private System.Windows.Forms.TextBox txtDiagStatusSSH;
        private System.Windows.Forms.TextBox txtDiagStatusFTP;
        private System.Windows.Forms.TextBox txtDiagStatusWeb;
        private System.Windows.Forms.Button btnDiagStart;
        private System.Windows.Forms.Button btnDiagStop;
        private System.Windows.Forms.Label label57;
        private System.Windows.Forms.NumericUpDown nudDiagRefresh;
        private System.Windows.Forms.GroupBox groupBox12;
        private System.Windows.Forms.Button btnSSHView;
        private NumericTextBox txtSSHPort;
        private System.Windows.Forms.Label label66;
        private System.Windows.Forms.Label label70;
        private System.Windows.Forms.TextBox txtSSHKey;
        private System.Windows.Forms.Label label72;
        private System.Windows.Forms.TextBox txtSSHBindIP;
        private System.Windows.Forms.Label label71;
        private System.Windows.Forms.GroupBox groupBox13;
        private System.Windows.Forms.TextBox txtFTPPortsBindIP;
        private System.Windows.Forms.Label label74;
        private System.Windows.Forms.CheckBox cbFTPPortsAllowCCC;
        private System.Windows.Forms.CheckBox cbFTPPortsRequirePassive;
        private System.Windows.Forms.Label label92;
        private System.Windows.Forms.Label label93;
        private System.Windows.Forms.Label label94;
        private System.Windows.Forms.Label label95;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.GroupBox groupBox15;
        private System.Windows.Forms.GroupBox groupBox16;
        private System.Windows.Forms.CheckBox cbFTPIPNSecureEnabled;
        private System.Windows.Forms.Label label96;
        private System.Windows.Forms.Button btnFTPIPNATDown;
        private System.Windows.Forms.Button btnFTPIPNATUp;
        private System.Windows.Forms.Button btnFTPIPNSecureDown;
        private System.Windows.Forms.Button btnFTPIPNSecureUp;
        /// <summary>
        /// A Windows Forms timer raises Tick on the UI thread, so its handler can touch controls
        /// directly, unlike RunLoad, which has to go through Invoke.
        /// </summary>
        private System.Windows.Forms.Timer tmrSvcStatusRefresh;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lblLastRefresh;
        private System.Windows.Forms.Button btnStatusWebRun;
        private System.Windows.Forms.ImageList imageList1;
        private System.Windows.Forms.Button btnStatusSched;
        private System.Windows.Forms.Button btnStatusHelper;
        private System.Windows.Forms.Button btnStatusSysStat;
        private System.Windows.Forms.Button btnStatusDB;
        private System.Windows.Forms.Button btnStatusSSH;
        private System.Windows.Forms.Button btnStatusFTP;
        private System.Windows.Forms.Label label33;
        /// <summary>
        /// Holds the organization, certificate store and alternative certificate tables that
        /// LoadConfigData fills.
        /// </summary>
        private FTPCertificates ftpCertificates1;
        private System.Windows.Forms.DataGridView dgFTPCertsAlt;
        private System.Windows.Forms.DataGridView dgFTPNAT;
        private NATForPassive natForPassive1;
        private System.Windows.Forms.Button btnPathsFilesAdvanced;
        private System.Windows.Forms.DataGridView dgFTPNonSecure;
        private FTPNonSecure ftpNonSecure1;
        private System.Windows.Forms.TabPage tabSettings;
        private System.Windows.Forms.GroupBox groupBox11;
        private System.Windows.Forms.Button btnMiscIgnoreDNS;
        private System.Windows.Forms.Label label64;
        private System.Windows.Forms.Label label65;
        private NumericTextBox txtMiscDiskLow;
        private NumericTextBox txtMiscSessionTimeout;
        private System.Windows.Forms.TextBox txtMiscIgnoreDNS;
        private System.Windows.Forms.Label label67;
        private System.Windows.Forms.Label label68;
        private System.Windows.Forms.Label label69;
        private System.Windows.Forms.GroupBox groupBox10;
        private System.Windows.Forms.Label label63;
        private System.Windows.Forms.Label label62;
        private System.Windows.Forms.Label label61;
        private NumericTextBox txtMiscSkipCount;
        private NumericTextBox txtMiscInterval;
        private NumericTextBox txtMiscRetention;
        private System.Windows.Forms.Label label60;
        private System.Windows.Forms.Label label59;
        private System.Windows.Forms.Label label58;
        private System.Windows.Forms.ImageList imglstFeatureStatus;
        private System.Windows.Forms.GroupBox groupBox5;
        private System.Windows.Forms.GroupBox groupBox7;
        private NumericTextBox txtFTPPortsActive;
        private System.Windows.Forms.Label label86;
        private System.Windows.Forms.Label label87;
        private NumericTextBox txtFTPPortsImplicit;
        private System.Windows.Forms.Label label78;
        private System.Windows.Forms.Label label79;
        private NumericTextBox txtFTPPortsExplicit;
        private System.Windows.Forms.Label label75;
        private System.Windows.Forms.Label label76;
        private System.Windows.Forms.CheckBox cbFTPPortsEnforcePassiveRange;
        private NumericTextBox txtFTPPortsPassiveTo;
        private System.Windows.Forms.Label label88;
        private NumericTextBox txtFTPPortsPassiveFrom;
        private System.Windows.Forms.Label label90;
        private System.Windows.Forms.Label label91;
        private NumericTextBox txtFTPPortsImplicitOptional;
        private System.Windows.Forms.Label label80;
        private System.Windows.Forms.Label label81;
        private NumericTextBox txtFTPPortsExplicitOptional;
        private System.Windows.Forms.Label label83;
        private System.Windows.Forms.Label label84;
        private System.Windows.Forms.Label label73;
        private System.Windows.Forms.Label label98;
        /// <summary>
        /// Set once in the constructor from the version found in the class library under the web
        /// root, not from VERSION.
        /// </summary>
        private System.Windows.Forms.TextBox txtDMZConfigVersion;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.DataGridViewTextBoxColumn serverIPDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewComboBoxColumn CertificateID;
        private System.Windows.Forms.DataGridViewComboBoxColumn orgIDDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn clientPortsDataGridViewCheckBoxColumn;
        private System.Windows.Forms.Button btnFTPAltCertAdd;
        private System.Windows.Forms.Button btnFTPAltCertEdit;
        private System.Windows.Forms.Button btnFTPAltCertRemove;
        private System.Windows.Forms.Button btnFTPNATAdd;
        private System.Windows.Forms.Button btnFTPNATEdit;
        private System.Windows.Forms.Button btnFTPNATRemove;
        private System.Windows.Forms.Button btnFTPNonSecureAdd;
        private System.Windows.Forms.Button btnFTPNonSecureEdit;
        private System.Windows.Forms.Button btnFTPNonSecureRemove;
        private System.Windows.Forms.DataGridViewTextBoxColumn serverIPDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewTextBoxColumn nATIPDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colFTPNATClients;
        private System.Windows.Forms.DataGridViewTextBoxColumn colFTPNATSortColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn serverIPDataGridViewTextBoxColumn2;
        private System.Windows.Forms.DataGridViewTextBoxColumn clientIPDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colFTPNSSortColumn;
        private System.Windows.Forms.Label label77;
        private System.Windows.Forms.NumericUpDown numFTPConnectionLimit;
        private System.Windows.Forms.Button btnFTPDefaultCert;
        private System.Windows.Forms.TextBox txtFTPDefaultCert;
        /// <summary>
        /// LoadConfigBegin makes this label visible and stretches it over the client area of
        /// gbSvcStatus.
        /// </summary>
        private System.Windows.Forms.Label lblSvcStatusLoading;
        /// <summary>
        /// Created along with the other tab pages, but taken out of tabControl1 in the constructor.
        /// This field still refers to the page.
        /// </summary>
        private System.Windows.Forms.TabPage tabWebfarm;
        private System.Windows.Forms.GroupBox gbWebfarmNodeStatus;
        private System.Windows.Forms.Label lblWebfarmNodeID;
        private System.Windows.Forms.DataGridView dgNodeStatus;
        private WebfarmStatus webfarmStatus1;
        private System.Windows.Forms.Label label85;
        private System.Windows.Forms.Label lblWebfarmStatusRefresh;
        private System.Windows.Forms.Label label97;
        private System.Windows.Forms.NumericUpDown nudWebfarmStatusRefresh;
        private System.Windows.Forms.Timer tmrWebfarmStatusRefresh;
        private System.Windows.Forms.DataGridViewTextBoxColumn nodeIDDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lastPingDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn lastPingAgeDataGridViewTextBoxColumn;
        private System.Windows.Forms.Label lblWebfarmStatusLoading;
        private System.Windows.Forms.Label label89;
        private System.Windows.Forms.TextBox textBox3;
        private System.Windows.Forms.GroupBox groupBox6;
        /// <summary>
        /// Holds the organization, server key and alternative binding tables, which LoadConfigData
        /// loads in that order.
        /// </summary>
        private SSHAltBindings sshAltBindings1;
        private System.Windows.Forms.DataGridView dgSSHAltBindings;
        private System.Windows.Forms.Button btnSSHAltBindAdd;
        private System.Windows.Forms.Button btnSSHAltBindEdit;
        private System.Windows.Forms.Button btnSSHAltBindRemove;
        private System.Windows.Forms.GroupBox groupBox9;
        private System.Windows.Forms.DataGridView dgSSHServerKeys;
        private System.Windows.Forms.Button btnSSHKeyAdd;
        private System.Windows.Forms.Button btnSSHKeyEdit;
        private System.Windows.Forms.Button btnSSHKeyRemove;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn fingerprintDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn serverIPDataGridViewTextBoxColumn3;
        private System.Windows.Forms.DataGridViewComboBoxColumn ServerKeyName;
        private System.Windows.Forms.DataGridViewComboBoxColumn orgIDDataGridViewTextBoxColumn1;
        private System.Windows.Forms.Button licfileBtn;
        private System.Windows.Forms.GroupBox groupBox14;
        private System.Windows.Forms.GroupBox gbMySQL;
        private System.Windows.Forms.GroupBox groupBox19;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.TextBox textBox1;
        private System.Windows.Forms.TextBox txtDBMyDBName;
        private System.Windows.Forms.Label label28;
        private System.Windows.Forms.TextBox txtDBMyServer;
        private System.Windows.Forms.Label label30;
        private System.Windows.Forms.GroupBox groupBox18;
        private System.Windows.Forms.Label rootPwdLbl;
        private System.Windows.Forms.Label label101;
        private System.Windows.Forms.Label label100;
        private System.Windows.Forms.TextBox rootPwdConfirmTxt;
        private System.Windows.Forms.TextBox rootPwdTxt;
        private System.Windows.Forms.Label label99;
        private System.Windows.Forms.GroupBox groupBox17;
        private System.Windows.Forms.Label label35;
        private System.Windows.Forms.TextBox txtDBMyPass2;
        private System.Windows.Forms.TextBox txtDBMyPass1;
        private System.Windows.Forms.Label label34;
        private System.Windows.Forms.TextBox txtDBMyUser;
        private System.Windows.Forms.Label label32;
        private System.Windows.Forms.Button btnDBMyAdvanced;
        private System.Windows.Forms.Button btnDBMyTest;
        private System.Windows.Forms.Label lblDBMyPassword;
        private System.Windows.Forms.Label lblDBRootPassword;
        private System.Windows.Forms.CheckBox cbNATNonSecureFTP;
        private System.Windows.Forms.Button btnPathLogs;
        private System.Windows.Forms.TextBox txtPathLogs;
        private System.Windows.Forms.Label label29;
        private System.Windows.Forms.Label label31;
        private System.Windows.Forms.TabPage tabSSL;
        private System.Windows.Forms.DataGridView dgSSLCiphers;
        private System.Windows.Forms.Button btnSSLCipherDown;
        private System.Windows.Forms.Button btnSSLCipherUp;
        private System.Windows.Forms.GroupBox groupBox22;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.CheckBox checkBox1;
        private System.Windows.Forms.Button button2;
        private System.Windows.Forms.DataGridView dataGridView1;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn3;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn5;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn6;
        private System.Windows.Forms.DataGridViewTextBoxColumn dataGridViewTextBoxColumn7;
        private System.Windows.Forms.Button button3;
        private System.Windows.Forms.Button button4;
        private System.Windows.Forms.Button button5;
        private System.Windows.Forms.BindingSource cipherDataTableBindingSource;
        /// <summary>
        /// One of four CipherDataSet instances. This one is for SSL cipher suites, and the other
        /// three are for SSH ciphers, hash functions and key exchange algorithms. Each has its own
        /// CipherDataTable, filled in LoadConfigData.
        /// </summary>
        private CipherDataSet cipherDataSet;
        private System.Windows.Forms.BindingSource cipherDataSetBindingSource;
        private System.Windows.Forms.GroupBox gbMSSQL;
        private System.Windows.Forms.GroupBox groupBox21;
        private System.Windows.Forms.Label lblDBMSPassword;
        private System.Windows.Forms.TextBox txtDBMSPass1;
        private System.Windows.Forms.Label label40;
        private System.Windows.Forms.TextBox txtDBMSUser;
        private System.Windows.Forms.Label label38;
        private System.Windows.Forms.TextBox txtDBMSPass2;
        private System.Windows.Forms.Label label36;
        private System.Windows.Forms.GroupBox groupBox20;
        private System.Windows.Forms.TextBox txtDBMSServer;
        private System.Windows.Forms.Label label44;
        private System.Windows.Forms.Label label42;
        private System.Windows.Forms.TextBox txtDBMSName;
        private System.Windows.Forms.TextBox textBoxDbType2;
        private System.Windows.Forms.Label label18;
        private System.Windows.Forms.Label label37;
        private System.Windows.Forms.Button btnDBMSAdvanced;
        private System.Windows.Forms.Button btnDBMSTest;
        private System.Windows.Forms.RadioButton rdoMSSQLAuthType_Windows;
        private System.Windows.Forms.RadioButton rdoMSSQLAuthType_SQLServer;
        private System.Windows.Forms.GroupBox groupBoxSSLVersions;
        private System.Windows.Forms.CheckBox cbSSL20;
        private System.Windows.Forms.CheckBox cbTLS12;
        private System.Windows.Forms.CheckBox cbTLS11;
        private System.Windows.Forms.CheckBox cbTLS10;
        private System.Windows.Forms.CheckBox cbSSL30;
        private System.Windows.Forms.TabPage tabSSHCiphers;
        private System.Windows.Forms.DataGridView dgSSHCiphers;
        private System.Windows.Forms.Button btnSSHCipherDown;
        private System.Windows.Forms.Button btnSSHCipherUp;
        private System.Windows.Forms.GroupBox groupBoxSSHCiphers;
        private System.Windows.Forms.DataGridView dgSSHHashFunctions;
        private System.Windows.Forms.Button btnSSHHashFunctionDown;
        private System.Windows.Forms.Button btnSSHHashFunctionUp;
        private System.Windows.Forms.GroupBox groupBoxSSHHashFunctions;
        private CipherDataSet sshCiphersCipherDataSet;
        private CipherDataSet sshHashCipherDataSet;
        private CipherDataSet sshKexCipherDataSet;
        private System.Windows.Forms.DataGridViewCheckBoxColumn sslCipherEnabledDataGridViewCheckBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn cipherDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colDGVCiphersSortColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn sshHashEnableddataGridViewCheckBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSSHHashDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn sshHashdataGridViewTextBoxSortColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn sshCipherEnabledataGridViewCheckBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSSHCiphersdataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSSHCipherdataGridViewTextBoxSortColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn sshKexEnabledataGridViewCheckBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSSHKexdataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn colSSHKexdataGridViewTextBoxSortColumn;
        private System.Windows.Forms.Label lblSSLWarning;
        private System.Windows.Forms.Button btnSSHKeyMakeDefault;
        private System.Windows.Forms.TextBox txtLicenseInfo;
        private NumericTextBox txtMiscHTTPDataTimeout;
        private System.Windows.Forms.Label label41;
        private System.Windows.Forms.Label label39;
        private System.Windows.Forms.GroupBox groupBoxSSHKexAlgs;
        private System.Windows.Forms.DataGridView dgSSHKexAlgs;
        private System.Windows.Forms.Button btnSSHKexAlgDown;
        private System.Windows.Forms.Button btnSSHKexAlgUp;
        private System.Windows.Forms.TextBox txtEmailServerPwd;
        private System.Windows.Forms.TextBox txtEmailServerAccount;
        private System.Windows.Forms.Label label102;
        private System.Windows.Forms.Label label43;
        private System.Windows.Forms.CheckBox cbEmailServerIgnoreCertErrors;
        private System.Windows.Forms.CheckBox cbEmailServerSSL;
        private NumericTextBox txtEmailPort;
        private System.Windows.Forms.Label label103;
        private System.Windows.Forms.Label label104;
        private System.Windows.Forms.Button btnStatusXferStatusServer;
        private System.Windows.Forms.TextBox txtDiagXferStatusServer;
        private System.Windows.Forms.Label label105;
        private System.Windows.Forms.TabPage tabFilesystem;
        /// <summary>
        /// EnableAzureBlobControls shows or hides this group as a whole.
        /// </summary>
        private System.Windows.Forms.GroupBox groupBoxAzureBlobs;
        private System.Windows.Forms.TextBox textBoxAzureContainer;
        private System.Windows.Forms.Label labelAzureContainer;
        private System.Windows.Forms.TextBox textBoxAzureKey;
        private System.Windows.Forms.Label labelAzureKey;
        private System.Windows.Forms.TextBox textBoxAzureStorageAccount;
        private System.Windows.Forms.Label labelAzureStorageAccount;
        private System.Windows.Forms.GroupBox groupBoxFilesystem;
        private System.Windows.Forms.RadioButton radioButtonAzureBlobs;
        private System.Windows.Forms.RadioButton radioButtonWindows;
        private System.Windows.Forms.Button buttonTest;
        /// <summary>
        /// Like tabWebfarm, this page is removed from tabControl1 in the constructor but stays
        /// referenced by this field.
        /// </summary>
        private System.Windows.Forms.TabPage tabGateway;
        private System.Windows.Forms.GroupBox gbLicensedServices;
        private System.Windows.Forms.Button btnStatusGateway;
        private System.Windows.Forms.TextBox txtStatusGateway;
        private System.Windows.Forms.Label lblStatusGateway;
        private System.Windows.Forms.Button btnStatusWLBS;
        private System.Windows.Forms.TextBox txtStatusWLBS;
        private System.Windows.Forms.Label lblStatusWLBS;
        private System.Windows.Forms.Button btnStatusHA;
        private System.Windows.Forms.TextBox txtDiagStatusHA;
        private System.Windows.Forms.Label lblStatusHA;
        private System.Windows.Forms.GroupBox gbGatewayTunnels;
        private System.Windows.Forms.Label lblGatewayHTTPS;
        private System.Windows.Forms.Label lblGatewayHTTPSPort;
        private System.Windows.Forms.Label lblGatewayHTTPSTransferPort;
        private System.Windows.Forms.Label lblGatewayFTP;
        private System.Windows.Forms.Label lblGatewayFTPPort;
        private System.Windows.Forms.Label lblGatewaySSH;
        private System.Windows.Forms.Label lblGatewaySSHPort;
        private System.Windows.Forms.CheckBox cbSshEnable;
        private System.Windows.Forms.CheckBox cbFtpEnable;
        private System.Windows.Forms.CheckBox cbHttpsEnable;
        private System.Windows.Forms.GroupBox gbGatewaySettings;
        private System.Windows.Forms.Label lblGatewayPort;
        private System.Windows.Forms.CheckBox cbGatewayEnable;
        private System.Windows.Forms.Label lblGatewayHostname;
        private System.Windows.Forms.TextBox txtSSHTunnelPort;
        private System.Windows.Forms.TextBox txtFTPTunnelPort;
        private System.Windows.Forms.TextBox txtHTTPSTransferTunnelPort;
        private System.Windows.Forms.TextBox txtHTTPSPortRangeStart;
        private System.Windows.Forms.TextBox txtGatewayServerPort;
        private System.Windows.Forms.TextBox txtGatewayHostname;
        private System.Windows.Forms.Label lblGatewaySshKey;
        private System.Windows.Forms.Button btnGatewaySshViewKey;
        private System.Windows.Forms.TextBox txtGatewaySshKey;
        private System.Windows.Forms.Button btnGatewaySshGenerateKey;
        private System.Windows.Forms.Button btnGatewayResetHostKeys;
        private System.Windows.Forms.TextBox txtHTTPSPortRangeEnd;
        private System.Windows.Forms.Label lblGatewayHTTPSPortTo;
        private System.Windows.Forms.Button btnStatusKeyManagementService;
        private System.Windows.Forms.TextBox txtDiagKeyManagementService;
        private System.Windows.Forms.Label label106;
        private System.Windows.Forms.Label lblDiagFlushIntervalSecondsUnit;
        private System.Windows.Forms.Label lblDiagFlushIntervalSeconds;
        private System.Windows.Forms.NumericUpDown nudDiagFlushIntervalSeconds;
        private System.Windows.Forms.CheckBox chkDiagFlushOnWrite;

        public MainWindow()
        {
            // Must run first. It creates every control, and the lines below read and change
            // txtDMZConfigVersion and tabControl1, which are null until then.
            InitializeComponent();

            // The class library is expected under a bin folder of the web root. The branch avoids
            // a doubled or missing separator: "C:\web" and "C:\web\" both give
            // "C:\web\bin\ValvoVex.DMZ.ClassLib.dll".
            string sPath = SystemSettings.WebRoot;
            // WebRoot must not be null here. If it were, EndsWith would throw and the form would
            // not be built.
            if (!sPath.EndsWith("\\"))
                sPath += "\\bin\\ValvoVex.DMZ.ClassLib.dll";
            else
                sPath += "bin\\ValvoVex.DMZ.ClassLib.dll";

            // The returned string goes into the text box unchecked, so whatever GetDMZVersion
            // gives back for this path, empty or not, is what the user sees.
            string sVersion = MIDMZUtility.GetDMZVersion(sPath);
            txtDMZConfigVersion.Text = sVersion;

            // Removing the pages hides them from the user. TabPages.Remove does not dispose them,
            // so they can be added back later through the same fields.
            tabControl1.TabPages.Remove(tabWebfarm);

            tabControl1.TabPages.Remove(tabGateway);
        }

        /// <summary>
        /// Loads configuration data, while displaying a progress window
        /// so the user knows what's going on.
        /// </summary>
        public void LoadConfig()
        {
            // Runs on the caller's thread, which must be the UI thread because it changes
            // controls. Doing it before the thread starts means the UI is already disabled before
            // RunLoad could reach LoadConfigEnd and re-enable it.
            LoadConfigBegin();

            // The thread is not kept or joined. LoadConfig returns at once, and the only sign that
            // loading has finished is LoadConfigEnd running on the UI thread.
            Thread load = new Thread(new ThreadStart(this.RunLoad));
            // A new Thread is a foreground thread unless IsBackground is set, so the process keeps
            // running until RunLoad returns, even if the form is closed first.
            load.Start();
        }

        /// <summary>
        /// Disables the UI and shows the loading labels before data is loaded.
        /// </summary>
        public void LoadConfigBegin()
        {
            // Set again here so that calling LoadConfig a second time, after an earlier load has
            // finished, marks the form as loading once more.
            m_DuringLoad = true;
            // Disabling the tab control disables every page and control on it at once, so none of
            // them can be edited while the worker thread fills the data sets.
            this.tabControl1.Enabled = false;
            // Only OK is disabled. Cancel, Apply and Help stay enabled while loading.
            this.btnOK.Enabled = false;
            // The cursor is set on the form, so the wait cursor shows over the form and its child
            // controls until LoadConfigEnd resets it.
            this.Cursor = Cursors.WaitCursor;

            // Show label here
            this.lblSvcStatusLoading.Visible = true;
            // Places the label over the group box's client area with a margin. For example, if
            // gbSvcStatus has a client area of 400 by 200, the label becomes 390 by 190 with its
            // top-left corner at (5, 15).
            this.lblSvcStatusLoading.Top = 15;
            this.lblSvcStatusLoading.Left = 5;
            this.lblSvcStatusLoading.Width = this.gbSvcStatus.ClientSize.Width - 10;
            this.lblSvcStatusLoading.Height = this.gbSvcStatus.ClientSize.Height - 10;

            this.lblWebfarmStatusLoading.Visible = true;
            // Uses twice the side margins of the service label. A client area of 400 by 200 gives
            // a label of 380 by 180 with its top-left corner at (10, 15).
            this.lblWebfarmStatusLoading.Top = 15;
            this.lblWebfarmStatusLoading.Left = 10;
            this.lblWebfarmStatusLoading.Width = this.gbWebfarmNodeStatus.ClientSize.Width - 20;
            this.lblWebfarmStatusLoading.Height = this.gbWebfarmNodeStatus.ClientSize.Height - 20;
        }

        /// <summary>
        /// This just re-enables the controls we disabled on
        /// LoadConfigBegin. This gets called once we're done loading.
        /// </summary>
        public void LoadConfigEnd()
        {
            // PopulateControls runs before the UI is re-enabled and before m_DuringLoad is
            // cleared. Anything that checks the flag while the controls are being filled still
            // sees a load in progress, and the user cannot edit tabs that are only half filled.
            this.PopulateControls();
            this.tabControl1.Enabled = true;
            this.btnOK.Enabled = true;
            this.Cursor = Cursors.Default;
            this.m_DuringLoad = false;
        }

        /// <summary>
        /// Called from the non-GUI thread to load configuration data.
        /// </summary>
        public void RunLoad()
        {
            try
            {
                // Runs on the worker thread and fills only data objects here. Controls are filled
                // later, on the UI thread, by LoadConfigEnd.
                LoadConfigData();
            }
            catch (Exception ex)
            {
                // The message includes the stack trace. It is shown from the worker thread with no
                // owner window, so it does not block the form's own thread. The finally block runs
                // only after the user closes the box, so the UI stays disabled until then.
                MessageBox.Show("Error loading data: " + ex.Message + "\r\n" + ex.StackTrace, "Error", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
            finally
            {
                // Load worked or failed, either way, turn UI back on, unless the window is already gone
                try
                {
                    // Invoke marshals LoadConfigEnd to the UI thread and waits for it to finish,
                    // because controls may only be changed on the thread that created them. The
                    // filter swallows the exception only when the form is disposed or has no
                    // handle, as when the user closes the form mid-load. ObjectDisposedException
                    // derives from InvalidOperationException, so it is covered too. Any other
                    // exception propagates out of the worker thread.
                    this.Invoke(new GenericDelegate(this.LoadConfigEnd));
                }
                catch (InvalidOperationException) when (this.IsDisposed || !this.IsHandleCreated) { }
            }
        }

        /// <summary>
        /// Load
        /// </summary>
        public void LoadConfigData()
        {
            // Each call builds a fresh ConfigEditor. The field is assigned before LoadCurrentDMZ
            // runs, so if that throws, m_Config already points at the new, partly loaded editor,
            // every step below is skipped, and RunLoad's catch and finally take over.
            this.m_Config = new ConfigEditor();
            this.m_Config.LoadCurrentDMZ();

            // Load FTPCertificates
            this.ftpCertificates1.Organization.LoadData();
            // Organizations and the certificate store load without arguments. Only the alternative
            // certificate rows come from m_Config, which is why LoadCurrentDMZ must come first.
            this.ftpCertificates1.CertificateStore.LoadData();
            this.ftpCertificates1.AlternativeCertificates.LoadData(m_Config.FTPCertAlt);

            // Load SSH info
            this.sshAltBindings1.Organizations.LoadData();
            // Server keys and alternative bindings come from m_Config, while organizations do not.
            // If any LoadData call throws, the tables after it in this method stay unloaded.
            this.sshAltBindings1.ServerKeys.LoadData(m_Config.SSHServerKeys);
            this.sshAltBindings1.AlternativeBindings.LoadData(m_Config.SSHAltBindings);

            // Load cipher stuff
            this.cipherDataSet.CipherDataTable.LoadData(m_Config.SSLCipherSuites, true);
            // The SSL cipher suite call above passes true as its second argument, while these
            // three SSH lists pass false. Each list goes into its own data set, so they do not
            // share rows.
            this.sshCiphersCipherDataSet.CipherDataTable.LoadData(m_Config.SSHCiphers, false);
            this.sshHashCipherDataSet.CipherDataTable.LoadData(m_Config.SSHHashFunctions, false);
            this.sshKexCipherDataSet.CipherDataTable.LoadData(m_Config.SSHKexAlgs, false);
        }

        /// <summary>
        /// Shows or hides the Azure blob controls.
        /// </summary>
        /// <param name="bShowAzureBlobControls"></param>
        private void EnableAzureBlobControls(bool bShowAzureBlobControls)
        {
            // Only Visible changes; the Enabled state of the group and its child controls stays as
            // it was. Hiding the group box also hides every control inside it.
            this.groupBoxAzureBlobs.Visible = bShowAzureBlobControls;
        }
    }
}
