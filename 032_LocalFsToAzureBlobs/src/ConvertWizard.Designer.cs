namespace LocalFsToAzureBlobs
{
    partial class ConvertWizard
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConvertWizard));
            this.wizard1 = new CristiPotlog.Controls.Wizard();
            this.pgConfirm = new CristiPotlog.Controls.WizardPage();
            this.txtSettings = new System.Windows.Forms.TextBox();
            this.lblConfirm = new System.Windows.Forms.Label();
            this.pgAzureSettings = new CristiPotlog.Controls.WizardPage();
            this.btnTestAzureConnection = new System.Windows.Forms.Button();
            this.label4 = new System.Windows.Forms.Label();
            this.txtAzureContainer = new System.Windows.Forms.TextBox();
            this.label3 = new System.Windows.Forms.Label();
            this.txtAzureAccountKey = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.txtAzureAccountName = new System.Windows.Forms.TextBox();
            this.pgLocalFsSettings = new CristiPotlog.Controls.WizardPage();
            this.lblLocalFsPassword = new System.Windows.Forms.Label();
            this.txtLocalFsPassword = new System.Windows.Forms.TextBox();
            this.lblLocalFsUsername = new System.Windows.Forms.Label();
            this.txtLocalFsUsername = new System.Windows.Forms.TextBox();
            this.label19 = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.txtLocalFsBaseDir = new System.Windows.Forms.TextBox();
            this.pgWelcome = new CristiPotlog.Controls.WizardPage();
            this.label5 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.lblIntro = new System.Windows.Forms.Label();
            this.label20 = new System.Windows.Forms.Label();
            this.pgFinish = new CristiPotlog.Controls.WizardPage();
            this.txtError = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pgDoConversion = new CristiPotlog.Controls.WizardPage();
            this.pbActionProgress = new System.Windows.Forms.ProgressBar();
            this.label10 = new System.Windows.Forms.Label();
            this.lblStatus = new System.Windows.Forms.Label();
            this.pbConversionProgress = new System.Windows.Forms.ProgressBar();
            this.lblStartServs = new System.Windows.Forms.Label();
            this.lblStopServs = new System.Windows.Forms.Label();
            this.lblVerifyData = new System.Windows.Forms.Label();
            this.lblComplete = new System.Windows.Forms.Label();
            this.lblRegistry = new System.Windows.Forms.Label();
            this.lblCopyData = new System.Windows.Forms.Label();
            this.lblSteps = new System.Windows.Forms.Label();
            this.wizard1.SuspendLayout();
            this.pgConfirm.SuspendLayout();
            this.pgAzureSettings.SuspendLayout();
            this.pgLocalFsSettings.SuspendLayout();
            this.pgWelcome.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.pgFinish.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.pgDoConversion.SuspendLayout();
            this.SuspendLayout();
            // 
            // wizard1
            // 
            this.wizard1.Controls.Add(this.pgWelcome);
            this.wizard1.Controls.Add(this.pgFinish);
            this.wizard1.Controls.Add(this.pgDoConversion);
            this.wizard1.Controls.Add(this.pgConfirm);
            this.wizard1.Controls.Add(this.pgAzureSettings);
            this.wizard1.Controls.Add(this.pgLocalFsSettings);
            this.wizard1.HeaderImage = ((System.Drawing.Image)(resources.GetObject("wizard1.HeaderImage")));
            this.wizard1.HelpVisible = true;
            this.wizard1.Location = new System.Drawing.Point(0, 0);
            this.wizard1.Name = "wizard1";
            this.wizard1.Pages.AddRange(new CristiPotlog.Controls.WizardPage[] {
            this.pgWelcome,
            this.pgLocalFsSettings,
            this.pgAzureSettings,
            this.pgConfirm,
            this.pgDoConversion,
            this.pgFinish});
            this.wizard1.Size = new System.Drawing.Size(522, 397);
            this.wizard1.TabIndex = 0;
            this.wizard1.BeforeSwitchPages += new CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventHandler(this.wizard1_BeforeSwitchPages);
            this.wizard1.AfterSwitchPages += new CristiPotlog.Controls.Wizard.AfterSwitchPagesEventHandler(this.wizard1_AfterSwitchPages);
            this.wizard1.Help += new System.EventHandler(this.wizard1_Help);
            // 
            // pgConfirm
            // 
            this.pgConfirm.Controls.Add(this.txtSettings);
            this.pgConfirm.Controls.Add(this.lblConfirm);
            this.pgConfirm.Description = "Confirm the settings and continue the conversion.";
            this.pgConfirm.Location = new System.Drawing.Point(0, 0);
            this.pgConfirm.Name = "pgConfirm";
            this.pgConfirm.Size = new System.Drawing.Size(428, 208);
            this.pgConfirm.TabIndex = 13;
            this.pgConfirm.Title = "Confirm and Continue";
            // 
            // txtSettings
            // 
            this.txtSettings.Location = new System.Drawing.Point(71, 122);
            this.txtSettings.Multiline = true;
            this.txtSettings.Name = "txtSettings";
            this.txtSettings.ReadOnly = true;
            this.txtSettings.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtSettings.Size = new System.Drawing.Size(385, 160);
            this.txtSettings.TabIndex = 2;
            // 
            // lblConfirm
            // 
            this.lblConfirm.Location = new System.Drawing.Point(68, 87);
            this.lblConfirm.Name = "lblConfirm";
            this.lblConfirm.Size = new System.Drawing.Size(388, 32);
            this.lblConfirm.TabIndex = 1;
            this.lblConfirm.Text = "You have specified the following settings. Once you have confirmed the settings a" +
    "re correct, click the Next button to begin the conversion.";
            // 
            // pgAzureSettings
            // 
            this.pgAzureSettings.Controls.Add(this.btnTestAzureConnection);
            this.pgAzureSettings.Controls.Add(this.label4);
            this.pgAzureSettings.Controls.Add(this.txtAzureContainer);
            this.pgAzureSettings.Controls.Add(this.label3);
            this.pgAzureSettings.Controls.Add(this.txtAzureAccountKey);
            this.pgAzureSettings.Controls.Add(this.label2);
            this.pgAzureSettings.Controls.Add(this.txtAzureAccountName);
            this.pgAzureSettings.Description = "Enter the settings for your Azure Blob Storage account and container.";
            this.pgAzureSettings.Location = new System.Drawing.Point(0, 0);
            this.pgAzureSettings.Name = "pgAzureSettings";
            this.pgAzureSettings.Size = new System.Drawing.Size(428, 208);
            this.pgAzureSettings.TabIndex = 12;
            this.pgAzureSettings.Title = "Azure Blob Storage Settings";
            // 
            // btnTestAzureConnection
            // 
            this.btnTestAzureConnection.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnTestAzureConnection.Location = new System.Drawing.Point(265, 194);
            this.btnTestAzureConnection.Name = "btnTestAzureConnection";
            this.btnTestAzureConnection.Size = new System.Drawing.Size(105, 23);
            this.btnTestAzureConnection.TabIndex = 9;
            this.btnTestAzureConnection.Text = "Test Connection";
            this.btnTestAzureConnection.UseVisualStyleBackColor = true;
            this.btnTestAzureConnection.Click += new System.EventHandler(this.btnTestAzureConnection_Click);
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(57, 171);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(52, 13);
            this.label4.TabIndex = 8;
            this.label4.Text = "Container";
            // 
            // txtAzureContainer
            // 
            this.txtAzureContainer.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAzureContainer.Location = new System.Drawing.Point(115, 168);
            this.txtAzureContainer.Name = "txtAzureContainer";
            this.txtAzureContainer.Size = new System.Drawing.Size(255, 20);
            this.txtAzureContainer.TabIndex = 7;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(41, 145);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(68, 13);
            this.label3.TabIndex = 6;
            this.label3.Text = "Account Key";
            // 
            // txtAzureAccountKey
            // 
            this.txtAzureAccountKey.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAzureAccountKey.Location = new System.Drawing.Point(115, 142);
            this.txtAzureAccountKey.Name = "txtAzureAccountKey";
            this.txtAzureAccountKey.Size = new System.Drawing.Size(255, 20);
            this.txtAzureAccountKey.TabIndex = 5;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(31, 119);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(78, 13);
            this.label2.TabIndex = 4;
            this.label2.Text = "Account Name";
            // 
            // txtAzureAccountName
            // 
            this.txtAzureAccountName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtAzureAccountName.Location = new System.Drawing.Point(115, 116);
            this.txtAzureAccountName.Name = "txtAzureAccountName";
            this.txtAzureAccountName.Size = new System.Drawing.Size(255, 20);
            this.txtAzureAccountName.TabIndex = 3;
            // 
            // pgLocalFsSettings
            // 
            this.pgLocalFsSettings.Controls.Add(this.lblLocalFsPassword);
            this.pgLocalFsSettings.Controls.Add(this.txtLocalFsPassword);
            this.pgLocalFsSettings.Controls.Add(this.lblLocalFsUsername);
            this.pgLocalFsSettings.Controls.Add(this.txtLocalFsUsername);
            this.pgLocalFsSettings.Controls.Add(this.label19);
            this.pgLocalFsSettings.Controls.Add(this.label1);
            this.pgLocalFsSettings.Controls.Add(this.txtLocalFsBaseDir);
            this.pgLocalFsSettings.Description = "Enter the settings for the local filesystem.";
            this.pgLocalFsSettings.Location = new System.Drawing.Point(0, 0);
            this.pgLocalFsSettings.Name = "pgLocalFsSettings";
            this.pgLocalFsSettings.Size = new System.Drawing.Size(428, 208);
            this.pgLocalFsSettings.TabIndex = 11;
            this.pgLocalFsSettings.Title = "Local Filesystem Settings";
            // 
            // lblLocalFsPassword
            // 
            this.lblLocalFsPassword.AutoSize = true;
            this.lblLocalFsPassword.Location = new System.Drawing.Point(56, 171);
            this.lblLocalFsPassword.Name = "lblLocalFsPassword";
            this.lblLocalFsPassword.Size = new System.Drawing.Size(53, 13);
            this.lblLocalFsPassword.TabIndex = 14;
            this.lblLocalFsPassword.Text = "Password";
            // 
            // txtLocalFsPassword
            // 
            this.txtLocalFsPassword.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtLocalFsPassword.Location = new System.Drawing.Point(115, 168);
            this.txtLocalFsPassword.Name = "txtLocalFsPassword";
            this.txtLocalFsPassword.PasswordChar = '•';
            this.txtLocalFsPassword.Size = new System.Drawing.Size(255, 20);
            this.txtLocalFsPassword.TabIndex = 13;
            // 
            // lblLocalFsUsername
            // 
            this.lblLocalFsUsername.AutoSize = true;
            this.lblLocalFsUsername.Location = new System.Drawing.Point(80, 145);
            this.lblLocalFsUsername.Name = "lblLocalFsUsername";
            this.lblLocalFsUsername.Size = new System.Drawing.Size(29, 13);
            this.lblLocalFsUsername.TabIndex = 12;
            this.lblLocalFsUsername.Text = "User";
            // 
            // txtLocalFsUsername
            // 
            this.txtLocalFsUsername.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtLocalFsUsername.Location = new System.Drawing.Point(115, 142);
            this.txtLocalFsUsername.Name = "txtLocalFsUsername";
            this.txtLocalFsUsername.Size = new System.Drawing.Size(255, 20);
            this.txtLocalFsUsername.TabIndex = 11;
            // 
            // label19
            // 
            this.label19.AutoSize = true;
            this.label19.Location = new System.Drawing.Point(112, 191);
            this.label19.Name = "label19";
            this.label19.Size = new System.Drawing.Size(213, 13);
            this.label19.TabIndex = 10;
            this.label19.Text = "(Values detected from registry configuration)";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(33, 119);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(76, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Base Directory";
            // 
            // txtLocalFsBaseDir
            // 
            this.txtLocalFsBaseDir.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtLocalFsBaseDir.Location = new System.Drawing.Point(115, 116);
            this.txtLocalFsBaseDir.Name = "txtLocalFsBaseDir";
            this.txtLocalFsBaseDir.Size = new System.Drawing.Size(255, 20);
            this.txtLocalFsBaseDir.TabIndex = 2;
            // 
            // pgWelcome
            // 
            this.pgWelcome.Controls.Add(this.label5);
            this.pgWelcome.Controls.Add(this.pictureBox1);
            this.pgWelcome.Controls.Add(this.lblIntro);
            this.pgWelcome.Controls.Add(this.label20);
            this.pgWelcome.Location = new System.Drawing.Point(0, 0);
            this.pgWelcome.Name = "pgWelcome";
            this.pgWelcome.Size = new System.Drawing.Size(522, 349);
            this.pgWelcome.Style = CristiPotlog.Controls.WizardPageStyle.Welcome;
            this.pgWelcome.TabIndex = 10;
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.BackColor = System.Drawing.Color.Transparent;
            this.label5.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label5.Location = new System.Drawing.Point(12, 81);
            this.label5.Name = "label5";
            this.label5.Size = new System.Drawing.Size(144, 26);
            this.label5.TabIndex = 8;
            this.label5.Text = "Azure Blob Storage\r\nConversion Assistant";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox1.Image")));
            this.pictureBox1.Location = new System.Drawing.Point(12, 12);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(56, 55);
            this.pictureBox1.TabIndex = 7;
            this.pictureBox1.TabStop = false;
            // 
            // lblIntro
            // 
            this.lblIntro.BackColor = System.Drawing.Color.Transparent;
            this.lblIntro.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblIntro.Location = new System.Drawing.Point(182, 101);
            this.lblIntro.Name = "lblIntro";
            this.lblIntro.Size = new System.Drawing.Size(328, 229);
            this.lblIntro.TabIndex = 6;
            this.lblIntro.Text = resources.GetString("lblIntro.Text");
            // 
            // label20
            // 
            this.label20.BackColor = System.Drawing.Color.Transparent;
            this.label20.Font = new System.Drawing.Font("Verdana", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label20.Location = new System.Drawing.Point(182, 9);
            this.label20.Name = "label20";
            this.label20.Size = new System.Drawing.Size(328, 72);
            this.label20.TabIndex = 5;
            this.label20.Text = "Welcome to the ValvoVex Transfer Azure Blob Storage Conversion Assistant";
            // 
            // pgFinish
            // 
            this.pgFinish.Controls.Add(this.txtError);
            this.pgFinish.Controls.Add(this.label6);
            this.pgFinish.Controls.Add(this.pictureBox2);
            this.pgFinish.Description = "The conversion process is complete. Click OK to exit this utility.";
            this.pgFinish.Location = new System.Drawing.Point(0, 0);
            this.pgFinish.Name = "pgFinish";
            this.pgFinish.Size = new System.Drawing.Size(522, 349);
            this.pgFinish.Style = CristiPotlog.Controls.WizardPageStyle.Finish;
            this.pgFinish.TabIndex = 15;
            this.pgFinish.Title = "Conversion Complete";
            // 
            // txtError
            // 
            this.txtError.BackColor = System.Drawing.SystemColors.Window;
            this.txtError.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtError.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtError.Location = new System.Drawing.Point(172, 90);
            this.txtError.Multiline = true;
            this.txtError.Name = "txtError";
            this.txtError.ReadOnly = true;
            this.txtError.Size = new System.Drawing.Size(338, 195);
            this.txtError.TabIndex = 11;
            this.txtError.Text = "Error Status";
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.BackColor = System.Drawing.Color.Transparent;
            this.label6.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label6.Location = new System.Drawing.Point(12, 81);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(144, 26);
            this.label6.TabIndex = 10;
            this.label6.Text = "Azure Blob Storage\r\nConversion Assistant";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = ((System.Drawing.Image)(resources.GetObject("pictureBox2.Image")));
            this.pictureBox2.Location = new System.Drawing.Point(12, 12);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(56, 55);
            this.pictureBox2.TabIndex = 9;
            this.pictureBox2.TabStop = false;
            // 
            // pgDoConversion
            // 
            this.pgDoConversion.Controls.Add(this.pbActionProgress);
            this.pgDoConversion.Controls.Add(this.label10);
            this.pgDoConversion.Controls.Add(this.lblStatus);
            this.pgDoConversion.Controls.Add(this.pbConversionProgress);
            this.pgDoConversion.Controls.Add(this.lblStartServs);
            this.pgDoConversion.Controls.Add(this.lblStopServs);
            this.pgDoConversion.Controls.Add(this.lblVerifyData);
            this.pgDoConversion.Controls.Add(this.lblComplete);
            this.pgDoConversion.Controls.Add(this.lblRegistry);
            this.pgDoConversion.Controls.Add(this.lblCopyData);
            this.pgDoConversion.Controls.Add(this.lblSteps);
            this.pgDoConversion.Description = "Please wait while your encrypted file store is converted to Azure Blob Storage.";
            this.pgDoConversion.Location = new System.Drawing.Point(0, 0);
            this.pgDoConversion.Name = "pgDoConversion";
            this.pgDoConversion.Size = new System.Drawing.Size(428, 208);
            this.pgDoConversion.TabIndex = 14;
            this.pgDoConversion.Title = "Performing Conversion";
            // 
            // pbActionProgress
            // 
            this.pbActionProgress.Location = new System.Drawing.Point(189, 150);
            this.pbActionProgress.Name = "pbActionProgress";
            this.pbActionProgress.Size = new System.Drawing.Size(297, 25);
            this.pbActionProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.pbActionProgress.TabIndex = 32;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new System.Drawing.Point(186, 79);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(48, 13);
            this.label10.TabIndex = 31;
            this.label10.Text = "Progress";
            // 
            // lblStatus
            // 
            this.lblStatus.AutoSize = true;
            this.lblStatus.BackColor = System.Drawing.Color.Transparent;
            this.lblStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStatus.Location = new System.Drawing.Point(186, 134);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(37, 13);
            this.lblStatus.TabIndex = 30;
            this.lblStatus.Text = "Status";
            // 
            // pbConversionProgress
            // 
            this.pbConversionProgress.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pbConversionProgress.Location = new System.Drawing.Point(189, 95);
            this.pbConversionProgress.Name = "pbConversionProgress";
            this.pbConversionProgress.Size = new System.Drawing.Size(109, 23);
            this.pbConversionProgress.Style = System.Windows.Forms.ProgressBarStyle.Continuous;
            this.pbConversionProgress.TabIndex = 29;
            // 
            // lblStartServs
            // 
            this.lblStartServs.AutoSize = true;
            this.lblStartServs.BackColor = System.Drawing.Color.Transparent;
            this.lblStartServs.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStartServs.Location = new System.Drawing.Point(12, 147);
            this.lblStartServs.Name = "lblStartServs";
            this.lblStartServs.Size = new System.Drawing.Size(86, 13);
            this.lblStartServs.TabIndex = 28;
            this.lblStartServs.Text = "Start Services";
            // 
            // lblStopServs
            // 
            this.lblStopServs.AutoSize = true;
            this.lblStopServs.BackColor = System.Drawing.Color.Transparent;
            this.lblStopServs.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblStopServs.Location = new System.Drawing.Point(12, 95);
            this.lblStopServs.Name = "lblStopServs";
            this.lblStopServs.Size = new System.Drawing.Size(84, 13);
            this.lblStopServs.TabIndex = 27;
            this.lblStopServs.Text = "Stop Services";
            // 
            // lblVerifyData
            // 
            this.lblVerifyData.AutoSize = true;
            this.lblVerifyData.BackColor = System.Drawing.Color.Transparent;
            this.lblVerifyData.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblVerifyData.Location = new System.Drawing.Point(12, 121);
            this.lblVerifyData.Name = "lblVerifyData";
            this.lblVerifyData.Size = new System.Drawing.Size(71, 13);
            this.lblVerifyData.TabIndex = 26;
            this.lblVerifyData.Text = "Verify Data";
            // 
            // lblComplete
            // 
            this.lblComplete.AutoSize = true;
            this.lblComplete.BackColor = System.Drawing.Color.Transparent;
            this.lblComplete.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblComplete.Location = new System.Drawing.Point(12, 160);
            this.lblComplete.Name = "lblComplete";
            this.lblComplete.Size = new System.Drawing.Size(61, 13);
            this.lblComplete.TabIndex = 25;
            this.lblComplete.Text = "Complete";
            // 
            // lblRegistry
            // 
            this.lblRegistry.AutoSize = true;
            this.lblRegistry.BackColor = System.Drawing.Color.Transparent;
            this.lblRegistry.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblRegistry.Location = new System.Drawing.Point(12, 134);
            this.lblRegistry.Name = "lblRegistry";
            this.lblRegistry.Size = new System.Drawing.Size(76, 13);
            this.lblRegistry.TabIndex = 24;
            this.lblRegistry.Text = "Set Registry";
            // 
            // lblCopyData
            // 
            this.lblCopyData.AutoSize = true;
            this.lblCopyData.BackColor = System.Drawing.Color.Transparent;
            this.lblCopyData.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblCopyData.Location = new System.Drawing.Point(12, 108);
            this.lblCopyData.Name = "lblCopyData";
            this.lblCopyData.Size = new System.Drawing.Size(66, 13);
            this.lblCopyData.TabIndex = 23;
            this.lblCopyData.Text = "Copy Data";
            // 
            // lblSteps
            // 
            this.lblSteps.AutoSize = true;
            this.lblSteps.BackColor = System.Drawing.Color.Transparent;
            this.lblSteps.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblSteps.Location = new System.Drawing.Point(12, 79);
            this.lblSteps.Name = "lblSteps";
            this.lblSteps.Size = new System.Drawing.Size(43, 13);
            this.lblSteps.TabIndex = 21;
            this.lblSteps.Text = "Steps";
            // 
            // ConvertWizard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(522, 397);
            this.Controls.Add(this.wizard1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ConvertWizard";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ValvoVex Transfer Azure Blob Storage Conversion Assistant";
            this.wizard1.ResumeLayout(false);
            this.pgConfirm.ResumeLayout(false);
            this.pgConfirm.PerformLayout();
            this.pgAzureSettings.ResumeLayout(false);
            this.pgAzureSettings.PerformLayout();
            this.pgLocalFsSettings.ResumeLayout(false);
            this.pgLocalFsSettings.PerformLayout();
            this.pgWelcome.ResumeLayout(false);
            this.pgWelcome.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.pgFinish.ResumeLayout(false);
            this.pgFinish.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.pgDoConversion.ResumeLayout(false);
            this.pgDoConversion.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private CristiPotlog.Controls.Wizard wizard1;
        private CristiPotlog.Controls.WizardPage pgWelcome;
        private System.Windows.Forms.Label label20;
        private System.Windows.Forms.Label lblIntro;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Label label5;
        private CristiPotlog.Controls.WizardPage pgLocalFsSettings;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txtLocalFsBaseDir;
        private System.Windows.Forms.Label label19;
        private System.Windows.Forms.TextBox txtLocalFsUsername;
        private System.Windows.Forms.Label lblLocalFsUsername;
        private System.Windows.Forms.TextBox txtLocalFsPassword;
        private System.Windows.Forms.Label lblLocalFsPassword;
        private CristiPotlog.Controls.WizardPage pgAzureSettings;
        private System.Windows.Forms.TextBox txtAzureAccountName;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox txtAzureContainer;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.TextBox txtAzureAccountKey;
        private System.Windows.Forms.Button btnTestAzureConnection;
        private CristiPotlog.Controls.WizardPage pgConfirm;
        private System.Windows.Forms.Label lblConfirm;
        private System.Windows.Forms.TextBox txtSettings;
        private CristiPotlog.Controls.WizardPage pgDoConversion;
        private System.Windows.Forms.Label lblStartServs;
        private System.Windows.Forms.Label lblStopServs;
        private System.Windows.Forms.Label lblVerifyData;
        private System.Windows.Forms.Label lblComplete;
        private System.Windows.Forms.Label lblRegistry;
        private System.Windows.Forms.Label lblCopyData;
        private System.Windows.Forms.Label lblSteps;
        private System.Windows.Forms.ProgressBar pbActionProgress;
        private System.Windows.Forms.Label label10;
        private System.Windows.Forms.Label lblStatus;
        private System.Windows.Forms.ProgressBar pbConversionProgress;
        private CristiPotlog.Controls.WizardPage pgFinish;
        private System.Windows.Forms.Label label6;
        private System.Windows.Forms.PictureBox pictureBox2;
        private System.Windows.Forms.TextBox txtError;
    }
}
