/*
 * Runs a seven-page wizard that gathers MySQL source settings and SQL Server or Azure SQL target
 * settings into the converter's shared config, then runs the conversion. Text boxes flow through
 * UpdateConfig into m_converter.Config. PrepConns pushes that config and then resets the
 * converter's connections, so every connect, test or validation step calls it first.
 * BeforeSwitchPages blocks leaving a page until a live connection or check passes, and
 * AfterSwitchPages reacts to the page being entered. The conversion runs on a worker thread whose
 * events are marshalled back to the UI thread, and the worker ends by advancing to the finish
 * page, which reads the converter's final ReallyDone, Stage and Status.
 */
namespace MyToMS {
    using System; 

    using System.ComponentModel;
    using System.Drawing;
    using System.Data;
    using System.Windows.Forms;

    using System.IO;
    using System.Data.SqlClient;
    using MySql.Data.MySqlClient;
    using System.Text;
    using Microsoft.Win32;
    using ValvoVex.DMZ.Core;
    using ValvoVex.DB;


    /// <summary>
    /// Form that owns the wizard control and every settings field. All of its state beyond the
    /// controls lives in m_converter and m_logpath.
    /// </summary>
    public class ConvertWizard : System.Windows.Forms.Form {

        /// <summary>
        /// Tool version number
        /// </summary>
        public const string VERSION = "13.0.3.41";


        /// <summary>
        /// Minimum ValvoVex DMZ version required
        /// </summary>
        public const string MINDMZVERSION = "6.3.0.0";

        #region Data
        /// <summary>
        /// Converter shared by every handler; set once in the constructor. It holds the config that
        /// UpdateConfig writes, the open connection used by the page checks, and the stage and
        /// status read when the finish page appears.
        /// </summary>
        SQLConvertUtility m_converter;

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Page order comes from Pages.AddRange in InitializeComponent. The switch handlers match
        /// pages by their Name strings, so renaming a page silently drops it from those switches.
        /// </summary>
        private CristiPotlog.Controls.Wizard wizard1;
        private CristiPotlog.Controls.WizardPage pgMySQL;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txtMySQLUser;
        private System.Windows.Forms.TextBox txtMySQLDatabase;
        private System.Windows.Forms.TextBox txtMySQLServer;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.TextBox txtMySQLPassword;
        private CristiPotlog.Controls.WizardPage pgWelcome;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Label lblIntro;
        private System.Windows.Forms.Button btnTestMySQL;
        private CristiPotlog.Controls.WizardPage pgSQLServer;
        private System.Windows.Forms.Button btnTestSQLServer;
        private System.Windows.Forms.TextBox txtSQLServerInstance;
        private System.Windows.Forms.Label label8;
        private CristiPotlog.Controls.WizardPage pgFinish;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.RadioButton rbWinAuth;
        private System.Windows.Forms.TextBox txtSQLPassword;
        private System.Windows.Forms.TextBox txtSQLUser;
        private System.Windows.Forms.Label label11;
        private System.Windows.Forms.Label label12;
        private System.Windows.Forms.GroupBox groupBoxAuthenType;
        private System.Windows.Forms.RadioButton rbSQLAuth;
        private CristiPotlog.Controls.WizardPage pgSQLServer2;
        private System.Windows.Forms.GroupBox groupBox2;
        private System.Windows.Forms.RadioButton rbSQLMOVEitAuth;
        private System.Windows.Forms.RadioButton rbSQLMOVEitAuthWindows;
        private System.Windows.Forms.TextBox txtSQLMOVEitPassword;
        private System.Windows.Forms.TextBox txtSQLMOVEitUser;
        private System.Windows.Forms.Label label13;
        private System.Windows.Forms.Label label14;
        private System.Windows.Forms.TextBox txtSQLServerDatabase;
        private System.Windows.Forms.Label label16;
        private System.Windows.Forms.TextBox txtSQLMirror;
        private System.Windows.Forms.Label label17;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.Label label18;
        private CristiPotlog.Controls.WizardPage pgConfirm;
        private System.Windows.Forms.TextBox txtSettings;
        private System.Windows.Forms.Label lblConfirm;
        private System.Windows.Forms.Label label20;
        private CristiPotlog.Controls.WizardPage pgDoConversion;
        private System.Windows.Forms.Label lblStartServs;
        private System.Windows.Forms.Label lblStopServs;
        private System.Windows.Forms.Label lblVerifyDB;
        private System.Windows.Forms.Label lblComplete;
        private System.Windows.Forms.Label lblRegistry;
        private System.Windows.Forms.Label lblCopyDB;
        private System.Windows.Forms.Label lblCreateDB;
        private System.Windows.Forms.Label lblSteps;
        private System.Windows.Forms.Label lblStatus;
        private System.Windows.Forms.ProgressBar pbConversionProgress;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label label15;
        private System.Windows.Forms.Label label21;
        private System.Windows.Forms.TextBox txtError;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.ProgressBar pbActionProgress;
        private System.Windows.Forms.CheckBox chkVerifyData;
        private System.Windows.Forms.Label label22;
        private System.Windows.Forms.TextBox txtSQLMOVEitPasswordConfirm;
        private System.Windows.Forms.GroupBox groupBoxDBType;
        private System.Windows.Forms.RadioButton rdAzureSQL;
        private System.Windows.Forms.RadioButton rdSQLServer;
        #endregion

        #region GUI

        /// <summary>
        /// These delegate types let Invoke run the matching update method on the UI thread when a
        /// converter event arrives from the worker thread.
        /// </summary>
        private delegate void WizardNextDelegate();
        private delegate void UpdateStageDelegate(ConvertStage Stage);
        private delegate void UpdateStatusTextDelegate(string Status);
        private delegate void UpdateProgressBarDelegate(int Max, int Progress);


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="Converter"></param>
        /// <param name="LogPath"></param>
        public ConvertWizard(SQLConvertUtility Converter, string LogPath) {
            // InitializeComponent must run first so lblIntro exists. Its resource text is then
            // used as a format string, so a {0} in it receives MINDMZVERSION, and any other
            // unescaped brace would make string.Format throw.
            InitializeComponent();
            lblIntro.Text = string.Format(lblIntro.Text, MINDMZVERSION);
            this.m_converter = Converter;
            // Kept only to be shown in the finish-page text, for both success and failure.
            this.m_logpath = LogPath;
        }


        /// <summary>
        /// Whether to skip service start/stop
        /// </summary>
        public bool SkipServices {
            // Pass-through to the converter. It must be set before the conversion page is reached,
            // because DoConversion reads it to grey out the stop/start service labels.
            get {
                return m_converter.SkipServices;
            }
            set {
                m_converter.SkipServices = value;
            }
        }


        /// <summary>
        /// Update the configuration file from the UI
        /// </summary>
        private void UpdateConfig() {
            // The converter's config object is modified in place, so later calls through
            // m_converter see these values at once.
            SQLConvertConfig config = m_converter.Config;

            config.MySQLServer = txtMySQLServer.Text;
            config.MySQLUser = txtMySQLUser.Text;
            config.MySQLPassword = txtMySQLPassword.Text;

            config.MySQLDatabase = txtMySQLDatabase.Text;

            config.MSSQLServer = txtSQLServerInstance.Text;

            // Any choice other than SQL authentication maps to Windows authentication, for both
            // the admin login and the ValvoVex login.
            config.MSSQLAdminAuth = (rbSQLAuth.Checked ? SQLAuthMode.SQLAUTH : SQLAuthMode.WINAUTH);
            config.MSSQLAdminUser = txtSQLUser.Text;
            config.MSSQLAdminPassword = txtSQLPassword.Text;

            config.MSSQLDatabase = txtSQLServerDatabase.Text;

            config.MSSQLMOVEitAuth = (rbSQLMOVEitAuth.Checked ? SQLAuthMode.SQLAUTH : SQLAuthMode.WINAUTH);
            config.MSSQLMOVEitUser = txtSQLMOVEitUser.Text;
            config.MSSQLMOVEitPassword = txtSQLMOVEitPassword.Text;

            config.MSSQLMirror = txtSQLMirror.Text;

            // Each tab and CRLF lays out one setting per line in the multiline txtSettings box on
            // the confirm page.
            const string SETTINGMYSQL =
                "MySQL Settings:\r\n" +
                    "\tServer: {0}\r\n" +
                    "\tDatabase: {1}\r\n" +
                    "\tUser: {2}\r\n" +
                    "\tPassword: {3}\r\n";

            // Placeholders are matched by index to the argument list below, so adding or moving a
            // line means keeping those positions aligned.
            const string SETTINGSQL =
                "SQL Server Settings:\r\n" +
                    "\tServer\\Instance: {0}\r\n" +
                    "\tAdmin Authentication: {1}\r\n" +
                    "\tAdmin User: {2}\r\n" +
                    "\tAdmin Password: {3}\r\n" +
                    "\tDatabase Name: {4}\r\n" +
                    "\tDatabase User: {6}\r\n" +
                    "\tDatabase Password: {7}\r\n" +
                    "\tPerform Full Data Verification: {8}";

            // Rebuilt on every UpdateConfig, so any PrepConns call refreshes the confirm summary.
            // Passwords go through TechBase.SafelyDescribePassword instead of being printed
            // directly. The verify line reads the checkbox directly, while the converter's flag is
            // set separately in chkVerifyData_CheckedChanged.
            txtSettings.Text = String.Format(SETTINGMYSQL,
                config.MySQLServer,
                config.MySQLDatabase,
                config.MySQLUser,
                TechBase.SafelyDescribePassword(config.MySQLPassword)) +

                String.Format(SETTINGSQL,
                    config.MSSQLServer,
                    config.MSSQLAdminAuth.ToString(),
                    config.MSSQLAdminUser,
                    TechBase.SafelyDescribePassword(config.MSSQLAdminPassword),
                    config.MSSQLDatabase,
                    config.MSSQLMOVEitAuth.ToString(),
                    config.MSSQLMOVEitUser,
                    TechBase.SafelyDescribePassword(config.MSSQLMOVEitPassword),
                    chkVerifyData.Checked ? "Yes" : "No");

        }


