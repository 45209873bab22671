/*
 * Runs a Windows Forms wizard that moves files from a local or network base directory into an
 * Azure Blob Storage container. The constructor builds a logger and a ConversionService. It then
 * fills the filesystem page from the service's Config. Leaving the filesystem or Azure page with
 * Next copies the form fields into that shared Config and tests access, and the page switch is
 * cancelled if the test fails. Reaching the conversion page starts ConversionService.DoConversion
 * on a worker thread. Its stage, status and progress events are marshalled back to the UI thread,
 * and when the run ends the wizard moves on to a finish page that reports success or the failing
 * stage.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using CristiPotlog.Controls;
using LocalFsToAzureBlobs.Configuration;
using LocalFsToAzureBlobs.Conversion;
using LocalFsToAzureBlobs.Events;
using LocalFsToAzureBlobs.Exceptions;
using ValvoVex.DMZ.Core;

namespace LocalFsToAzureBlobs
{
    public partial class ConvertWizard : Form
    {
        private const string HelpUrl = "https://www.help.example/Transfer2019/MigrateToCloudStorage";

        /// <summary>
        /// Stays null when the service constructor throws one of the two version exceptions, and
        /// the constructor checks for that.
        /// </summary>
        private ConversionService _converter;
        /// <summary>
        /// Log file in the user's temp folder, and the finish page shows this path in both the
        /// success and failure texts.
        /// </summary>
        private readonly string _logpath = Path.Combine(Path.GetTempPath(), "ValvoVexTransfer_AzureConversion.log");
        private ILogger _logger;
        /// <summary>
        /// Set by the worker thread only when the conversion returns without throwing. The UI
        /// thread reads it on the finish page, which is reached through Invoke after the run has
        /// ended.
        /// </summary>
        private bool _complete;

        public ConvertWizard()
        {
            InitializeComponent();
            InitializeConversionService();
            // A failed service setup has already shown a message and called Application.Exit.
            // Closing on Load shuts the form once it is shown, and returning here skips
            // InitializeComponentValues, which would dereference the null converter.
            if (_converter == null)
            {
                Load += (sender, e) => Close();
                return;
            }

            InitializeComponentValues(_converter.Config);
        }

        private void InitializeConversionService()
        {
            // The logger is created and installed in LogUtility before the service is constructed,
            // so the service constructor can log. Only the two version exceptions are caught, and
            // any other exception propagates out of the form constructor.
            var logger = new CommonLog();
            logger.SetLogFile(_logpath);
            logger.Level = LogLev.Debug;
            LogUtility.Logger = logger;

            try
            {
                _logger = logger;
                _converter = new ConversionService(logger);
            }
            catch (MissingVersionException)
            {
                MessageBox.Show(
                    "No version of ValvoVex Transfer can be found. Please install a supported version before running this utility.",
                    "Missing Version", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }
            catch (UnsupportedVersionException ex)
            {
                MessageBox.Show(
                    "This utility requires a minimum ValvoVex Transfer version of " + ex.MinimumRequiredVersion +
                    ". Please upgrade to a supported version before running this utility.", "Unsupported Version",
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Application.Exit();
            }
        }

        private void InitializeComponentValues(Config config)
        {
            // The designer text of lblIntro is used as a format string, and {0} is replaced by the
            // product name.
            lblIntro.Text = string.Format(lblIntro.Text, "ValvoVex Transfer 2021");

            txtLocalFsBaseDir.Text = config.BaseFilesPath;

            // For a local base path the credential boxes are disabled and left as they are, so
            // UpdateConfig later copies whatever they hold, initially their designer text, into
            // the username and password.
            if (config.BaseFilesPathIsLocal)
            {
                lblLocalFsUsername.Enabled = false;
                txtLocalFsUsername.Enabled = false;
                lblLocalFsPassword.Enabled = false;
                txtLocalFsPassword.Enabled = false;
            }
            else
            {
                lblLocalFsUsername.Enabled = true;
                txtLocalFsUsername.Enabled = true;
                txtLocalFsUsername.Text = config.BaseFilesPathUsername;
                lblLocalFsPassword.Enabled = true;
                txtLocalFsPassword.Enabled = true;
                txtLocalFsPassword.Text = config.BaseFilesPathPassword;
            }
        }

        /// <summary>
        /// Copies every text box into the service's Config object, then rebuilds the read-only
        /// summary on the confirm page. It runs before each access test and before the conversion,
        /// so the service always acts on the latest edits.
        /// </summary>
        private void UpdateConfig()
        {
            var config = _converter.Config;
            config.BaseFilesPath = txtLocalFsBaseDir.Text;
            config.BaseFilesPathUsername = txtLocalFsUsername.Text;
            config.BaseFilesPathPassword = txtLocalFsPassword.Text;

            config.AzureAccountName = txtAzureAccountName.Text;
            config.AzureAccountKey = txtAzureAccountKey.Text;
            config.AzureContainer = txtAzureContainer.Text;

            List<string> settings = new List<string>
            {
                "Filesystem Settings:",
                "\tBase Directory: " + config.BaseFilesPath
            };

            // Credential lines appear only for a non-local path. For example, a local base path
            // yields the filesystem header, the base directory, a blank line and the four Azure
            // lines.
            if (!config.BaseFilesPathIsLocal)
            {
                settings.AddRange(new[]
                {
                    "\tUser: " + config.BaseFilesPathUsername,
                    "\tPassword: " + TechBase.SafelyDescribePassword(config.BaseFilesPathPassword)
                });
            }

            settings.AddRange(new[]
            {
                string.Empty,
                "Azure Settings:",
                "\tAccount Name: " + config.AzureAccountName,
                "\tAccount Key: " + TechBase.SafelyDescribePassword(config.AzureAccountKey),
                "\tContainer: " + config.AzureContainer
            });

            txtSettings.Text = string.Join(Environment.NewLine, settings);
        }

        /// <summary>
        /// Returns true when InitializeFsAccess succeeds. On any exception it logs the message and
        /// stack trace at Fatal, shows a warning, and returns false so that
        /// wizard1_BeforeSwitchPages can cancel the move.
        /// </summary>
        private bool ValidateFilesystemAccess()
        {
            UpdateConfig();
            try
            {
                _converter.InitializeFsAccess();
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogMessage(LogLev.Fatal, "Error mounting filesystem: " + ex.Message);
                _logger.LogMessage(LogLev.Fatal, ex.StackTrace);
                MessageBox.Show(ex.Message, "Error Mounting Filesystem", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

            return false;
        }

        /// <summary>
        /// Same pattern as ValidateFilesystemAccess but calls InitializeAzureAccess. It is used by
        /// both the Next check and the test-connection button.
        /// </summary>
        private bool ValidateAzureAccess()
        {
            UpdateConfig();
            try
            {
                _converter.InitializeAzureAccess();
                return true;
            }
            catch (Exception ex)
            {
                _logger.LogMessage(LogLev.Fatal, "Error accessing Azure Blob Storage: " + ex.Message);
                _logger.LogMessage(LogLev.Fatal, ex.StackTrace);
                MessageBox.Show(ex.Message, "Error accessing Azure Blob Storage", MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            }

            return false;
        }

        private void DoConversion()
        {
            UpdateConfig();

            // Subscribing here, just before the thread starts, means the service's events from
            // this run reach the handlers below. Those handlers are raised on the worker thread.
            _converter.StageChangeEvent += StageChanged;
            _converter.StatusChangeEvent += StatusChanged;
            _converter.ConversionProgressChangeEvent += ConversionProgressChanged;
            _converter.ActionProgressChangeEvent += ActionProgressChanged;

            //Run this on a thread so that we can update the status in the UI.
            Thread conversionThread = new Thread(RunConversion);
            conversionThread.Start();
        }

        private void RunConversion()
        {
            try
            {
                // Any exception ends the run with _complete left false, which selects the failure
                // text on the finish page.
                _converter.DoConversion();
                _complete = true;
            }
            catch (Exception ex)
            {
                _logger.LogMessage(LogLev.Fatal, "Error performing conversion: " + ex.Message);
                _logger.LogMessage(LogLev.Fatal, ex.StackTrace);
                MessageBox.Show(ex.Message, "Error performing conversion", MessageBoxButtons.OK,
                    MessageBoxIcon.Warning);
            }
            finally
            {
                // The finally advances the wizard whether the run succeeded or failed. Invoke runs
                // Next on the UI thread, where the page switch and wizard1_AfterSwitchPages then
                // happen.
                Invoke(new Action(wizard1.Next));
            }
        }

        /// <summary>
        /// Finished stages get regular type, the current one bold and later ones italic. For
        /// Verify, the stop and copy labels are regular, verify is bold, and registry, start and
        /// complete are italic. lblComplete stays italic in every listed case, and an unlisted
        /// stage leaves all fonts untouched.
        /// </summary>
        private void UpdateStage(ConversionStage Stage)
        {
            Font italic = new Font(lblSteps.Font, FontStyle.Italic);
            Font bold = new Font(lblSteps.Font, FontStyle.Bold);
            Font regular = new Font(lblSteps.Font, FontStyle.Regular);

            switch (Stage)
            {
                case ConversionStage.Start:
                    lblStopServs.Font = lblCopyData.Font = lblVerifyData.Font = lblRegistry.Font =
                        lblStartServs.Font = lblComplete.Font = italic;
                    break;

                case ConversionStage.StopSvcs:
                    lblStopServs.Font = bold;
                    lblCopyData.Font = lblVerifyData.Font = lblRegistry.Font = lblStartServs.Font = lblComplete.Font =
                        italic;
                    break;

                case ConversionStage.Copy:
                    lblStopServs.Font = regular;
                    lblCopyData.Font = bold;
                    lblVerifyData.Font = lblRegistry.Font = lblStartServs.Font = lblComplete.Font = italic;
                    break;

                case ConversionStage.Verify:
                    lblStopServs.Font = lblCopyData.Font = regular;
                    lblVerifyData.Font = bold;
                    lblRegistry.Font = lblStartServs.Font = lblComplete.Font = italic;
                    break;

                case ConversionStage.Registry:
                    lblStopServs.Font = lblCopyData.Font = lblVerifyData.Font = regular;
                    lblRegistry.Font = bold;
                    lblStartServs.Font = lblComplete.Font = italic;
                    break;

                case ConversionStage.StartSvcs:
                    lblStopServs.Font = lblCopyData.Font = lblVerifyData.Font = lblRegistry.Font = regular;
                    lblStartServs.Font = bold;
                    lblComplete.Font = italic;
                    break;
            }
        }

        private void UpdateStatus(string Status)
        {
            lblStatus.Text = Status;
        }

        /// <summary>
        /// Maximum is assigned only when it differs. Progress above Max is clamped, so Max 100 with
        /// Progress 120 shows 100, because a ProgressBar throws when Value exceeds Maximum.
        /// </summary>
        private void UpdateConversionProgress(int Max, int Progress)
        {
            if (pbConversionProgress.Maximum != Max)
            {
                pbConversionProgress.Maximum = Max;
            }

            pbConversionProgress.Value = (Progress > Max) ? Max : Progress;
        }

        private void UpdateActionProgress(int Max, int Progress)
        {
            if (pbActionProgress.Maximum != Max)
            {
                pbActionProgress.Maximum = Max;
            }

            pbActionProgress.Value = (Progress > Max) ? Max : Progress;
        }

        /// <summary>
        /// Reuses the step label captions as stage names for the error text. Start and any unlisted
        /// stage give "Unknown".
        /// </summary>
        private string ConvertStageToName(ConversionStage Stage)
        {
            switch (Stage)
            {
                case ConversionStage.StopSvcs:
                    return lblStopServs.Text;

                case ConversionStage.Copy:
                    return lblCopyData.Text;

                case ConversionStage.Verify:
                    return lblVerifyData.Text;

                case ConversionStage.Registry:
                    return lblRegistry.Text;

                case ConversionStage.StartSvcs:
                    return lblStartServs.Text;
            }

            return "Unknown";
        }

        #region Events

        private void wizard1_BeforeSwitchPages(object sender, Wizard.BeforeSwitchPagesEventArgs e)
        {
            // Only a single step forward triggers validation, so Back and other jumps leave a page
            // without testing access. Setting Cancel keeps the user on the current page until the
            // test passes.
            if (e.NewIndex == e.OldIndex + 1) //Required so that this only actual happens on Next.
            {
                switch (wizard1.Pages[e.OldIndex].Name)
                {
                    case "pgLocalFsSettings":
                        if (!ValidateFilesystemAccess())
                        {
                            e.Cancel = true;
                        }

                        break;

                    case "pgAzureSettings":
                        if (!ValidateAzureAccess())
                        {
                            e.Cancel = true;
                        }

                        break;
                }
            }
        }

        private void wizard1_AfterSwitchPages(object sender, Wizard.AfterSwitchPagesEventArgs e)
        {
            switch (wizard1.Pages[e.NewIndex].Name)
            {
                case "pgConfirm":
                    UpdateConfig();
                    break;

                case "pgDoConversion":
                    // All navigation is disabled while the worker thread runs, so the user cannot
                    // leave mid-conversion. RunConversion's call to Next is what moves the wizard
                    // on from here.
                    wizard1.BackEnabled = false;
                    wizard1.NextEnabled = false;
                    wizard1.CancelEnabled = false;
                    DoConversion();
                    break;

                case "pgFinish":
                    // Cancel is re-enabled here, and it serves as the way out of the utility, as
                    // the page texts say.
                    wizard1.CancelEnabled = true;
                    if (_complete)
                    {
                        pgFinish.Title = "Conversion Complete";
                        pgFinish.Description = "The conversion process is complete. Click OK to exit this utility.";
                        txtError.Visible = true;
                        txtError.Text = string.Format("Log file may be found at {0}", _logpath);
                    }
                    else
                    {
                        pgFinish.Title = "Conversion Failed";
                        pgFinish.Description =
                            "The conversion process encountered one or more errors. Click OK to exit this utility, then re-run it after the cause of the errors has been fixed.";
                        txtError.Visible = true;
                        // Stage and Status are read from the converter as they were when the run
                        // stopped, so the message names the stage that was running and its last
                        // status text.
                        txtError.Text = string.Format(
                            "Error occurred during the {0} stage: {1}\r\nPlease see log file at {2}",
                            ConvertStageToName(_converter.Stage), _converter.Status, _logpath);
                    }

                    break;
            }
        }

        /// <summary>
        /// ValidateAzureAccess already shows its own warning on failure, so only success needs a
        /// message here.
        /// </summary>
        private void btnTestAzureConnection_Click(object sender, EventArgs e)
        {
            if (ValidateAzureAccess())
            {
                MessageBox.Show("Successfully connected to Azure Blob Storage.", "Success", MessageBoxButtons.OK,
                    MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// The four handlers below run on the conversion thread. Invoke performs the control update
        /// on the UI thread and blocks the worker until it is done.
        /// </summary>
        void StageChanged(object sender, StageChangeEventArgs e)
        {
            Invoke(new Action<ConversionStage>(UpdateStage), e.Stage);
        }

        void StatusChanged(object sender, StatusChangeEventArgs e)
        {
            Invoke(new Action<string>(UpdateStatus), e.Status);
        }

        void ConversionProgressChanged(object sender, ProgressChangeEventArgs e)
        {
            Invoke(new Action<int, int>(UpdateConversionProgress), e.Max, e.Progress);
        }

        void ActionProgressChanged(object sender, ProgressChangeEventArgs e)
        {
            Invoke(new Action<int, int>(UpdateActionProgress), e.Max, e.Progress);
        }

        /// <summary>
        /// With UseShellExecute set, the help address is opened by the system's default handler,
        /// and any failure to start it is reported in a message box. The Process object is disposed
        /// once Start returns.
        /// </summary>
        private void wizard1_Help(object sender, EventArgs e)
        {
            using (Process browserProcess = new Process())
            {
                try
                {
                    browserProcess.StartInfo.UseShellExecute = true;
                    browserProcess.StartInfo.FileName = HelpUrl;
                    browserProcess.Start();
                }
                catch (Exception ex)
                {
                    MessageBox.Show("Error opening help: " + ex.Message, "Error", MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                }
            }
        }

        #endregion
    }
}
