using System;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using Priveren.WSFTP.Export.API;

namespace Priveren.WSFTP.Export.GUI
{
    /// <summary>
    /// Wizard that exports the WS_FTP Server data into a server summary package: a welcome page,
    /// a settings page (package file, password, review only, skip services), the export page that
    /// follows the runner's stage, progress and status events, and a finish page.
    /// </summary>
    public class ExportWizard : Form
    {
        private readonly WSFTPExportRunner m_runner;
        private Thread m_thread;
        private int m_page;

        private Panel[] m_pages;
        private Button btnBack;
        private Button btnNext;
        private Button btnCancel;
        private TextBox txtPackage;
        private TextBox txtPassword;
        private CheckBox chkReviewOnly;
        private CheckBox chkSkipServices;
        private Label lblStage;
        private Label lblStatus;
        private ProgressBar pbAction;
        private Label lblResult;

        public ExportWizard() : this(new WSFTPExportRunner())
        {
        }

        public ExportWizard(WSFTPExportRunner runner)
        {
            m_runner = runner;
            InitializeComponent();
            m_runner.StageChangeEvent += Runner_StageChangeEvent;
            m_runner.ActionProgressChangeEvent += Runner_ActionProgressChangeEvent;
            m_runner.StatusChangeEvent += Runner_StatusChangeEvent;
            ShowPage(0);
        }

        /// <summary>The runner the wizard drives.</summary>
        public WSFTPExportRunner Runner { get { return m_runner; } }

        /// <summary>The number of the page shown: 0 welcome, 1 settings, 2 export, 3 finish.</summary>
        public int Page { get { return m_page; } }

        /// <summary>The text shown on the finish page.</summary>
        public string Result { get { return lblResult.Text; } }

        public void Next()
        {
            if (m_page == 1)
            {
                if (!UpdateConfig())
                    return;
                ShowPage(2);
                DoExport();
                return;
            }
            if (m_page == 3)
            {
                Close();
                return;
            }
            ShowPage(m_page + 1);
        }