        /// <summary>
        /// Prepares the converter class to perform the operation, namely updating the config file
        /// from the UI, and resetting all forms of caching we may be using that would prevent us
        /// from testing a connection with new parameters.
        /// </summary>
        private void PrepConns() {
            // The config must be updated before the converter resets its connections, or those
            // connections would be rebuilt from stale values.
            UpdateConfig(); // Update the config from the UI
            m_converter.PrepConns();
        }


        /// <summary>
        /// Do the conversion.
        /// </summary>
        private void DoConversion() {
            // Called on the UI thread when the conversion page is entered. Validation happens
            // here, before any event is wired or any thread is started, so a bad config only shows
            // a message box.
            try {
                // Update the connection info
                PrepConns();
                m_converter.Config.ValidateConversion();

                // Set up for conversion
                m_converter.StageChangeEvent += new SQLConvertUtility.StageChangeEventHandler(
                    ConvertUtil_StageChangeEvent);
                m_converter.ConversionProgressChangeEvent += new SQLConvertUtility.ProgressChangeEventHandler(
                    ConvertUtil_ConversionProgressChangeEvent);
                m_converter.ActionProgressChangeEvent += new SQLConvertUtility.ProgressChangeEventHandler(
                    ConvertUtil_ActionProgressChangeEvent);
                m_converter.StatusChangeEvent += new SQLConvertUtility.StatusChangeEventHandler(
                    ConvertUtil_StatusChangeEvent);

                // With SkipServices set, both service labels are drawn disabled, because those
                // stages are not expected to run.
                lblStopServs.Enabled = lblStartServs.Enabled = !m_converter.SkipServices;

                // A plain Thread defaults to foreground, so the process stays alive until the
                // conversion returns even if the form closes.
                System.Threading.Thread t = new System.Threading.Thread(new System.Threading.ThreadStart(RunConversionMethod));
                t.Start();
            }
            catch (Exception ex) {
                MessageBox.Show(ex.Message);
            }
        }


        /// <summary>
        /// Runs on the worker thread. The finally block always advances the wizard, whether
        /// DoConversion returned or threw. The next page, pgFinish, then decides between success
        /// and failure from ReallyDone, not from this catch. Invoke blocks the worker until the UI
        /// thread has run Next.
        /// </summary>
        private void RunConversionMethod() {

            try {
                m_converter.DoConversion();
            } 
            catch (Exception ex) {
                MessageBox.Show(ex.Message);
            } 
            finally {
                Invoke(new WizardNextDelegate(wizard1.Next));
            }
        }

        /// <summary>
        /// Shows the current stage in bold, earlier stages in regular and later stages in italic.
        /// For Copy, Stop Services and Create Database become regular, Copy Database becomes bold,
        /// and Verify, Registry, Start Services and Complete become italic. A stage value not
        /// listed in the switch leaves every label unchanged. Each Font is derived from
        /// lblSteps.Font with only its style replaced.
        /// </summary>
        private void UpdateStage(ConvertStage Stage) {
            Font Italic = new Font(lblSteps.Font, FontStyle.Italic);
            Font Bold = new Font(lblSteps.Font, FontStyle.Bold);
            Font Normal = new Font(lblSteps.Font, FontStyle.Regular);

            switch (Stage) {
                case ConvertStage.Start:
                    lblStopServs.Font = lblCreateDB.Font = lblCopyDB.Font = lblVerifyDB.Font = lblRegistry.Font =
                        lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.StopSvcs:
                    lblStopServs.Font = Bold;
                    lblCreateDB.Font = lblCopyDB.Font = lblVerifyDB.Font = lblRegistry.Font =
                        lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.Create:
                    lblStopServs.Font = Normal;
                    lblCreateDB.Font = Bold;
                    lblCopyDB.Font = lblVerifyDB.Font = lblRegistry.Font =
                        lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.Copy:
                    lblStopServs.Font = lblCreateDB.Font = Normal;
                    lblCopyDB.Font = Bold;
                    lblVerifyDB.Font = lblRegistry.Font = lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.Verify:
                    lblStopServs.Font = lblCreateDB.Font = lblCopyDB.Font = Normal;
                    lblVerifyDB.Font = Bold;
                    lblRegistry.Font = lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.Registry:
                    lblStopServs.Font = lblCreateDB.Font = lblCopyDB.Font = lblVerifyDB.Font = Normal;
                    lblRegistry.Font = Bold;
                    lblStartServs.Font = lblComplete.Font = Italic;
                    break;
                case ConvertStage.StartSvcs:
                    lblStopServs.Font = lblCreateDB.Font = lblCopyDB.Font = lblVerifyDB.Font = lblRegistry.Font = Normal;
                    lblStartServs.Font = Bold;
                    lblComplete.Font = Italic;
                    break;
                case ConvertStage.Complete:
                    lblStopServs.Font = lblCreateDB.Font = lblCopyDB.Font = lblVerifyDB.Font = lblRegistry.Font =
                        lblStartServs.Font = Normal;
                    lblComplete.Font = Bold;
                    break;
            }
        }

        /// <summary>
        /// Converter events arrive on the worker thread, where InvokeRequired is true. Invoke is
        /// synchronous, so the worker waits for the label update. A call already on the UI thread
        /// updates directly.
        /// </summary>
        private void ConvertUtil_StageChangeEvent(object sender, SQLConvertUtility.StageChangeEventArgs e) {
            if (InvokeRequired) {
                Invoke(new UpdateStageDelegate(UpdateStage), new object[] { e.Stage });
            }
            else {
                UpdateStage(e.Stage);
            }
        }


        /// <summary>
        /// Maximum is changed only when it differs, and before Value, so a Progress up to the new
        /// Max is accepted. Only the upper end is clamped: with Max 100 and Progress 130, Value
        /// becomes 100. Progress must not be below the bar's Minimum, which is 0 by default, or
        /// ProgressBar throws.
        /// </summary>
        private void UpdateConversionProgressBar(int Max, int Progress) {
            if (pbConversionProgress.Maximum != Max) {
                pbConversionProgress.Maximum = Max;
            }
            pbConversionProgress.Value = (Progress > Max ? Max : Progress);
        }

        /// <summary>
        /// Same rules as the overall bar, applied to the bar for the current action within a stage.
        /// </summary>
        private void UpdateActionProgressBar(int Max, int Progress) {
            if (pbActionProgress.Maximum != Max) {
                pbActionProgress.Maximum = Max;
            }
            pbActionProgress.Value = (Progress > Max ? Max : Progress);
        }

        /// <summary>
        /// The overall-progress event is marshalled the same way as the stage event, passing Max
        /// and Progress in that order to match the delegate.
        /// </summary>
        private void ConvertUtil_ConversionProgressChangeEvent(object sender,
            SQLConvertUtility.ProgressChangeEventArgs e) {

            if (InvokeRequired) {
                Invoke(new UpdateProgressBarDelegate(UpdateConversionProgressBar), new object[] { e.Max, e.Progress });
            }
            else {
                UpdateConversionProgressBar(e.Max, e.Progress);
            }
        }

        /// <summary>
        /// Drives the second bar. It shares the same delegate type, so only the target method
        /// differs.
        /// </summary>
        private void ConvertUtil_ActionProgressChangeEvent(object sender, SQLConvertUtility.ProgressChangeEventArgs e) {
            if (InvokeRequired) {
                Invoke(new UpdateProgressBarDelegate(UpdateActionProgressBar), new object[] { e.Max, e.Progress });
            }
            else {
                UpdateActionProgressBar(e.Max, e.Progress);
            }
        }

        /// <summary>
        /// Only touched on the UI thread, through ConvertUtil_StatusChangeEvent.
        /// </summary>
        private void UpdateStatusText(string Status) {
            lblStatus.Text = Status;
        }

