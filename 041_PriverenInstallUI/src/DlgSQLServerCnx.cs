/*
 * Collects a SQL Server name and a choice between Windows authentication and a SQL login with
 * password, for an installer wizard page. The caller fills the public m_ fields, calls
 * InitDialogInstance after construction and before showing, and reads the same fields back after
 * the form closes. The FormClosing handler copies the text boxes and the check box into those
 * fields. The allowed-modes setting decides whether the user can change the check box and whether
 * the login boxes are enabled.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Security;
using System.Security.Cryptography;

namespace Priveren.InstallUI
{
	/// <summary>
	/// Summary description for DlgSQLServerCnx.
	/// </summary>
	public class DlgSQLServerCnx : Dlg_Template
	{
		//Enumerations
		public enum AllowedAuthModes
		{
			WindowsOnly = 0,
			SQLOnly = 1,
			WindowsAndSQL = 2
		}

		//Public instance variables:
		public string m_strExplanation;
		public string m_strTextbox1Caption;
		public string m_strTextbox2Caption;
		public string m_strTextbox3Caption;
		public string m_strCheckbox1Caption;
		public string m_strGroupbox1Caption;
		/// <summary>
		/// InitDialogInstance applies this after m_bUseWinAuth, so WindowsOnly or SQLOnly overrides
		/// whatever m_bUseWinAuth the caller set. The constructor defaults it to WindowsAndSQL,
		/// which leaves both choices open.
		/// </summary>
		public AllowedAuthModes m_eAllowedAuthModes;
		public string m_strSQLServer;
		/// <summary>
		/// The constructor does not set this, so it starts false (SQL login) unless the caller sets
		/// it. The check box click handler and the closing handler also write it.
		/// </summary>
		public bool m_bUseWinAuth;
		public string m_strSQLLoginName;
		public string m_strPassword;
		private System.ComponentModel.IContainer components;
		private IPLabel label_Explanation;
		private IPLabel label_SQLServerName;
		private IPTextBox textBox_SQLServer;
		private IPCheckBox checkBox_UseWinAuth;
		private System.Windows.Forms.GroupBox groupBox_SQLServerLogin;
		private IPTextBox textBox_Password;
		private IPTextBox textBox_LoginName;
		private IPLabel label_Password;
		private IPLabel label_LoginName;


		public DlgSQLServerCnx()
		{
			InitializeComponent();
			m_strExplanation = "";
			m_strTextbox1Caption = "";
			m_strTextbox2Caption = "";
			m_strTextbox3Caption = "";
			m_strCheckbox1Caption = "";
			m_strGroupbox1Caption = "";
			m_eAllowedAuthModes = AllowedAuthModes.WindowsAndSQL;
			m_strSQLServer = "";
			m_strSQLLoginName = "";
			m_strPassword = "";
		}
		
		/// <summary>
		/// Initialize the instance of the class. This method must be called after the
		/// constructor is called, but before the dialog is shown.
		/// </summary>
		public Int32 InitDialogInstance()
		{

			Int32 iReturn = 0;

			InitTemplateDialogInstance();

			// Set the explanation labels:
			label_Explanation.Text = m_strExplanation;

			// Each caption replaces the designer text only when it is non-empty, so an empty
			// string keeps the default, for example "Use Windows authentication" on the check box.
			if(m_strTextbox1Caption.Length > 0)
			{
				label_SQLServerName.Text = m_strTextbox1Caption;
			}

			if(m_strCheckbox1Caption.Length > 0)
			{
				checkBox_UseWinAuth.Text = m_strCheckbox1Caption;
			}

			if(m_strGroupbox1Caption.Length > 0)
			{
				groupBox_SQLServerLogin.Text = m_strGroupbox1Caption;
			}

			if(m_strTextbox2Caption.Length > 0)
			{
				label_LoginName.Text = m_strTextbox2Caption;
			}

			if(m_strTextbox3Caption.Length > 0)
			{
				label_Password.Text = m_strTextbox3Caption;
			}			

			textBox_SQLServer.Text = m_strSQLServer;
			textBox_LoginName.Text = m_strSQLLoginName;
			textBox_Password.Text = m_strPassword;

			// With Windows auth selected, the preset login and password are wiped from the boxes
			// and the boxes are locked. Because the closing handler reads the boxes, the caller
			// gets m_strSQLLoginName and m_strPassword back empty in this case.
			if(m_bUseWinAuth)
			{
				checkBox_UseWinAuth.Checked = true;
				textBox_LoginName.Text = "";
				textBox_LoginName.Enabled = false;
				textBox_Password.Text = "";
				textBox_Password.Enabled = false;
			}
			else
			{
				checkBox_UseWinAuth.Checked = false;
			}

			// WindowsOnly forces Windows auth whatever m_bUseWinAuth says, and disables the check
			// box so the user cannot switch to a SQL login.
			if(m_eAllowedAuthModes == AllowedAuthModes.WindowsOnly)
			{
				m_bUseWinAuth = true;
				checkBox_UseWinAuth.Checked = true;
				checkBox_UseWinAuth.Enabled = false;
				textBox_LoginName.Text = "";
				textBox_LoginName.Enabled = false;
				textBox_Password.Text = "";
				textBox_Password.Enabled = false;
			}


			// SQLOnly hides the check box and re-enables the login boxes. Text cleared by the
			// m_bUseWinAuth branch above is not restored, so a caller who passed m_bUseWinAuth
			// true gets empty login and password boxes here.
			if(m_eAllowedAuthModes == AllowedAuthModes.SQLOnly)
			{
				m_bUseWinAuth = false;
				checkBox_UseWinAuth.Checked = false;
				checkBox_UseWinAuth.Visible = false;
				textBox_LoginName.Enabled = true;
				textBox_Password.Enabled = true;
			}


			// Always 0; no step above reports a failure.
			return iReturn;
		}


		/// <summary>
		/// Runs on every close and overwrites all four result fields from the controls, so
		/// m_bUseWinAuth ends up matching the check box whatever the click handler set earlier.
		/// </summary>
		private void DlgSQLServerCnx_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			//Save the user entries:
			m_strSQLServer = textBox_SQLServer.Text;
			m_bUseWinAuth = checkBox_UseWinAuth.Checked;
			m_strSQLLoginName = textBox_LoginName.Text;
			m_strPassword = textBox_Password.Text;

		}

		/// <summary>
		/// The Focus calls run password, then login, then server, so the last match wins and the
		/// first empty box in screen order gets the cursor. For example, a filled server with empty
		/// login and password puts the cursor in the login box. Disabled boxes cannot take focus,
		/// so under Windows auth only an empty server box moves the cursor.
		/// </summary>
		private void DlgSQLServerCnx_Shown(object sender, System.EventArgs e)
		{
			if(textBox_Password.Text.Length == 0)
			{
				textBox_Password.Focus();
			}

			if(textBox_LoginName.Text.Length == 0)
			{
				textBox_LoginName.Focus();
			}

			if(textBox_SQLServer.Text.Length == 0)
			{
				textBox_SQLServer.Focus();
			}

		}

		/// <summary>
		/// Checking wipes and locks the login boxes; unchecking only unlocks them, so the cleared
		/// text stays empty for the user to type again.
		/// </summary>
		private void checkBox_UseWinAuth_Click(object sender, System.EventArgs e)
		{
			if(checkBox_UseWinAuth.Checked)
			{
				m_bUseWinAuth = true;
				textBox_LoginName.Text = "";
				textBox_LoginName.Enabled = false;
				textBox_Password.Text = "";
				textBox_Password.Enabled = false;
			}
			else
			{
				m_bUseWinAuth = false;
				textBox_LoginName.Enabled = true;
				textBox_Password.Enabled = true;
			}
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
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
			this.label_SQLServerName = new Priveren.InstallUI.IPLabel();
			this.textBox_SQLServer = new Priveren.InstallUI.IPTextBox();
			this.checkBox_UseWinAuth = new Priveren.InstallUI.IPCheckBox();
			this.groupBox_SQLServerLogin = new System.Windows.Forms.GroupBox();
			this.label_Password = new Priveren.InstallUI.IPLabel();
			this.label_LoginName = new Priveren.InstallUI.IPLabel();
			this.textBox_Password = new Priveren.InstallUI.IPTextBox();
			this.textBox_LoginName = new Priveren.InstallUI.IPTextBox();
			this.groupBox_SQLServerLogin.SuspendLayout();
			this.SuspendLayout();
			// 
			// linkLabel_Cancel
			// 
			this.linkLabel_Cancel.TabIndex = 5;
			// 
			// button_Back
			// 
			this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
			this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Back.TabIndex = 6;
			// 
			// button_Next
			// 
			this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
			this.button_Next.FlatAppearance.BorderSize = 0;
			this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			this.button_Next.TabIndex = 0;
			// 
			// TitleClose
			// 
			this.TitleClose.FlatAppearance.BorderSize = 0;
			// 
			// label_Explanation
			// 
			this.label_Explanation.AllowWebBrowserDrop = false;
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.CSSDivClass = "";
			this.label_Explanation.Location = new System.Drawing.Point(225, 110);
			this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.ScriptErrorsSuppressed = true;
			this.label_Explanation.ScrollBarsEnabled = false;
			this.label_Explanation.Size = new System.Drawing.Size(513, 110);
			this.label_Explanation.TabIndex = 28;
			this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_SQLServerName
			// 
			this.label_SQLServerName.AllowWebBrowserDrop = false;
			this.label_SQLServerName.CSSClass = "font12 colormain";
			this.label_SQLServerName.CSSDivClass = "";
			this.label_SQLServerName.Location = new System.Drawing.Point(225, 233);
			this.label_SQLServerName.Margin = new System.Windows.Forms.Padding(0);
			this.label_SQLServerName.Name = "label_SQLServerName";
			this.label_SQLServerName.ScriptErrorsSuppressed = true;
			this.label_SQLServerName.ScrollBarsEnabled = false;
			this.label_SQLServerName.Size = new System.Drawing.Size(360, 15);
			this.label_SQLServerName.TabIndex = 29;
			this.label_SQLServerName.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// textBox_SQLServer
			// 
			this.textBox_SQLServer.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_SQLServer.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_SQLServer.IPUseCustom = false;
			this.textBox_SQLServer.Location = new System.Drawing.Point(225, 250);
			this.textBox_SQLServer.MaxLength = 1024;
			this.textBox_SQLServer.Name = "textBox_SQLServer";
			this.textBox_SQLServer.Size = new System.Drawing.Size(360, 21);
			this.textBox_SQLServer.TabIndex = 1;
			// 
			// checkBox_UseWinAuth
			// 
			this.checkBox_UseWinAuth.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_UseWinAuth.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_UseWinAuth.IPUseCustom = false;
			this.checkBox_UseWinAuth.Location = new System.Drawing.Point(275, 286);
			this.checkBox_UseWinAuth.Name = "checkBox_UseWinAuth";
			this.checkBox_UseWinAuth.Size = new System.Drawing.Size(370, 20);
			this.checkBox_UseWinAuth.TabIndex = 2;
			this.checkBox_UseWinAuth.Text = "Use Windows authentication";
			this.checkBox_UseWinAuth.UseVisualStyleBackColor = true;
			this.checkBox_UseWinAuth.Click += new System.EventHandler(this.checkBox_UseWinAuth_Click);
			// 
			// groupBox_SQLServerLogin
			// 
			this.groupBox_SQLServerLogin.Controls.Add(this.label_Password);
			this.groupBox_SQLServerLogin.Controls.Add(this.label_LoginName);
			this.groupBox_SQLServerLogin.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.groupBox_SQLServerLogin.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.groupBox_SQLServerLogin.Location = new System.Drawing.Point(225, 323);
			this.groupBox_SQLServerLogin.Name = "groupBox_SQLServerLogin";
			this.groupBox_SQLServerLogin.Size = new System.Drawing.Size(425, 155);
			this.groupBox_SQLServerLogin.TabIndex = 30;
			this.groupBox_SQLServerLogin.TabStop = false;
			this.groupBox_SQLServerLogin.Text = "SQL Server Login";
			// 
			// label_Password
			// 
			this.label_Password.AllowWebBrowserDrop = false;
			this.label_Password.CSSClass = "font12 colormain";
			this.label_Password.CSSDivClass = "";
			this.label_Password.Location = new System.Drawing.Point(49, 92);
			this.label_Password.Margin = new System.Windows.Forms.Padding(0);
			this.label_Password.Name = "label_Password";
			this.label_Password.ScriptErrorsSuppressed = true;
			this.label_Password.ScrollBarsEnabled = false;
			this.label_Password.Size = new System.Drawing.Size(310, 17);
			this.label_Password.TabIndex = 4;
			this.label_Password.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// label_LoginName
			// 
			this.label_LoginName.AllowWebBrowserDrop = false;
			this.label_LoginName.CSSClass = "font12 colormain";
			this.label_LoginName.CSSDivClass = "";
			this.label_LoginName.Location = new System.Drawing.Point(49, 32);
			this.label_LoginName.Margin = new System.Windows.Forms.Padding(0);
			this.label_LoginName.Name = "label_LoginName";
			this.label_LoginName.ScriptErrorsSuppressed = true;
			this.label_LoginName.ScrollBarsEnabled = false;
			this.label_LoginName.Size = new System.Drawing.Size(310, 17);
			this.label_LoginName.TabIndex = 3;
			this.label_LoginName.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// textBox_Password
			// 
			this.textBox_Password.IPUseCustom = false;
			this.textBox_Password.Location = new System.Drawing.Point(275, 436);
			this.textBox_Password.MaxLength = 512;
			this.textBox_Password.Name = "textBox_Password";
			this.textBox_Password.PasswordChar = '*';
			this.textBox_Password.Size = new System.Drawing.Size(312, 21);
			this.textBox_Password.TabIndex = 4;
			// 
			// textBox_LoginName
			// 
			this.textBox_LoginName.IPUseCustom = false;
			this.textBox_LoginName.Location = new System.Drawing.Point(275, 376);
			this.textBox_LoginName.MaxLength = 512;
			this.textBox_LoginName.Name = "textBox_LoginName";
			this.textBox_LoginName.Size = new System.Drawing.Size(312, 21);
			this.textBox_LoginName.TabIndex = 3;
			// 
			// DlgSQLServerCnx
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.checkBox_UseWinAuth);
			this.Controls.Add(this.textBox_Password);
			this.Controls.Add(this.textBox_LoginName);
			this.Controls.Add(this.textBox_SQLServer);
			this.Controls.Add(this.label_SQLServerName);
			this.Controls.Add(this.label_Explanation);
			this.Controls.Add(this.groupBox_SQLServerLogin);
			this.Name = "DlgSQLServerCnx";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSQLServerCnx_FormClosing);
			this.Shown += new System.EventHandler(this.DlgSQLServerCnx_Shown);
			this.Controls.SetChildIndex(this.groupBox_SQLServerLogin, 0);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.label_SQLServerName, 0);
			this.Controls.SetChildIndex(this.textBox_SQLServer, 0);
			this.Controls.SetChildIndex(this.textBox_LoginName, 0);
			this.Controls.SetChildIndex(this.textBox_Password, 0);
			this.Controls.SetChildIndex(this.checkBox_UseWinAuth, 0);
			this.groupBox_SQLServerLogin.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
