using System.Windows.Forms;

namespace CheckDatabase
{
	partial class CheckDatabaseWizard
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CheckDatabaseWizard));
            this.pgWelcome = new CristiPotlog.Controls.WizardPage();
            this.lblIntro = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.pgCheck = new CristiPotlog.Controls.WizardPage();
            this.btnRecheck = new System.Windows.Forms.Button();
            this.lblChecking = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.pgFinal = new CristiPotlog.Controls.WizardPage();
            this.lblErrors = new System.Windows.Forms.Label();
            this.txtErrors = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.pictureBox2 = new System.Windows.Forms.PictureBox();
            this.pgIssues = new CristiPotlog.Controls.WizardPage();
            this.lblIssueCount = new System.Windows.Forms.Label();
            this.btnAutoFix = new System.Windows.Forms.Button();
            this.dataGridView1 = new System.Windows.Forms.DataGridView();
            this.columnTableName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnColumnName = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnRecordId = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnMaxLength = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnDataLength = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.columnViewBtn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.wizard1 = new CristiPotlog.Controls.Wizard();
            this.bindingSource1 = new System.Windows.Forms.BindingSource(this.components);
            this.btnExport = new System.Windows.Forms.Button();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.pgWelcome.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.pgCheck.SuspendLayout();
            this.pgFinal.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).BeginInit();
            this.pgIssues.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            this.wizard1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource1)).BeginInit();
            this.SuspendLayout();
            // 
            // pgWelcome
            // 
            this.pgWelcome.Controls.Add(this.lblIntro);
            this.pgWelcome.Controls.Add(this.label1);
            this.pgWelcome.Controls.Add(this.pictureBox1);
            this.pgWelcome.Location = new System.Drawing.Point(0, 0);
            this.pgWelcome.Name = "pgWelcome";
            this.pgWelcome.Size = new System.Drawing.Size(522, 305);
            this.pgWelcome.Style = CristiPotlog.Controls.WizardPageStyle.Welcome;
            this.pgWelcome.TabIndex = 10;
            this.pgWelcome.Title = "Welcome to the ValvoVex Transfer Database Check Utility";
            // 
            // lblIntro
            // 
            this.lblIntro.BackColor = System.Drawing.Color.Transparent;
            this.lblIntro.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblIntro.Location = new System.Drawing.Point(174, 99);
            this.lblIntro.Name = "lblIntro";
            this.lblIntro.Size = new System.Drawing.Size(336, 196);
            this.lblIntro.TabIndex = 6;
            this.lblIntro.Text = resources.GetString("lblIntro.Text");
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.Location = new System.Drawing.Point(12, 70);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(111, 39);
            this.label1.TabIndex = 3;
            this.label1.Text = "ValvoVex Transfer\r\nDatabase Check\r\nUtility";
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::CheckDatabase.Properties.Resources.db;
            this.pictureBox1.Location = new System.Drawing.Point(12, 12);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(56, 55);
            this.pictureBox1.TabIndex = 1;
            this.pictureBox1.TabStop = false;
            // 
            // pgCheck
            // 
            this.pgCheck.Controls.Add(this.btnRecheck);
            this.pgCheck.Controls.Add(this.lblChecking);
            this.pgCheck.Controls.Add(this.label2);
            this.pgCheck.Controls.Add(this.progressBar1);
            this.pgCheck.Description = "Please wait while the utility checks your database.";
            this.pgCheck.Location = new System.Drawing.Point(0, 0);
            this.pgCheck.Name = "pgCheck";
            this.pgCheck.Size = new System.Drawing.Size(428, 208);
            this.pgCheck.TabIndex = 11;
            this.pgCheck.Title = "Checking Database";
            // 
            // btnRecheck
            // 
            this.btnRecheck.Enabled = false;
            this.btnRecheck.Location = new System.Drawing.Point(435, 133);
            this.btnRecheck.Name = "btnRecheck";
            this.btnRecheck.Size = new System.Drawing.Size(75, 23);
            this.btnRecheck.TabIndex = 3;
            this.btnRecheck.Text = "Recheck";
            this.btnRecheck.UseVisualStyleBackColor = true;
            this.btnRecheck.Click += new System.EventHandler(this.btnRecheck_Click);
            // 
            // lblChecking
            // 
            this.lblChecking.AutoSize = true;
            this.lblChecking.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblChecking.Location = new System.Drawing.Point(12, 133);
            this.lblChecking.Name = "lblChecking";
            this.lblChecking.Size = new System.Drawing.Size(147, 13);
            this.lblChecking.TabIndex = 2;
            this.lblChecking.Text = "Checking TABLE.COLUMN...";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(12, 88);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(48, 13);
            this.label2.TabIndex = 1;
            this.label2.Text = "Progress";
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(12, 104);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(498, 23);
            this.progressBar1.TabIndex = 0;
            // 
            // pgFinal
            // 
            this.pgFinal.Controls.Add(this.lblErrors);
            this.pgFinal.Controls.Add(this.txtErrors);
            this.pgFinal.Controls.Add(this.label4);
            this.pgFinal.Controls.Add(this.pictureBox2);
            this.pgFinal.Description = "Results decription";
            this.pgFinal.Location = new System.Drawing.Point(0, 0);
            this.pgFinal.Name = "pgFinal";
            this.pgFinal.Size = new System.Drawing.Size(522, 305);
            this.pgFinal.Style = CristiPotlog.Controls.WizardPageStyle.Finish;
            this.pgFinal.TabIndex = 12;
            this.pgFinal.Title = "Results title";
            // 
            // lblErrors
            // 
            this.lblErrors.AutoSize = true;
            this.lblErrors.BackColor = System.Drawing.Color.Transparent;
            this.lblErrors.Location = new System.Drawing.Point(171, 121);
            this.lblErrors.Name = "lblErrors";
            this.lblErrors.Size = new System.Drawing.Size(86, 13);
            this.lblErrors.TabIndex = 6;
            this.lblErrors.Text = "Error information:";
            // 
            // txtErrors
            // 
            this.txtErrors.Location = new System.Drawing.Point(174, 137);
            this.txtErrors.Multiline = true;
            this.txtErrors.Name = "txtErrors";
            this.txtErrors.ReadOnly = true;
            this.txtErrors.Size = new System.Drawing.Size(336, 155);
            this.txtErrors.TabIndex = 5;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.BackColor = System.Drawing.Color.Transparent;
            this.label4.Font = new System.Drawing.Font("Verdana", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label4.Location = new System.Drawing.Point(12, 70);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(111, 39);
            this.label4.TabIndex = 4;
            this.label4.Text = "ValvoVex Transfer\r\nDatabase Check\r\nUtility";
            // 
            // pictureBox2
            // 
            this.pictureBox2.Image = global::CheckDatabase.Properties.Resources.db;
            this.pictureBox2.Location = new System.Drawing.Point(12, 12);
            this.pictureBox2.Name = "pictureBox2";
            this.pictureBox2.Size = new System.Drawing.Size(56, 55);
            this.pictureBox2.TabIndex = 2;
            this.pictureBox2.TabStop = false;
            // 
            // pgIssues
            // 
            this.pgIssues.Controls.Add(this.btnExport);
            this.pgIssues.Controls.Add(this.lblIssueCount);
            this.pgIssues.Controls.Add(this.btnAutoFix);
            this.pgIssues.Controls.Add(this.dataGridView1);
            this.pgIssues.Description = "One or more issues were found, which are listed below.";
            this.pgIssues.Location = new System.Drawing.Point(0, 0);
            this.pgIssues.Name = "pgIssues";
            this.pgIssues.Size = new System.Drawing.Size(428, 208);
            this.pgIssues.TabIndex = 13;
            this.pgIssues.Title = "Database Issues Found";
            // 
            // lblIssueCount
            // 
            this.lblIssueCount.AutoSize = true;
            this.lblIssueCount.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblIssueCount.Location = new System.Drawing.Point(9, 276);
            this.lblIssueCount.Name = "lblIssueCount";
            this.lblIssueCount.Size = new System.Drawing.Size(92, 13);
            this.lblIssueCount.TabIndex = 9;
            this.lblIssueCount.Text = "Found {0} issue(s)";
            // 
            // btnAutoFix
            // 
            this.btnAutoFix.Location = new System.Drawing.Point(361, 279);
            this.btnAutoFix.Name = "btnAutoFix";
            this.btnAutoFix.Size = new System.Drawing.Size(149, 23);
            this.btnAutoFix.TabIndex = 8;
            this.btnAutoFix.Text = "Automatically Fix All Issues";
            this.btnAutoFix.UseVisualStyleBackColor = true;
            this.btnAutoFix.Click += new System.EventHandler(this.btnAutoFix_Click);
            // 
            // dataGridView1
            // 
            this.dataGridView1.AllowUserToAddRows = false;
            this.dataGridView1.AllowUserToDeleteRows = false;
            this.dataGridView1.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dataGridView1.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.dataGridView1.CausesValidation = false;
            this.dataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.columnTableName,
            this.columnColumnName,
            this.columnRecordId,
            this.columnMaxLength,
            this.columnDataLength,
            this.columnViewBtn});
            this.dataGridView1.Location = new System.Drawing.Point(12, 70);
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.ReadOnly = true;
            this.dataGridView1.RowHeadersVisible = false;
            this.dataGridView1.Size = new System.Drawing.Size(498, 203);
            this.dataGridView1.TabIndex = 7;
            this.dataGridView1.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView1_CellContentClick);
            // 
            // columnTableName
            // 
            this.columnTableName.DataPropertyName = "TableName";
            this.columnTableName.HeaderText = "Table";
            this.columnTableName.Name = "columnTableName";
            this.columnTableName.ReadOnly = true;
            // 
            // columnColumnName
            // 
            this.columnColumnName.DataPropertyName = "ColumnName";
            this.columnColumnName.HeaderText = "Column";
            this.columnColumnName.Name = "columnColumnName";
            this.columnColumnName.ReadOnly = true;
            // 
            // columnRecordId
            // 
            this.columnRecordId.DataPropertyName = "RecordID";
            this.columnRecordId.HeaderText = "Record ID";
            this.columnRecordId.Name = "columnRecordId";
            this.columnRecordId.ReadOnly = true;
            // 
            // columnMaxLength
            // 
            this.columnMaxLength.DataPropertyName = "MaxLength";
            this.columnMaxLength.HeaderText = "Max Length";
            this.columnMaxLength.Name = "columnMaxLength";
            this.columnMaxLength.ReadOnly = true;
            // 
            // columnDataLength
            // 
            this.columnDataLength.DataPropertyName = "DataLength";
            this.columnDataLength.HeaderText = "Data Length";
            this.columnDataLength.Name = "columnDataLength";
            this.columnDataLength.ReadOnly = true;
            // 
            // columnViewBtn
            // 
            this.columnViewBtn.HeaderText = "Action";
            this.columnViewBtn.Name = "columnViewBtn";
            this.columnViewBtn.ReadOnly = true;
            this.columnViewBtn.Text = "View Record";
            this.columnViewBtn.UseColumnTextForButtonValue = true;
            // 
            // wizard1
            // 
            this.wizard1.Controls.Add(this.pgWelcome);
            this.wizard1.Controls.Add(this.pgFinal);
            this.wizard1.Controls.Add(this.pgIssues);
            this.wizard1.Controls.Add(this.pgCheck);
            this.wizard1.HeaderImage = global::CheckDatabase.Properties.Resources.db;
            this.wizard1.Location = new System.Drawing.Point(0, 0);
            this.wizard1.Name = "wizard1";
            this.wizard1.Pages.AddRange(new CristiPotlog.Controls.WizardPage[] {
            this.pgWelcome,
            this.pgCheck,
            this.pgIssues,
            this.pgFinal});
            this.wizard1.Size = new System.Drawing.Size(522, 353);
            this.wizard1.TabIndex = 0;
            this.wizard1.BeforeSwitchPages += new CristiPotlog.Controls.Wizard.BeforeSwitchPagesEventHandler(this.wizard1_BeforeSwitchPages);
            this.wizard1.AfterSwitchPages += new CristiPotlog.Controls.Wizard.AfterSwitchPagesEventHandler(this.wizard1_AfterSwitchPages);
            // 
            // btnExport
            // 
            this.btnExport.Location = new System.Drawing.Point(280, 279);
            this.btnExport.Name = "btnExport";
            this.btnExport.Size = new System.Drawing.Size(75, 23);
            this.btnExport.TabIndex = 10;
            this.btnExport.Text = "Export";
            this.btnExport.UseVisualStyleBackColor = true;
            this.btnExport.Click += new System.EventHandler(this.btnExport_Click);
            // 
            // CheckDatabaseWizard
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(522, 353);
            this.Controls.Add(this.wizard1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CheckDatabaseWizard";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ValvoVex Transfer Database Check Utility";
            this.pgWelcome.ResumeLayout(false);
            this.pgWelcome.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.pgCheck.ResumeLayout(false);
            this.pgCheck.PerformLayout();
            this.pgFinal.ResumeLayout(false);
            this.pgFinal.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox2)).EndInit();
            this.pgIssues.ResumeLayout(false);
            this.pgIssues.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            this.wizard1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.bindingSource1)).EndInit();
            this.ResumeLayout(false);

		}

		#endregion

		private CristiPotlog.Controls.WizardPage pgWelcome;
		private Label lblIntro;
		private Label label1;
		private PictureBox pictureBox1;
		private CristiPotlog.Controls.WizardPage pgCheck;
		private Button btnRecheck;
		private Label lblChecking;
		private Label label2;
		private ProgressBar progressBar1;
		private CristiPotlog.Controls.WizardPage pgFinal;
		private Label label4;
		private PictureBox pictureBox2;
		private CristiPotlog.Controls.WizardPage pgIssues;
		private DataGridView dataGridView1;
		private CristiPotlog.Controls.Wizard wizard1;
		private Button btnAutoFix;
		private DataGridViewTextBoxColumn columnTableName;
		private DataGridViewTextBoxColumn columnColumnName;
		private DataGridViewTextBoxColumn columnRecordId;
		private DataGridViewTextBoxColumn columnMaxLength;
		private DataGridViewTextBoxColumn columnDataLength;
		private DataGridViewButtonColumn columnViewBtn;
		private BindingSource bindingSource1;
		private Label lblIssueCount;
		private TextBox txtErrors;
		private Label lblErrors;
		private Button btnExport;
		private SaveFileDialog saveFileDialog1;
	}
}