        /// <summary>
        /// The converter's status text is shown live here. The same Status value is read again for
        /// the failure message on the finish page.
        /// </summary>
        private void ConvertUtil_StatusChangeEvent(object sender, SQLConvertUtility.StatusChangeEventArgs e) {
            if (InvokeRequired) {
                Invoke(new UpdateStatusTextDelegate(UpdateStatusText), new object[] { e.Status });
            }
            else {
                UpdateStatusText(e.Status);
            }
        }


        /// <summary>
        /// Generate a friendly step name based on the stage
        /// </summary>
        /// <param name="Stage">Stage</param>
        /// <returns>String name for the stage</returns>
        private string ConvertStageToName(ConvertStage Stage) {
            // Used only in the failure text on the finish page. Start, Complete and any other
            // value fall to "Unknown", so a failure reported at Start reads "during the Unknown
            // stage".
            switch (Stage) {
                case ConvertStage.StopSvcs:
                    return "Stop Services";
                case ConvertStage.Create:
                    return "Create Database";
                case ConvertStage.Copy:
                    return "Copy Database";
                case ConvertStage.Verify:
                    return "Verify Data";
                case ConvertStage.Registry:
                    return "Set Registry";
                case ConvertStage.StartSvcs:
                    return "Start Services";
                default:
                    return "Unknown";
            }
        }

        #endregion