        /// <summary>
        /// Copies the settings page into the runner's config and checks it; a failed check is shown
        /// and the wizard stays on the settings page.
        /// </summary>
        private bool UpdateConfig()
        {
            ExportConfig cfg = m_runner.Config;
            cfg.IsReviewOnly = chkReviewOnly.Checked;
            cfg.IsSkipServices = chkSkipServices.Checked;
            cfg.Package = txtPackage.Text.Length > 0 ? new FileInfo(txtPackage.Text) : null;
            cfg.PackagePassword = txtPassword.Text.Length > 0 ? txtPassword.Text : null;
            try
            {
                cfg.ValidateSettings();
                return true;
            }
            catch (Exception ex)
            {
                m_runner.MsgLogger.Log("ERROR: " + ex.Message);
                MessageBox.Show(this, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
        }

        /// <summary>
        /// Runs the export on a worker thread; the event handlers below Invoke back onto the UI
        /// thread, and the finish page follows when the runner returns.
        /// </summary>
        private void DoExport()
        {
            btnBack.Enabled = false;
            btnNext.Enabled = false;
            btnCancel.Enabled = false;
            m_thread = new Thread(RunExport);
            m_thread.IsBackground = true;
            m_thread.Start();
        }

        private void RunExport()
        {
            try
            {
                m_runner.DoExport();
            }
            catch (Exception ex)
            {
                m_runner.MsgLogger.Log("ERROR: " + ex.Message);
            }
            Invoke(new WizardNextDelegate(ExportDone));
        }

        private void ExportDone()
        {
            lblResult.Text = (m_runner.ReallyDone ? m_runner.Status : "The export did not complete: " + m_runner.Status)
                + Environment.NewLine + Environment.NewLine + "Log file: " + m_runner.MsgLogPath;
            ShowPage(3);
        }

        private void UpdateStage(ExportStage Stage, Int64 Max)
        {
            lblStage.Text = "Stage: " + Stage.ToString();
            pbAction.Maximum = (int)Math.Max(1, Math.Min(int.MaxValue, Max));
            pbAction.Value = 0;
        }

        private void UpdateProgressBar(Int64 Amount)
        {
            pbAction.Value = (int)Math.Max(0, Math.Min(pbAction.Maximum, Amount));
        }

        private void UpdateStatusText(string Status)
        {
            lblStatus.Text = Status;
        }

        private void Runner_StageChangeEvent(object sender, StageChangeEventArgs e)
        {
            if (InvokeRequired)
                Invoke(new UpdateStageDelegate(UpdateStage), new object[] { e.Stage, e.Actions });
            else
                UpdateStage(e.Stage, e.Actions);
        }

        private void Runner_ActionProgressChangeEvent(object sender, ActionChangeEventArgs e)
        {
            if (InvokeRequired)
                Invoke(new UpdateProgressBarDelegate(UpdateProgressBar), new object[] { e.Action });
            else
                UpdateProgressBar(e.Action);
        }

        private void Runner_StatusChangeEvent(object sender, StatusChangeEventArgs e)
        {
            if (InvokeRequired)
                Invoke(new UpdateStatusTextDelegate(UpdateStatusText), new object[] { e.Status });
            else
                UpdateStatusText(e.Status);
        }

        private void ShowPage(int page)
        {
            m_page = page;
            for (int i = 0; i < m_pages.Length; i++)
                m_pages[i].Visible = i == page;
            btnBack.Enabled = page == 1;
            btnNext.Enabled = page != 2;
            btnCancel.Enabled = page < 2;
            btnNext.Text = page == 1 ? "Export" : (page == 3 ? "Finish" : "Next >");
        }

        private void btnBrowse_Click(object sender, EventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog())
            {
                dlg.Title = "Package file";
                dlg.FileName = txtPackage.Text;
                if (dlg.ShowDialog(this) == DialogResult.OK)
                    txtPackage.Text = dlg.FileName;
            }
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            m_runner.Dispose();
            base.OnFormClosed(e);
        }

        private Panel NewPage(string title, string text)
        {
            Panel page = new Panel { Location = new Point(0, 0), Size = new Size(520, 300) };
            page.Controls.Add(new Label { Text = title, Font = new Font(Font, FontStyle.Bold), Location = new Point(16, 16), Size = new Size(480, 24) });
            page.Controls.Add(new Label { Text = text, Location = new Point(16, 48), Size = new Size(480, 48) });
            Controls.Add(page);
            return page;
        }

        private void InitializeComponent()
        {
            Text = "WS_FTP Server Export";
            ClientSize = new Size(520, 350);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;

            Panel pgWelcome = NewPage("Welcome", "This wizard exports the users, groups, hosts and settings of this WS_FTP Server into a package that ValvoVex Transfer imports.");
            Panel pgSettings = NewPage("Package", "Choose the package file and its password. Review only checks the server data without writing a package.");
            pgSettings.Controls.Add(new Label { Text = "Package file:", Location = new Point(16, 110), Size = new Size(100, 20) });
            txtPackage = new TextBox { Location = new Point(120, 108), Size = new Size(300, 20) };
            Button btnBrowse = new Button { Text = "Browse...", Location = new Point(428, 106), Size = new Size(76, 24) };
            btnBrowse.Click += btnBrowse_Click;
            pgSettings.Controls.Add(new Label { Text = "Password:", Location = new Point(16, 142), Size = new Size(100, 20) });
            txtPassword = new TextBox { Location = new Point(120, 140), Size = new Size(300, 20), UseSystemPasswordChar = true };
            chkReviewOnly = new CheckBox { Text = "Review only", Location = new Point(120, 172), Size = new Size(300, 20), Checked = m_runner.Config.IsReviewOnly };
            chkSkipServices = new CheckBox { Text = "Do not stop and start the WS_FTP services", Location = new Point(120, 198), Size = new Size(380, 20), Checked = m_runner.Config.IsSkipServices };
            pgSettings.Controls.AddRange(new Control[] { txtPackage, btnBrowse, txtPassword, chkReviewOnly, chkSkipServices });

            Panel pgExport = NewPage("Exporting", "Please wait while the server data is exported.");
            lblStage = new Label { Location = new Point(16, 110), Size = new Size(480, 20) };
            pbAction = new ProgressBar { Location = new Point(16, 136), Size = new Size(488, 20) };
            lblStatus = new Label { Location = new Point(16, 164), Size = new Size(488, 60) };
            pgExport.Controls.AddRange(new Control[] { lblStage, pbAction, lblStatus });

            Panel pgFinish = NewPage("Finished", string.Empty);
            lblResult = new Label { Location = new Point(16, 110), Size = new Size(488, 120) };
            pgFinish.Controls.Add(lblResult);

            m_pages = new[] { pgWelcome, pgSettings, pgExport, pgFinish };

            btnBack = new Button { Text = "< Back", Location = new Point(256, 312), Size = new Size(80, 26) };
            btnBack.Click += (s, e) => ShowPage(m_page - 1);
            btnNext = new Button { Text = "Next >", Location = new Point(340, 312), Size = new Size(80, 26) };
            btnNext.Click += (s, e) => Next();
            btnCancel = new Button { Text = "Cancel", Location = new Point(428, 312), Size = new Size(80, 26) };
            btnCancel.Click += (s, e) => Close();
            Controls.AddRange(new Control[] { btnBack, btnNext, btnCancel });
            AcceptButton = btnNext;
            CancelButton = btnCancel;
        }
    }
}
