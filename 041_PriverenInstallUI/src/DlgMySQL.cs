using System;
using System.IO;

using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public class DlgMySQL : Dlg_Template
	{
		private IPLabel label_Explanation;
		private IPTextBox textBox_DBName;
		private IPLabel label_DBName;
		private IPLabel label_DBFolder;
		private IPLabel label_MySQLCredentials;
		private IPLabel label_AdminNamePass;
		private IPTextBox textBox_DBFolder;
		private IPTextBox textBox_AdminName;
		private IPTextBox textBox_AdminPass;
		private IPLabel labelUserNamePass;
		private IPTextBox textBox_UserName;
		private IPTextBox textBox_UserPass;
		private System.Windows.Forms.Button button_Browse;
		private System.Windows.Forms.PictureBox pictureBox1;
		public string m_strExplanation;
		public string m_strDBNameCaption;
		public string m_strDBFolderCaption;
		public string m_strDBFolderButtonCaption;
		public string m_strMYSQLSectionCaption;
		public string m_strMYSQLAdminCaption;
		public string m_strMYSQLUserCaption;
        public string m_strDBName;
		public string m_strDBFolder;
		public string m_strMYSQLAdminUser;
		public string m_strMYSQLAdminPass;
		public string m_strMYSQLUser;
		public string m_strMYSQLPass;
		public bool m_bHideEdit1;

		private System.ComponentModel.IContainer components;
		
		public DlgMySQL()
		{
			InitializeComponent();
			m_strExplanation = "";
			m_strDBNameCaption = "";
			m_strDBFolderCaption = "";
			m_strDBFolderButtonCaption = "";
			m_strMYSQLSectionCaption = "";
			m_strMYSQLAdminCaption = "";
			m_strMYSQLUserCaption = "";
			m_strDBName = "";
			m_strDBFolder = "";
			m_strMYSQLAdminUser = "";
			m_strMYSQLAdminPass = "";
			m_strMYSQLUser = "";
			m_strMYSQLPass = "";
			m_bHideEdit1 = false;
		}

		public int InitDialogInstance() 
		{
			int nReturn = 0;

			InitTemplateDialogInstance();

			label_Explanation.Text = m_strExplanation;
			label_DBName.Text = m_strDBNameCaption;
			label_DBFolder.Text = m_strDBFolderCaption;
			button_Browse.Text = m_strDBFolderButtonCaption;
			label_MySQLCredentials.Text = m_strMYSQLSectionCaption;
			label_AdminNamePass.Text = m_strMYSQLAdminCaption;
			labelUserNamePass.Text = m_strMYSQLUserCaption;
            
			textBox_DBName.Text = m_strDBName;
			textBox_DBFolder.Text = m_strDBFolder;
			textBox_AdminName.Text = m_strMYSQLAdminUser;
			textBox_AdminPass.Text = m_strMYSQLAdminPass;
			textBox_UserName.Text = m_strMYSQLUser;
			textBox_UserPass.Text = m_strMYSQLPass;

			if (m_bHideEdit1) 
			{
				this.label_DBName.Visible = false;
				this.textBox_DBName.Visible = false;
			}

			return nReturn;
		}

		private void button_Browse_Click(object sender, System.EventArgs e)
		{
			try
			{
				FolderBrowserDialog fb = new FolderBrowserDialog();
				fb.ShowNewFolderButton = false;

				if(textBox_DBFolder.Text.Length > 0)
					fb.SelectedPath = Path.GetFullPath(textBox_DBFolder.Text);

				if(fb.ShowDialog() != DialogResult.OK)
					return;
				textBox_DBFolder.Text = fb.SelectedPath;
			}
			catch(Exception exc)
			{
				MessageBox.Show("An error occurred while attempting to show browse dialog:\n" + exc.ToString(), "Installation Error", MessageBoxButtons.OK);
			}
		}

		private void DlgMySQL_FormClosing(object sender, FormClosingEventArgs e)
		{
			m_strDBName = textBox_DBName.Text;
			m_strDBFolder = textBox_DBFolder.Text;
			m_strMYSQLAdminUser = textBox_AdminName.Text;
			m_strMYSQLAdminPass = textBox_AdminPass.Text;
			m_strMYSQLUser = textBox_UserName.Text;
			m_strMYSQLPass = textBox_UserPass.Text;
		}

	    #region Code from the Auto generated file: Do not edit.

	    /// <summary>
	    /// Clean up any resources being used.
	    /// </summary>
	    protected override void Dispose( bool disposing )
	    {
		    if( disposing )
		    {
			    if (components != null) 
			    {
				    components.Dispose();
			    }
		    }
		    base.Dispose( disposing );
	    }

	    #region Windows Form Designer generated code
	    private void InitializeComponent()
	    {
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.textBox_DBName = new Priveren.InstallUI.IPTextBox();
            this.label_DBName = new Priveren.InstallUI.IPLabel();
            this.label_DBFolder = new Priveren.InstallUI.IPLabel();
            this.label_MySQLCredentials = new Priveren.InstallUI.IPLabel();
            this.label_AdminNamePass = new Priveren.InstallUI.IPLabel();
            this.textBox_DBFolder = new Priveren.InstallUI.IPTextBox();
            this.textBox_AdminName = new Priveren.InstallUI.IPTextBox();
            this.textBox_AdminPass = new Priveren.InstallUI.IPTextBox();
            this.labelUserNamePass = new Priveren.InstallUI.IPLabel();
            this.textBox_UserName = new Priveren.InstallUI.IPTextBox();
            this.textBox_UserPass = new Priveren.InstallUI.IPTextBox();
            this.button_Browse = new System.Windows.Forms.Button();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font13 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(228, 119);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(507, 36);
            this.label_Explanation.TabIndex = 29;
            this.label_Explanation.Text = "label1";
            // 
            // textBox_DBName
            // 
            this.textBox_DBName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_DBName.Location = new System.Drawing.Point(228, 199);
            this.textBox_DBName.Name = "textBox_DBName";
            this.textBox_DBName.Size = new System.Drawing.Size(510, 21);
            this.textBox_DBName.TabIndex = 30;
            // 
            // label_DBName
            // 
            this.label_DBName.CSSClass = "font13 colormain bold";
            this.label_DBName.Location = new System.Drawing.Point(228, 173);
            this.label_DBName.Name = "label_DBName";
            this.label_DBName.Size = new System.Drawing.Size(510, 23);
            this.label_DBName.TabIndex = 31;
            this.label_DBName.Text = "label1";
            // 
            // label_DBFolder
            // 
            this.label_DBFolder.CSSClass = "font13 colormain bold";
            this.label_DBFolder.Location = new System.Drawing.Point(269, 245);
            this.label_DBFolder.Name = "label_DBFolder";
            this.label_DBFolder.Size = new System.Drawing.Size(463, 23);
            this.label_DBFolder.TabIndex = 32;
            this.label_DBFolder.Text = "label2";
            // 
            // label_MySQLCredentials
            // 
            this.label_MySQLCredentials.CSSClass = "font16 colormain";
            this.label_MySQLCredentials.Location = new System.Drawing.Point(228, 320);
            this.label_MySQLCredentials.Name = "label_MySQLCredentials";
            this.label_MySQLCredentials.Size = new System.Drawing.Size(507, 25);
            this.label_MySQLCredentials.TabIndex = 33;
            this.label_MySQLCredentials.Text = "label3";
            // 
            // label_AdminNamePass
            // 
            this.label_AdminNamePass.CSSClass = "font13 colormain bold";
            this.label_AdminNamePass.Location = new System.Drawing.Point(228, 356);
            this.label_AdminNamePass.Name = "label_AdminNamePass";
            this.label_AdminNamePass.Size = new System.Drawing.Size(507, 23);
            this.label_AdminNamePass.TabIndex = 34;
            this.label_AdminNamePass.Text = "label4";
            // 
            // textBox_DBFolder
            // 
            this.textBox_DBFolder.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_DBFolder.Location = new System.Drawing.Point(228, 271);
            this.textBox_DBFolder.Name = "textBox_DBFolder";
            this.textBox_DBFolder.Size = new System.Drawing.Size(405, 21);
            this.textBox_DBFolder.TabIndex = 35;
            // 
            // textBox_AdminName
            // 
            this.textBox_AdminName.Enabled = false;
            this.textBox_AdminName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_AdminName.Location = new System.Drawing.Point(228, 382);
            this.textBox_AdminName.Name = "textBox_AdminName";
            this.textBox_AdminName.Size = new System.Drawing.Size(250, 21);
            this.textBox_AdminName.TabIndex = 36;
            // 
            // textBox_AdminPass
            // 
            this.textBox_AdminPass.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_AdminPass.Location = new System.Drawing.Point(487, 382);
            this.textBox_AdminPass.Name = "textBox_AdminPass";
            this.textBox_AdminPass.Size = new System.Drawing.Size(251, 21);
            this.textBox_AdminPass.TabIndex = 37;
            this.textBox_AdminPass.UseSystemPasswordChar = true;
            // 
            // labelUserNamePass
            // 
            this.labelUserNamePass.CSSClass = "font13 colormain bold";
            this.labelUserNamePass.Location = new System.Drawing.Point(228, 429);
            this.labelUserNamePass.Name = "labelUserNamePass";
            this.labelUserNamePass.Size = new System.Drawing.Size(507, 23);
            this.labelUserNamePass.TabIndex = 38;
            this.labelUserNamePass.Text = "label5";
            // 
            // textBox_UserName
            // 
            this.textBox_UserName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_UserName.Location = new System.Drawing.Point(228, 455);
            this.textBox_UserName.Name = "textBox_UserName";
            this.textBox_UserName.Size = new System.Drawing.Size(250, 21);
            this.textBox_UserName.TabIndex = 39;
            // 
            // textBox_UserPass
            // 
            this.textBox_UserPass.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_UserPass.Location = new System.Drawing.Point(487, 455);
            this.textBox_UserPass.Name = "textBox_UserPass";
            this.textBox_UserPass.Size = new System.Drawing.Size(251, 21);
            this.textBox_UserPass.TabIndex = 40;
            this.textBox_UserPass.UseSystemPasswordChar = true;
            // 
            // button_Browse
            // 
            this.button_Browse.BackColor = System.Drawing.Color.White;
            this.button_Browse.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Browse.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Browse.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Browse.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Browse.Location = new System.Drawing.Point(638, 269);
            this.button_Browse.Name = "button_Browse";
            this.button_Browse.Size = new System.Drawing.Size(100, 25);
            this.button_Browse.TabIndex = 41;
            this.button_Browse.Text = "button1";
            this.button_Browse.UseVisualStyleBackColor = false;
            this.button_Browse.Click += new System.EventHandler(this.button_Browse_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::Priveren.InstallUI.Properties.Resources.I_Folder_32;
            this.pictureBox1.Location = new System.Drawing.Point(228, 236);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(32, 32);
            this.pictureBox1.TabIndex = 42;
            this.pictureBox1.TabStop = false;
            // 
            // DlgMySQL
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.button_Browse);
            this.Controls.Add(this.textBox_UserPass);
            this.Controls.Add(this.textBox_UserName);
            this.Controls.Add(this.labelUserNamePass);
            this.Controls.Add(this.textBox_AdminPass);
            this.Controls.Add(this.textBox_AdminName);
            this.Controls.Add(this.textBox_DBFolder);
            this.Controls.Add(this.label_AdminNamePass);
            this.Controls.Add(this.label_MySQLCredentials);
            this.Controls.Add(this.label_DBFolder);
            this.Controls.Add(this.label_DBName);
            this.Controls.Add(this.textBox_DBName);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgMySQL";
            this.Text = "DlgMySQL";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgMySQL_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.textBox_DBName, 0);
            this.Controls.SetChildIndex(this.label_DBName, 0);
            this.Controls.SetChildIndex(this.label_DBFolder, 0);
            this.Controls.SetChildIndex(this.label_MySQLCredentials, 0);
            this.Controls.SetChildIndex(this.label_AdminNamePass, 0);
            this.Controls.SetChildIndex(this.textBox_DBFolder, 0);
            this.Controls.SetChildIndex(this.textBox_AdminName, 0);
            this.Controls.SetChildIndex(this.textBox_AdminPass, 0);
            this.Controls.SetChildIndex(this.labelUserNamePass, 0);
            this.Controls.SetChildIndex(this.textBox_UserName, 0);
            this.Controls.SetChildIndex(this.textBox_UserPass, 0);
            this.Controls.SetChildIndex(this.button_Browse, 0);
            this.Controls.SetChildIndex(this.pictureBox1, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

	    }
	    #endregion

	    #endregion
	}
}