        #region Page navigation functions
        /// <summary>
        /// Keys on the page being left. Setting e.Cancel keeps the wizard on that page, so each
        /// case acts as a gate that needs a working connection or valid input before moving on.
        /// </summary>
        private void wizard1_BeforeSwitchPages(object sender, CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventArgs e) {
            switch (wizard1.Pages[e.OldIndex].Name) {
                case "pgMySQL":
                    PrepConns();
                    try {
                        // A real connection attempt, not just config validation. Disconnect runs
                        // after the try/catch, whatever the outcome.
                        m_converter.ConnectMySQL();
                    } catch (Exception ex) {
                        MessageBox.Show(ex.Message);
                        e.Cancel = true;
                    }

                    m_converter.Disconnect();
                    break;

                case "pgSQLServer":
                    PrepConns();
                    try {
                        // Connects to the master database because the target database may not
                        // exist yet.
                        m_converter.ConnectSQLServer(SQLDBToConnectToType.MASTER_DB);

                        // Only the SQL Server dialect needs mixed authentication, since a SQL
                        // login is created for the product. Azure SQL skips this query.
                        if (m_converter.Config.DBDialect == DBDialectType.Default) {
                            if (!m_converter.CheckMixedAuthMode()) {
                                throw new Exception("SQL Server must be configured for Mixed authentication mode");
                            }
                        }
                    } catch (Exception ex) {
                        MessageBox.Show(ex.Message);
                        e.Cancel = true;
                    }

                    m_converter.Disconnect();
                    break;

                case "pgSQLServer2":
                    // Checked before any database call, so a mismatch never reaches the server.
                    if (txtSQLMOVEitPassword.Text != txtSQLMOVEitPasswordConfirm.Text) {
                        MessageBox.Show("Passwords do not match.", "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        e.Cancel = true;
                    } else {
                        PrepConns();
                        // Only when the target database already exists. If it does not,
                        // ShouldDropAndRecreateTargetDB is left as it was.
                        if (m_converter.SQLServerDatabaseExists()) {
                            if (m_converter.Config.DBDialect == DBDialectType.Default) {
                                // For SQL Server, the flag is set before asking. Answering No
                                // cancels the page move, but the flag stays true until the next
                                // check.
                                m_converter.Config.ShouldDropAndRecreateTargetDB = true;

                                if (DialogResult.No == MessageBox.Show(
                                    "WARNING: This database already exists on the SQL Server instance. If you continue, the existing database will be deleted.\r\n" +
                                    "Are you sure you want to continue?",
                                    "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)) {
                                    e.Cancel = true;
                                }
                            } else {
                                // Azure SQL gets three choices. Yes drops and recreates, No keeps
                                // the existing database, and Cancel stays on the page.
                                DialogResult dlgResult = MessageBox.Show(
                                        "This database already exists in this Azure SQL server. \r\nDo you want to delete the database and recreate it?",
                                        "Warning", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning);
                                if (dlgResult == DialogResult.Cancel) {
                                    e.Cancel = true;
                                } else if (dlgResult == DialogResult.Yes) {
                                    m_converter.Config.ShouldDropAndRecreateTargetDB = true;
                                } else {
                                    m_converter.Config.ShouldDropAndRecreateTargetDB = false;
                                }

                            }
                        }

                        // For Azure SQL, the ValvoVex login or user name must not already exist,
                        // whatever was decided about the database.
                        if (m_converter.Config.DBDialect == DBDialectType.AzureSQL) {
                            // Either an existing server login or an existing database user with
                            // that name blocks the move.
                            if (m_converter.SQLLoginExists() || m_converter.SQLUserExists()) {
                                MessageBox.Show($"The login or user {m_converter.Config.MSSQLMOVEitUser} already exists.\r\nPlease choose another username.", "Name already exists", MessageBoxButtons.OK);
                                e.Cancel = true;
                            }
                        }
                    }

                    break;
            }

        }

        /// <summary>
        /// Keys on the page being entered, after the switch has happened.
        /// </summary>
        private void wizard1_AfterSwitchPages(object sender, CristiPotlog.Controls.Wizard.AfterSwitchPagesEventArgs e) {
            switch (wizard1.Pages[e.NewIndex].Name) {
                case "pgConfirm":
                    try {
                        // PrepConns rewrites txtSettings with the summary before validation. On
                        // failure the catch replaces that text with the validation message, and
                        // Next is disabled until the user goes back and fixes the settings.
                        PrepConns();
                        m_converter.Config.ValidateConversion();
                        pgConfirm.Title = "Confirm and Continue";
                        pgConfirm.Description = "Confirm the settings and continue the conversion.";
                        lblConfirm.Text = "You have specified the following settings. Once you have confirmed the settings are correct, " +
                            "click the Next button to begin the conversion.";
                        wizard1.NextEnabled = true;

                    }
                    catch (Exception ex) {
                        pgConfirm.Title = "Settings Incomplete";
                        pgConfirm.Description = "One or more required settings are not present. Please click the back button " +
                            "and fill in all required settings.";
                        lblConfirm.Text = "";
                        wizard1.NextEnabled = false;
                        txtSettings.Text = ex.Message;
                    }
                    break;

                case "pgDoConversion":
                    // All three buttons are disabled so the user cannot leave or cancel
                    // mid-conversion. Only Cancel is turned back on when pgFinish is entered.
                    wizard1.BackEnabled = false;
                    wizard1.NextEnabled = false;
                    wizard1.CancelEnabled = false;
                    DoConversion();
                    break;

                case "pgFinish":
                    wizard1.CancelEnabled = true;
                    // ReallyDone, not the absence of an exception, is what selects the success
                    // text. The failure branch shows the stage and last status that the converter
                    // recorded.
                    if (m_converter.ReallyDone) {
                        pgFinish.Title = "Conversion Complete";
                        pgFinish.Description = "The conversion process is complete. Click OK to exit this utility.";
                        txtError.Visible = true;
                        txtError.Text = String.Format("Log file may be found at {0}", m_logpath);
                    }
                    else {
                        pgFinish.Title = "Conversion Failed";
                        pgFinish.Description = "The conversion process encountered one or more errors. Click OK to exit this utility, " +
                            "then re-run it after the cause of the errors has been fixed.";
                        txtError.Visible = true;
                        txtError.Text = String.Format("Error occurred during the {0} stage: {1}\r\n" +
                            "Please see log file at {2}", ConvertStageToName(m_converter.Stage), m_converter.Status, m_logpath);
                    }

                    break;
            }
        }

        #endregion
        #region Conversion Event Handlers
        /// <summary>
        /// PrepConns runs first so the test uses what is currently typed. Disconnect runs after
        /// success or failure alike.
        /// </summary>
        private void btnTestMySQL_Click(object sender, System.EventArgs e) {
            PrepConns();

            try {
                m_converter.ConnectMySQL();
                MessageBox.Show("Successfully connected to MySQL.");
            } catch (Exception ex) {
                MessageBox.Show(ex.Message);
            }

            m_converter.Disconnect();
        }

        /// <summary>
        /// Tests the admin login against the master database only. Unlike leaving the page, it does
        /// not check mixed authentication mode.
        /// </summary>
        private void btnTestSQLServer_Click(object sender, System.EventArgs e) {
            PrepConns();

            try {
                m_converter.ConnectSQLServer(SQLDBToConnectToType.MASTER_DB);
                MessageBox.Show("Successfully connected to SQL Server.");
            } catch (Exception ex) {
                MessageBox.Show(ex.Message);
            }

            m_converter.Disconnect();
        }

        /// <summary>
        /// CheckedChanged fires whenever rbSQLAuth flips in either direction, so this one handler
        /// covers selecting either radio button in the pair.
        /// </summary>
        private void rbSQLAuth_CheckedChanged(object sender, System.EventArgs e) {
            txtSQLUser.Enabled = txtSQLPassword.Enabled = rbSQLAuth.Checked;
        }

        /// <summary>
        /// Same pattern for the database-user login fields. rbSQLMOVEitAuth starts checked in the
        /// designer, and its group box is hidden there.
        /// </summary>
        private void radioButton1_CheckedChanged(object sender, System.EventArgs e) {
            txtSQLMOVEitUser.Enabled = txtSQLMOVEitPassword.Enabled = rbSQLMOVEitAuth.Checked;
        }

        /// <summary>
        /// Ctrl+click on the password label sets PasswordChar to '\0', which turns off masking for
        /// that box. No handler sets the mask back.
        /// </summary>
        private void label4_Click(object sender, System.EventArgs e) {
            if ((Control.ModifierKeys & Keys.Control) == Keys.Control) {
                txtMySQLPassword.PasswordChar = Convert.ToChar(0);
            }
        }

        private void label11_Click(object sender, System.EventArgs e) {
            if ((Control.ModifierKeys & Keys.Control) == Keys.Control) {
                txtSQLPassword.PasswordChar = Convert.ToChar(0);
            }
        }

        private void label13_Click(object sender, System.EventArgs e) {
            if ((Control.ModifierKeys & Keys.Control) == Keys.Control) {
                txtSQLMOVEitPassword.PasswordChar = Convert.ToChar(0);
            }
        }

        /// <summary>
        /// Runs on form Load and overwrites the designer's default text with config values. The
        /// confirm box gets the same password so the mismatch check passes when nothing is edited.
        /// The admin fields and the mirror field are not loaded here.
        /// </summary>
        private void ConvertUtil_Load(object sender, System.EventArgs e) {
            SQLConvertConfig config = m_converter.Config;
            txtSQLServerInstance.Text = config.MSSQLServer;
            txtSQLServerDatabase.Text = config.MSSQLDatabase;
            txtSQLMOVEitUser.Text = config.MSSQLMOVEitUser;
            txtSQLMOVEitPassword.Text = config.MSSQLMOVEitPassword;
            txtSQLMOVEitPasswordConfirm.Text = config.MSSQLMOVEitPassword;

            txtMySQLServer.Text = config.MySQLServer;
            txtMySQLDatabase.Text = config.MySQLDatabase;
            txtMySQLUser.Text = config.MySQLUser;
            txtMySQLPassword.Text = config.MySQLPassword;
        }

        private void chkVerifyData_CheckedChanged(object sender, System.EventArgs e) {
            // This runs only when the box changes state, so the converter's starting
            // SkipVerifyData value stands until the user toggles it.
            m_converter.SkipVerifyData = !chkVerifyData.Checked;
        }

        private void wizard1_Help(object sender, System.EventArgs e) {
            const String HELPFILE = "mysqltomssql.chm";
            // The help file is expected in the executable's directory, not the current working
            // directory.
            String HelpFilename = System.IO.Path.Combine(new System.IO.FileInfo(Application.ExecutablePath).DirectoryName, HELPFILE);
            String section = "overview.htm";

            // Each page name maps to a topic within the help file. Any unmatched page falls back
            // to the overview topic.
            switch (wizard1.SelectedPage.Name)
            {
                case "pgWelcome":
                    section = "overview.htm";
                    break;
                case "pgMySQL":
                    section = "mysqlsettings.htm";
                    break;
                case "pgSQLServer":
                    section = "sqlserveradmin.htm";
                    break;
                case "pgSQLServer2":
                    section = "sqlserverinstallsettings.htm";
                    break;
                case "pgConfirm":
                    section = "confirmandcontinue.htm";
                    break;
                case "pgDoConversion":
                    section = "performingconversion.htm";
                    break;
                case "pgFinish":
                    section = "conversioncomplete.htm";
                    break;
                default:
                    section = "overview.htm";
                    break;
            }

            // If the file is missing, a warning is shown instead of calling Help.ShowHelp.
            if (System.IO.File.Exists(HelpFilename)) {
                Help.ShowHelp(this, HelpFilename, HelpNavigator.Topic, section);
            }
            else {
                System.Windows.Forms.MessageBox.Show(this,
                    "Could not find help file '" + HelpFilename + "'",
                    "Error",
                    System.Windows.Forms.MessageBoxButtons.OK,
                    System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }
        #endregion

        private void rdAzureSQL_CheckedChanged(object sender, System.EventArgs e) {
            // Azure SQL forces SQL authentication for the admin login and locks that choice.
            // Setting rbSQLAuth.Checked also fires rbSQLAuth_CheckedChanged, which enables the
            // admin user and password boxes.
            if (rdAzureSQL.Checked) {
                groupBoxAuthenType.Enabled = false;
                rbSQLAuth.Checked = true;
                m_converter.Config.DBDialect = DBDialectType.AzureSQL;
            }
        }

        private void rdSQLServer_CheckedChanged(object sender, System.EventArgs e) {
            // Both radio buttons raise CheckedChanged when they are unchecked too, so each handler
            // acts only for the button that became checked. This avoids setting DBDialect twice.
            if (rdSQLServer.Checked) {
                groupBoxAuthenType.Enabled = true;
                m_converter.Config.DBDialect = DBDialectType.Default;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            // Disposes designer-held components only when called from Dispose(), not from a
            // finalizer, then lets the base form dispose its controls.
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConvertWizard));
            this.wizard1 = new CristiPotlog.Controls.Wizard();
            this.pgSQLServer = new CristiPotlog.Controls.WizardPage();
            this.groupBoxDBType = new System.Windows.Forms.GroupBox();
            this.rdAzureSQL = new System.Windows.Forms.RadioButton();
            this.rdSQLServer = new System.Windows.Forms.RadioButton();
            this.groupBoxAuthenType = new System.Windows.Forms.GroupBox();
            this.rbSQLAuth = new System.Windows.Forms.RadioButton();
            this.rbWinAuth = new System.Windows.Forms.RadioButton();
            this.txtSQLPassword = new System.Windows.Forms.TextBox();
            this.txtSQLUser = new System.Windows.Forms.TextBox();
            this.label11 = new System.Windows.Forms.Label();
            this.label12 = new System.Windows.Forms.Label();
            this.btnTestSQLServer = new System.Windows.Forms.Button();
            this.txtSQLServerInstance = new System.Windows.Forms.TextBox();
            this.label8 = new System.Windows.Forms.Label();
            this.pgMySQL = new CristiPotlog.Controls.WizardPage();
            this.label19 = new System.Windows.Forms.Label();
            this.btnTestMySQL = new System.Windows.Forms.Button();
            this.txtMySQLPassword = new System.Windows.Forms.TextBox();
            this.txtMySQLUser = new System.Windows.Forms.TextBox();
            this.txtMySQLDatabase = new System.Windows.Forms.TextBox();
            this.txtMySQLServer = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.pgWelcome = new CristiPotlog.Controls.WizardPage();
            this.label20 = new System.Windows.Forms.Label();
            this.lblIntro = new System.Windows.Forms.Label();
            this.label6 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.pgSQLServer2 = new CristiPotlog.Controls.WizardPage();
            this.label22 = new System.Windows.Forms.Label();
            this.txtSQLMOVEitPasswordConfirm = new System.Windows.Forms.TextBox();
            this.chkVerifyData = new System.Windows.Forms.CheckBox();
            this.label18 = new System.Windows.Forms.Label();
            this.label9 = new System.Windows.Forms.Label();
            this.groupBox2 = new System.Windows.Forms.GroupBox();
            this.rbSQLMOVEitAuth = new System.Windows.Forms.RadioButton();
            this.rbSQLMOVEitAuthWindows = new System.Windows.Forms.RadioButton();
            this.txtSQLMOVEitPassword = new System.Windows.Forms.TextBox();
            this.txtSQLMOVEitUser = new System.Windows.Forms.TextBox();
            this.label13 = new System.Windows.Forms.Label();
            this.label14 = new System.Windows.Forms.Label();
            this.txtSQLServerDatabase = new System.Windows.Forms.TextBox();
            this.label16 = new System.Windows.Forms.Label();
            this.txtSQLMirror = new System.Windows.Forms.TextBox();
            this.label17 = new System.Windows.Forms.Label();
            this.pgFinish = new CristiPotlog.Controls.WizardPage();
            this.txtError = new System.Windows.Forms.TextBox();
            this.label15 = new System.Windows.Forms.Label();
            this.label21 = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pgDoConversion = new CristiPotlog.Controls.WizardPage();
            this.pbActionProgress = new System.Windows.Forms.ProgressBar();
            this.label10 = new System.Windows.Forms.Label();
            this.lblStartServs = new System.Windows.Forms.Label();
            this.lblStopServs = new System.Windows.Forms.Label();
            this.lblVerifyDB = new System.Windows.Forms.Label();
            this.lblComplete = new System.Windows.Forms.Label();
            this.lblRegistry = new System.Windows.Forms.Label();
            this.lblCopyDB = new System.Windows.Forms.Label();
            this.lblCreateDB = new System.Windows.Forms.Label();
            this.lblSteps = new System.Windows.Forms.Label();
            this.lblStatus = new System.Windows.Forms.Label();
            this.pbConversionProgress = new System.Windows.Forms.ProgressBar();
            this.pgConfirm = new CristiPotlog.Controls.WizardPage();
            this.txtSettings = new System.Windows.Forms.TextBox();
            this.lblConfirm = new System.Windows.Forms.Label();
            this.wizard1.SuspendLayout();
            this.pgSQLServer.SuspendLayout();
            this.groupBoxDBType.SuspendLayout();
            this.groupBoxAuthenType.SuspendLayout();
            this.pgMySQL.SuspendLayout();
            this.pgWelcome.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.pgSQLServer2.SuspendLayout();
            this.groupBox2.SuspendLayout();
            this.pgFinish.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.pgDoConversion.SuspendLayout();
            this.pgConfirm.SuspendLayout();
            this.SuspendLayout();
            // 
            // wizard1
            // 
            this.wizard1.AutoSize = true;
            this.wizard1.Controls.Add(this.pgSQLServer);
            this.wizard1.Controls.Add(this.pgSQLServer2);
            this.wizard1.Controls.Add(this.pgMySQL);
            this.wizard1.Controls.Add(this.pgWelcome);
            this.wizard1.Controls.Add(this.pgFinish);
            this.wizard1.Controls.Add(this.pgDoConversion);
            this.wizard1.Controls.Add(this.pgConfirm);
            this.wizard1.HeaderImage = global::MySQLToMSSQL2.Properties.Resources.db;
            this.wizard1.HelpVisible = true;
            this.wizard1.Location = new System.Drawing.Point(0, 0);
            this.wizard1.Name = "wizard1";
            this.wizard1.Pages.AddRange(new CristiPotlog.Controls.WizardPage[] {
            this.pgWelcome,
            this.pgMySQL,
            this.pgSQLServer,
            this.pgSQLServer2,
            this.pgConfirm,
            this.pgDoConversion,
            this.pgFinish});
            this.wizard1.Size = new System.Drawing.Size(522, 397);
            this.wizard1.TabIndex = 4;
            this.wizard1.BeforeSwitchPages += new CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventHandler(this.wizard1_BeforeSwitchPages);
            this.wizard1.AfterSwitchPages += new CristiPotlog.Controls.Wizard.AfterSwitchPagesEventHandler(this.wizard1_AfterSwitchPages);
            this.wizard1.Help += new System.EventHandler(this.wizard1_Help);
            // 
            // pgSQLServer
            // 
            this.pgSQLServer.Controls.Add(this.groupBoxDBType);
            this.pgSQLServer.Controls.Add(this.groupBoxAuthenType);
            this.pgSQLServer.Controls.Add(this.txtSQLPassword);
            this.pgSQLServer.Controls.Add(this.txtSQLUser);
            this.pgSQLServer.Controls.Add(this.label11);
            this.pgSQLServer.Controls.Add(this.label12);
            this.pgSQLServer.Controls.Add(this.btnTestSQLServer);
            this.pgSQLServer.Controls.Add(this.txtSQLServerInstance);
            this.pgSQLServer.Controls.Add(this.label8);
            this.pgSQLServer.Description = "Enter the settings for the destination database (SQL Server) as an admin.";
            this.pgSQLServer.Location = new System.Drawing.Point(0, 0);
            this.pgSQLServer.Name = "pgSQLServer";
            this.pgSQLServer.Size = new System.Drawing.Size(522, 349);
            this.pgSQLServer.TabIndex = 12;
            this.pgSQLServer.Title = "SQL Server Admin";
            // 
            // groupBoxDBType
            // 
            this.groupBoxDBType.Controls.Add(this.rdAzureSQL);
            this.groupBoxDBType.Controls.Add(this.rdSQLServer);
            this.groupBoxDBType.Location = new System.Drawing.Point(12, 77);
            this.groupBoxDBType.Name = "groupBoxDBType";
            this.groupBoxDBType.Size = new System.Drawing.Size(470, 64);
            this.groupBoxDBType.TabIndex = 16;
            this.groupBoxDBType.TabStop = false;
            this.groupBoxDBType.Text = "Destination Database Type";
            // 
            // rdAzureSQL
            // 
            this.rdAzureSQL.AutoSize = true;
            this.rdAzureSQL.Location = new System.Drawing.Point(29, 37);
            this.rdAzureSQL.Name = "rdAzureSQL";
            this.rdAzureSQL.Size = new System.Drawing.Size(76, 17);
            this.rdAzureSQL.TabIndex = 1;
            this.rdAzureSQL.Text = "Azure SQL";
            this.rdAzureSQL.UseVisualStyleBackColor = true;
            this.rdAzureSQL.CheckedChanged += new System.EventHandler(this.rdAzureSQL_CheckedChanged);
            // 
            // rdSQLServer
            // 
            this.rdSQLServer.AutoSize = true;
            this.rdSQLServer.Checked = true;
            this.rdSQLServer.Location = new System.Drawing.Point(29, 17);
            this.rdSQLServer.Name = "rdSQLServer";
            this.rdSQLServer.Size = new System.Drawing.Size(80, 17);
            this.rdSQLServer.TabIndex = 0;
            this.rdSQLServer.TabStop = true;
            this.rdSQLServer.Text = "SQL Server";
            this.rdSQLServer.UseVisualStyleBackColor = true;
            this.rdSQLServer.CheckedChanged += new System.EventHandler(this.rdSQLServer_CheckedChanged);
            // 
            // groupBoxAuthenType
            // 
            this.groupBoxAuthenType.Controls.Add(this.rbSQLAuth);
            this.groupBoxAuthenType.Controls.Add(this.rbWinAuth);
            this.groupBoxAuthenType.Location = new System.Drawing.Point(97, 181);
            this.groupBoxAuthenType.Name = "groupBoxAuthenType";
            this.groupBoxAuthenType.Size = new System.Drawing.Size(385, 62);
            this.groupBoxAuthenType.TabIndex = 11;
            this.groupBoxAuthenType.TabStop = false;
            this.groupBoxAuthenType.Text = "Admin Authentication";
            // 
            // rbSQLAuth
            // 
            this.rbSQLAuth.AutoSize = true;
            this.rbSQLAuth.Checked = true;
            this.rbSQLAuth.Location = new System.Drawing.Point(6, 19);
            this.rbSQLAuth.Name = "rbSQLAuth";
            this.rbSQLAuth.Size = new System.Drawing.Size(80, 17);
            this.rbSQLAuth.TabIndex = 2;
            this.rbSQLAuth.TabStop = true;
            this.rbSQLAuth.Text = "SQL Server";
            this.rbSQLAuth.UseVisualStyleBackColor = true;
            this.rbSQLAuth.CheckedChanged += new System.EventHandler(this.rbSQLAuth_CheckedChanged);
            // 
            // rbWinAuth
            // 
            this.rbWinAuth.AutoSize = true;
            this.rbWinAuth.Location = new System.Drawing.Point(6, 39);
            this.rbWinAuth.Name = "rbWinAuth";
            this.rbWinAuth.Size = new System.Drawing.Size(313, 17);
            this.rbWinAuth.TabIndex = 3;
            this.rbWinAuth.Text = "Windows (your login must have admin access to SQL Server)";
            this.rbWinAuth.UseVisualStyleBackColor = true;
            // 
            // txtSQLPassword
            // 
            this.txtSQLPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLPassword.Location = new System.Drawing.Point(97, 275);
            this.txtSQLPassword.Name = "txtSQLPassword";
            this.txtSQLPassword.PasswordChar = '*';
            this.txtSQLPassword.Size = new System.Drawing.Size(385, 20);
            this.txtSQLPassword.TabIndex = 5;
            // 
            // txtSQLUser
            // 
            this.txtSQLUser.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLUser.Location = new System.Drawing.Point(97, 249);
            this.txtSQLUser.Name = "txtSQLUser";
            this.txtSQLUser.Size = new System.Drawing.Size(385, 20);
            this.txtSQLUser.TabIndex = 4;
            // 
            // label11
            // 
            this.label11.AutoSize = true;
            this.label11.Location = new System.Drawing.Point(38, 278);
            this.label11.Name = "label11";
            this.label11.Size = new System.Drawing.Size(53, 13);
            this.label11.TabIndex = 15;
            this.label11.Text = "Password";
            this.label11.Click += new System.EventHandler(this.label11_Click);
            // 
            // label12
            // 
            this.label12.AutoSize = true;
            this.label12.Location = new System.Drawing.Point(30, 252);
            this.label12.Name = "label12";
            this.label12.Size = new System.Drawing.Size(61, 13);
            this.label12.TabIndex = 14;
            this.label12.Text = "Admin User";
            // 
            // btnTestSQLServer
            // 
            this.btnTestSQLServer.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnTestSQLServer.Location = new System.Drawing.Point(377, 315);
            this.btnTestSQLServer.Name = "btnTestSQLServer";
            this.btnTestSQLServer.Size = new System.Drawing.Size(105, 23);
            this.btnTestSQLServer.TabIndex = 6;
            this.btnTestSQLServer.Text = "Test Connection";
            this.btnTestSQLServer.UseVisualStyleBackColor = true;
            this.btnTestSQLServer.Click += new System.EventHandler(this.btnTestSQLServer_Click);
            // 
            // txtSQLServerInstance
            // 
            this.txtSQLServerInstance.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLServerInstance.Location = new System.Drawing.Point(97, 155);
            this.txtSQLServerInstance.Name = "txtSQLServerInstance";
            this.txtSQLServerInstance.Size = new System.Drawing.Size(385, 20);
            this.txtSQLServerInstance.TabIndex = 1;
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.Location = new System.Drawing.Point(7, 158);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(84, 13);
            this.label8.TabIndex = 9;
            this.label8.Text = "Server\\Instance";
            // 
            // pgMySQL
            // 
            this.pgMySQL.Controls.Add(this.label19);
            this.pgMySQL.Controls.Add(this.btnTestMySQL);
            this.pgMySQL.Controls.Add(this.txtMySQLPassword);
            this.pgMySQL.Controls.Add(this.txtMySQLUser);
            this.pgMySQL.Controls.Add(this.txtMySQLDatabase);
            this.pgMySQL.Controls.Add(this.txtMySQLServer);
            this.pgMySQL.Controls.Add(this.label4);
            this.pgMySQL.Controls.Add(this.label3);
            this.pgMySQL.Controls.Add(this.label2);
            this.pgMySQL.Controls.Add(this.label1);
            this.pgMySQL.Description = "Enter the settings for the source database (MySQL ).";
            this.pgMySQL.Location = new System.Drawing.Point(0, 0);
            this.pgMySQL.Name = "pgMySQL";
            this.pgMySQL.Size = new System.Drawing.Size(522, 349);
            this.pgMySQL.TabIndex = 10;
            this.pgMySQL.Title = "MySQL Settings";
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(94, 197);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(213, 13);
            this.label19.TabIndex = 9;
            this.label19.Text = "(Values detected from registry configuration)";
            // 
            // btnTestMySQL
            // 
            this.btnTestMySQL.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnTestMySQL.Location = new System.Drawing.Point(376, 214);
            this.btnTestMySQL.Name = "btnTestMySQL";
            this.btnTestMySQL.Size = new System.Drawing.Size(105, 23);
            this.btnTestMySQL.TabIndex = 5;
            this.btnTestMySQL.Text = "Test Connection";
            this.btnTestMySQL.UseVisualStyleBackColor = true;
            this.btnTestMySQL.Click += new System.EventHandler(this.btnTestMySQL_Click);
            // 
            // txtMySQLPassword
            // 
            this.txtMySQLPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMySQLPassword.Location = new System.Drawing.Point(97, 174);
            this.txtMySQLPassword.Name = "txtMySQLPassword";
            this.txtMySQLPassword.PasswordChar = '*';
            this.txtMySQLPassword.Size = new System.Drawing.Size(384, 20);
            this.txtMySQLPassword.TabIndex = 4;
            // 
            // txtMySQLUser
            // 
            this.txtMySQLUser.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMySQLUser.Location = new System.Drawing.Point(97, 148);
            this.txtMySQLUser.Name = "txtMySQLUser";
            this.txtMySQLUser.Size = new System.Drawing.Size(384, 20);
            this.txtMySQLUser.TabIndex = 3;
            this.txtMySQLUser.Text = "moveittransfer";
            // 
            // txtMySQLDatabase
            // 
            this.txtMySQLDatabase.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMySQLDatabase.Location = new System.Drawing.Point(97, 122);
            this.txtMySQLDatabase.Name = "txtMySQLDatabase";
            this.txtMySQLDatabase.Size = new System.Drawing.Size(384, 20);
            this.txtMySQLDatabase.TabIndex = 2;
            this.txtMySQLDatabase.Text = "moveittransfer";
            // 
            // txtMySQLServer
            // 
            this.txtMySQLServer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMySQLServer.Location = new System.Drawing.Point(97, 96);
            this.txtMySQLServer.Name = "txtMySQLServer";
            this.txtMySQLServer.Size = new System.Drawing.Size(385, 20);
            this.txtMySQLServer.TabIndex = 1;
            this.txtMySQLServer.Text = "localhost";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(38, 177);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(53, 13);
            this.label4.TabIndex = 3;
            this.label4.Text = "Password";
            this.label4.Click += new System.EventHandler(this.label4_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(62, 151);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(29, 13);
            this.label3.TabIndex = 2;
            this.label3.Text = "User";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(7, 125);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(84, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Database Name";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(53, 99);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(38, 13);
            this.label1.TabIndex = 0;
            this.label1.Text = "Server";
            // 
            // pgWelcome
            // 
            this.pgWelcome.Controls.Add(this.label20);
            this.pgWelcome.Controls.Add(this.lblIntro);
            this.pgWelcome.Controls.Add(this.label6);
            this.pgWelcome.Controls.Add(this.label5);
            this.pgWelcome.Controls.Add(this.pictureBox1);
            this.pgWelcome.Location = new System.Drawing.Point(0, 0);
            this.pgWelcome.Name = "pgWelcome";
            this.pgWelcome.Size = new System.Drawing.Size(522, 349);
            this.pgWelcome.Style = CristiPotlog.Controls.WizardPageStyle.Welcome;
            this.pgWelcome.TabIndex = 11;
            // 
            // label20
            // 
            this.label20.BackColor = System.Drawing.Color.Transparent;
            this.label20.Font = new System.Drawing.Font("Verdana", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label20.Location = new System.Drawing.Point(182, 9);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(328, 58);
            this.label20.TabIndex = 4;
            this.label20.Text = "Welcome to the ValvoVex Transfer SQL Server Conversion Assistant";
            // 
            // lblIntro
            // 
            this.lblIntro.BackColor = System.Drawing.Color.Transparent;
            this.lblIntro.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblIntro.Location = new System.Drawing.Point(182, 83);
            this.lblIntro.Name = "lblIntro";
            this.lblIntro.Size = new System.Drawing.Size(328, 196);
            this.lblIntro.TabIndex = 3;
            this.lblIntro.Text = resources.GetString("lblIntro.Text");
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.BackColor = System.Drawing.Color.Transparent;
            this.label6.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label6.Location = new System.Drawing.Point(9, 96);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(144, 13);
            this.label6.TabIndex = 2;
            this.label6.Text = "Conversion Assistant";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.BackColor = System.Drawing.Color.Transparent;
            this.label5.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.Location = new System.Drawing.Point(9, 83);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(79, 13);
            this.label5.TabIndex = 1;
            this.label5.Text = "SQL Server";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::MySQLToMSSQL2.Properties.Resources.db;
            this.pictureBox1.Location = new System.Drawing.Point(12, 12);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(56, 55);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // pgSQLServer2
            // 
            this.pgSQLServer2.Controls.Add(this.label22);
            this.pgSQLServer2.Controls.Add(this.txtSQLMOVEitPasswordConfirm);
            this.pgSQLServer2.Controls.Add(this.chkVerifyData);
            this.pgSQLServer2.Controls.Add(this.label18);
            this.pgSQLServer2.Controls.Add(this.label9);
            this.pgSQLServer2.Controls.Add(this.groupBox2);
            this.pgSQLServer2.Controls.Add(this.txtSQLMOVEitPassword);
            this.pgSQLServer2.Controls.Add(this.txtSQLMOVEitUser);
            this.pgSQLServer2.Controls.Add(this.label13);
            this.pgSQLServer2.Controls.Add(this.label14);
            this.pgSQLServer2.Controls.Add(this.txtSQLServerDatabase);
            this.pgSQLServer2.Controls.Add(this.label16);
            this.pgSQLServer2.Controls.Add(this.txtSQLMirror);
            this.pgSQLServer2.Controls.Add(this.label17);
            this.pgSQLServer2.Description = "Enter the settings ValvoVex will use to connect to the database.";
            this.pgSQLServer2.Location = new System.Drawing.Point(0, 0);
            this.pgSQLServer2.Name = "pgSQLServer2";
            this.pgSQLServer2.Size = new System.Drawing.Size(522, 349);
            this.pgSQLServer2.TabIndex = 14;
            this.pgSQLServer2.Title = "SQL Server Install Settings";
            // 
            // label22
            // 
            this.label22.AutoSize = true;
            this.label22.Location = new System.Drawing.Point(48, 177);
            this.label22.Name = "label22";
            this.label22.Size = new System.Drawing.Size(42, 13);
            this.label22.TabIndex = 33;
            this.label22.Text = "Confirm";
            // 
            // txtSQLMOVEitPasswordConfirm
            // 
            this.txtSQLMOVEitPasswordConfirm.Location = new System.Drawing.Point(96, 174);
            this.txtSQLMOVEitPasswordConfirm.Name = "txtSQLMOVEitPasswordConfirm";
            this.txtSQLMOVEitPasswordConfirm.PasswordChar = '*';
            this.txtSQLMOVEitPasswordConfirm.Size = new System.Drawing.Size(385, 20);
            this.txtSQLMOVEitPasswordConfirm.TabIndex = 6;
            // 
            // chkVerifyData
            // 
            this.chkVerifyData.AutoSize = true;
            this.chkVerifyData.Checked = true;
            this.chkVerifyData.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkVerifyData.Location = new System.Drawing.Point(96, 200);
            this.chkVerifyData.Name = "chkVerifyData";
            this.chkVerifyData.Size = new System.Drawing.Size(366, 17);
            this.chkVerifyData.TabIndex = 7;
            this.chkVerifyData.Text = "Perform full data integrity verification (could take a long time to complete)";
            this.chkVerifyData.UseVisualStyleBackColor = true;
            this.chkVerifyData.CheckedChanged += new System.EventHandler(this.chkVerifyData_CheckedChanged);
            // 
            // label18
            // 
            this.label18.AutoSize = true;
            this.label18.Location = new System.Drawing.Point(94, 266);
            this.label18.Name = "label18";
            this.label18.Size = new System.Drawing.Size(210, 13);
            this.label18.TabIndex = 30;
            this.label18.Text = "If using mirroring, enter name or IP of mirror.";
            this.label18.Visible = false;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.Location = new System.Drawing.Point(94, 80);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(162, 13);
            this.label9.TabIndex = 29;
            this.label9.Text = "Database will be created for you.";
            // 
            // groupBox2
            // 
            this.groupBox2.Controls.Add(this.rbSQLMOVEitAuth);
            this.groupBox2.Controls.Add(this.rbSQLMOVEitAuthWindows);
            this.groupBox2.Location = new System.Drawing.Point(97, 223);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(385, 62);
            this.groupBox2.TabIndex = 19;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = "ValvoVex Authentication";
            this.groupBox2.Visible = false;
            // 
            // rbSQLMOVEitAuth
            // 
            this.rbSQLMOVEitAuth.AutoSize = true;
            this.rbSQLMOVEitAuth.Checked = true;
            this.rbSQLMOVEitAuth.Location = new System.Drawing.Point(6, 19);
            this.rbSQLMOVEitAuth.Name = "rbSQLMOVEitAuth";
            this.rbSQLMOVEitAuth.Size = new System.Drawing.Size(215, 17);
            this.rbSQLMOVEitAuth.TabIndex = 2;
            this.rbSQLMOVEitAuth.TabStop = true;
            this.rbSQLMOVEitAuth.Text = "SQL Server (user will be created for you)";
            this.rbSQLMOVEitAuth.UseVisualStyleBackColor = true;
            this.rbSQLMOVEitAuth.CheckedChanged += new System.EventHandler(this.radioButton1_CheckedChanged);
            // 
            // rbSQLMOVEitAuthWindows
            // 
            this.rbSQLMOVEitAuthWindows.AutoSize = true;
            this.rbSQLMOVEitAuthWindows.Location = new System.Drawing.Point(6, 39);
            this.rbSQLMOVEitAuthWindows.Name = "rbSQLMOVEitAuthWindows";
            this.rbSQLMOVEitAuthWindows.Size = new System.Drawing.Size(260, 17);
            this.rbSQLMOVEitAuthWindows.TabIndex = 3;
            this.rbSQLMOVEitAuthWindows.Text = "Windows (supported only for SQL Server Express)";
            this.rbSQLMOVEitAuthWindows.UseVisualStyleBackColor = true;
            // 
            // txtSQLMOVEitPassword
            // 
            this.txtSQLMOVEitPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLMOVEitPassword.Location = new System.Drawing.Point(96, 148);
            this.txtSQLMOVEitPassword.Name = "txtSQLMOVEitPassword";
            this.txtSQLMOVEitPassword.PasswordChar = '*';
            this.txtSQLMOVEitPassword.Size = new System.Drawing.Size(385, 20);
            this.txtSQLMOVEitPassword.TabIndex = 5;
            // 
            // txtSQLMOVEitUser
            // 
            this.txtSQLMOVEitUser.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLMOVEitUser.Location = new System.Drawing.Point(96, 122);
            this.txtSQLMOVEitUser.Name = "txtSQLMOVEitUser";
            this.txtSQLMOVEitUser.Size = new System.Drawing.Size(385, 20);
            this.txtSQLMOVEitUser.TabIndex = 4;
            this.txtSQLMOVEitUser.Text = "moveittransfer";
            // 
            // label13
            // 
            this.label13.AutoSize = true;
            this.label13.Location = new System.Drawing.Point(37, 151);
            this.label13.Name = "label13";
            this.label13.Size = new System.Drawing.Size(53, 13);
            this.label13.TabIndex = 25;
            this.label13.Text = "Password";
            this.label13.Click += new System.EventHandler(this.label13_Click);
            // 
            // label14
            // 
            this.label14.AutoSize = true;
            this.label14.Location = new System.Drawing.Point(22, 125);
            this.label14.Name = "label14";
            this.label14.Size = new System.Drawing.Size(68, 13);
            this.label14.TabIndex = 24;
            this.label14.Text = "ValvoVex User";
            // 
            // txtSQLServerDatabase
            // 
            this.txtSQLServerDatabase.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLServerDatabase.Location = new System.Drawing.Point(97, 96);
            this.txtSQLServerDatabase.Name = "txtSQLServerDatabase";
            this.txtSQLServerDatabase.Size = new System.Drawing.Size(385, 20);
            this.txtSQLServerDatabase.TabIndex = 1;
            this.txtSQLServerDatabase.Text = "moveittransfer";
            // 
            // label16
            // 
            this.label16.AutoSize = true;
            this.label16.Location = new System.Drawing.Point(7, 99);
            this.label16.Name = "label16";
            this.label16.Size = new System.Drawing.Size(84, 13);
            this.label16.TabIndex = 22;
            this.label16.Text = "Database Name";
            // 
            // txtSQLMirror
            // 
            this.txtSQLMirror.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtSQLMirror.Location = new System.Drawing.Point(97, 282);
            this.txtSQLMirror.Name = "txtSQLMirror";
            this.txtSQLMirror.Size = new System.Drawing.Size(385, 20);
            this.txtSQLMirror.TabIndex = 8;
            this.txtSQLMirror.Visible = false;
            // 
            // label17
            // 
            this.label17.AutoSize = true;
            this.label17.Location = new System.Drawing.Point(24, 285);
            this.label17.Name = "label17";
            this.label17.Size = new System.Drawing.Size(67, 13);
            this.label17.TabIndex = 20;
            this.label17.Text = "Mirror Server";
            this.label17.Visible = false;
            // 
            // pgFinish
            // 
            this.pgFinish.Controls.Add(this.txtError);
            this.pgFinish.Controls.Add(this.label15);
            this.pgFinish.Controls.Add(this.label21);
            this.pgFinish.Controls.Add(this.pictureBox2);
            this.pgFinish.Description = "The conversion process is complete. Click OK to exit this utility.";
            this.pgFinish.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.pgFinish.Location = new System.Drawing.Point(0, 0);
            this.pgFinish.Name = "pgFinish";
            this.pgFinish.Size = new System.Drawing.Size(522, 349);
            this.pgFinish.Style = CristiPotlog.Controls.WizardPageStyle.Finish;
            this.pgFinish.TabIndex = 13;
            this.pgFinish.Title = "Conversion Complete";
            // 
            // txtError
            // 
            this.txtError.BackColor = System.Drawing.SystemColors.Window;
            this.txtError.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtError.Location = new System.Drawing.Point(172, 96);
            this.txtError.Multiline = true;
            this.txtError.Name = "txtError";
            this.txtError.ReadOnly = true;
            this.txtError.Size = new System.Drawing.Size(338, 195);
            this.txtError.TabIndex = 6;
            this.txtError.Text = "Error Status";
            // 
            // label15
            // 
            this.label15.AutoSize = true;
            this.label15.BackColor = System.Drawing.Color.Transparent;
            this.label15.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label15.Location = new System.Drawing.Point(9, 96);
            this.label15.Name = "label15";
            this.label15.Size = new System.Drawing.Size(144, 13);
            this.label15.TabIndex = 4;
            this.label15.Text = "Conversion Assistant";
            // 
            // label21
            // 
            this.label21.AutoSize = true;
            this.label21.BackColor = System.Drawing.Color.Transparent;
            this.label21.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label21.Location = new System.Drawing.Point(9, 83);
            this.label21.Name = "label21";
            this.label21.Size = new System.Drawing.Size(79, 13);
            this.label21.TabIndex = 3;
            this.label21.Text = "SQL Server";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::MySQLToMSSQL2.Properties.Resources.db;
            this.pictureBox2.Location = new System.Drawing.Point(12, 12);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(56, 55);
            this.pictureBox2.TabIndex = 1;
            this.pictureBox2.TabStop = false;
            // 
            // pgDoConversion
            // 
            this.pgDoConversion.Controls.Add(this.pbActionProgress);
            this.pgDoConversion.Controls.Add(this.label10);
            this.pgDoConversion.Controls.Add(this.lblStartServs);
            this.pgDoConversion.Controls.Add(this.lblStopServs);
            this.pgDoConversion.Controls.Add(this.lblVerifyDB);
            this.pgDoConversion.Controls.Add(this.lblComplete);
            this.pgDoConversion.Controls.Add(this.lblRegistry);
            this.pgDoConversion.Controls.Add(this.lblCopyDB);
            this.pgDoConversion.Controls.Add(this.lblCreateDB);
            this.pgDoConversion.Controls.Add(this.lblSteps);
            this.pgDoConversion.Controls.Add(this.lblStatus);
            this.pgDoConversion.Controls.Add(this.pbConversionProgress);
            this.pgDoConversion.Description = "Please wait while your database is converted to SQL Server.";
            this.pgDoConversion.Location = new System.Drawing.Point(0, 0);
            this.pgDoConversion.Name = "pgDoConversion";
            this.pgDoConversion.Size = new System.Drawing.Size(428, 208);
            this.pgDoConversion.TabIndex = 16;
            this.pgDoConversion.Title = "Performing Conversion";
            // 
            // pbActionProgress
            // 
            this.pbActionProgress.Location = new System.Drawing.Point(185, 151);
            this.pbActionProgress.Name = "pbActionProgress";
            this.pbActionProgress.Size = new System.Drawing.Size(297, 25);
            this.pbActionProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.pbActionProgress.TabIndex = 22;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(182, 80);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(48, 13);
            this.label10.TabIndex = 21;
            this.label10.Text = "Progress";
            // 
            // lblStartServs
            // 
            this.lblStartServs.AutoSize = true;
            this.lblStartServs.BackColor = System.Drawing.Color.Transparent;
            this.lblStartServs.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStartServs.Location = new System.Drawing.Point(12, 161);
            this.lblStartServs.Name = "lblStartServs";
            this.lblStartServs.Size = new System.Drawing.Size(86, 13);
            this.lblStartServs.TabIndex = 20;
            this.lblStartServs.Text = "Start Services";
            // 
            // lblStopServs
            // 
            this.lblStopServs.AutoSize = true;
            this.lblStopServs.BackColor = System.Drawing.Color.Transparent;
            this.lblStopServs.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStopServs.Location = new System.Drawing.Point(12, 96);
            this.lblStopServs.Name = "lblStopServs";
            this.lblStopServs.Size = new System.Drawing.Size(84, 13);
            this.lblStopServs.TabIndex = 19;
            this.lblStopServs.Text = "Stop Services";
            // 
            // lblVerifyDB
            // 
            this.lblVerifyDB.AutoSize = true;
            this.lblVerifyDB.BackColor = System.Drawing.Color.Transparent;
            this.lblVerifyDB.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVerifyDB.Location = new System.Drawing.Point(12, 135);
            this.lblVerifyDB.Name = "lblVerifyDB";
            this.lblVerifyDB.Size = new System.Drawing.Size(71, 13);
            this.lblVerifyDB.TabIndex = 18;
            this.lblVerifyDB.Text = "Verify Data";
            // 
            // lblComplete
            // 
            this.lblComplete.AutoSize = true;
            this.lblComplete.BackColor = System.Drawing.Color.Transparent;
            this.lblComplete.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblComplete.Location = new System.Drawing.Point(12, 174);
            this.lblComplete.Name = "lblComplete";
            this.lblComplete.Size = new System.Drawing.Size(61, 13);
            this.lblComplete.TabIndex = 17;
            this.lblComplete.Text = "Complete";
            // 
            // lblRegistry
            // 
            this.lblRegistry.AutoSize = true;
            this.lblRegistry.BackColor = System.Drawing.Color.Transparent;
            this.lblRegistry.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblRegistry.Location = new System.Drawing.Point(12, 148);
            this.lblRegistry.Name = "lblRegistry";
            this.lblRegistry.Size = new System.Drawing.Size(76, 13);
            this.lblRegistry.TabIndex = 16;
            this.lblRegistry.Text = "Set Registry";
            // 
            // lblCopyDB
            // 
            this.lblCopyDB.AutoSize = true;
            this.lblCopyDB.BackColor = System.Drawing.Color.Transparent;
            this.lblCopyDB.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblCopyDB.Location = new System.Drawing.Point(12, 122);
            this.lblCopyDB.Name = "lblCopyDB";
            this.lblCopyDB.Size = new System.Drawing.Size(93, 13);
            this.lblCopyDB.TabIndex = 15;
            this.lblCopyDB.Text = "Copy Database";
            // 
            // lblCreateDB
            // 
            this.lblCreateDB.AutoSize = true;
            this.lblCreateDB.BackColor = System.Drawing.Color.Transparent;
            this.lblCreateDB.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblCreateDB.Location = new System.Drawing.Point(12, 109);
            this.lblCreateDB.Name = "lblCreateDB";
            this.lblCreateDB.Size = new System.Drawing.Size(102, 13);
            this.lblCreateDB.TabIndex = 14;
            this.lblCreateDB.Text = "Create Database";
            // 
            // lblSteps
            // 
            this.lblSteps.AutoSize = true;
            this.lblSteps.BackColor = System.Drawing.Color.Transparent;
            this.lblSteps.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSteps.Location = new System.Drawing.Point(12, 80);
            this.lblSteps.Name = "lblSteps";
            this.lblSteps.Size = new System.Drawing.Size(43, 13);
            this.lblSteps.TabIndex = 13;
            this.lblSteps.Text = "Steps";
            // 
            // lblStatus
            // 
            this.lblStatus.AutoSize = true;
            this.lblStatus.BackColor = System.Drawing.Color.Transparent;
            this.lblStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStatus.Location = new System.Drawing.Point(182, 135);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(37, 13);
            this.lblStatus.TabIndex = 11;
            this.lblStatus.Text = "Status";
            // 
            // pbConversionProgress
            // 
            this.pbConversionProgress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pbConversionProgress.Location = new System.Drawing.Point(185, 96);
            this.pbConversionProgress.Name = "pbConversionProgress";
            this.pbConversionProgress.Size = new System.Drawing.Size(203, 23);
            this.pbConversionProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.pbConversionProgress.TabIndex = 9;
            // 
            // pgConfirm
            // 
            this.pgConfirm.Controls.Add(this.txtSettings);
            this.pgConfirm.Controls.Add(this.lblConfirm);
            this.pgConfirm.Description = "Confirm the settings and continue the conversion.";
            this.pgConfirm.Location = new System.Drawing.Point(0, 0);
            this.pgConfirm.Name = "pgConfirm";
            this.pgConfirm.Size = new System.Drawing.Size(428, 208);
            this.pgConfirm.TabIndex = 15;
            this.pgConfirm.Title = "Confirm and Continue";
            // 
            // txtSettings
            // 
            this.txtSettings.Location = new System.Drawing.Point(97, 115);
            this.txtSettings.Multiline = true;
            this.txtSettings.Name = "txtSettings";
            this.txtSettings.ReadOnly = true;
            this.txtSettings.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtSettings.Size = new System.Drawing.Size(385, 160);
            this.txtSettings.TabIndex = 1;
            // 
            // lblConfirm
            // 
            this.lblConfirm.Location = new System.Drawing.Point(94, 80);
            this.lblConfirm.Name = "lblConfirm";
            this.lblConfirm.Size = new System.Drawing.Size(388, 32);
            this.lblConfirm.TabIndex = 0;
            this.lblConfirm.Text = "You have specified the following settings. Once you have confirmed the settings a" +
                "re correct, click the Next button to begin the conversion.";
            // 
            // ConvertWizard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(522, 397);
            this.Controls.Add(this.wizard1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(530, 380);
            this.Name = "ConvertWizard";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ValvoVex Transfer SQL Server Conversion Assistant";
            this.Load += new System.EventHandler(this.ConvertUtil_Load);
            this.wizard1.ResumeLayout(false);
            this.pgSQLServer.ResumeLayout(false);
            this.pgSQLServer.PerformLayout();
            this.groupBoxDBType.ResumeLayout(false);
            this.groupBoxDBType.PerformLayout();
            this.groupBoxAuthenType.ResumeLayout(false);
            this.groupBoxAuthenType.PerformLayout();
            this.pgMySQL.ResumeLayout(false);
            this.pgMySQL.PerformLayout();
            this.pgWelcome.ResumeLayout(false);
            this.pgWelcome.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.pgSQLServer2.ResumeLayout(false);
            this.pgSQLServer2.PerformLayout();
            this.groupBox2.ResumeLayout(false);
            this.groupBox2.PerformLayout();
            this.pgFinish.ResumeLayout(false);
            this.pgFinish.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.pgDoConversion.ResumeLayout(false);
            this.pgDoConversion.PerformLayout();
            this.pgConfirm.ResumeLayout(false);
            this.pgConfirm.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

    }
        #endregion

    /// <summary>
    /// Set once in the constructor. Starts empty so the finish-page text never formats a null path.
    /// </summary>
    private string m_logpath = String.Empty;
}
}
