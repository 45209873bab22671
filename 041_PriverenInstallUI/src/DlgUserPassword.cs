/*
 * Asks for a user name and password on an installer wizard page. The caller sets the public m_
 * fields and calls InitDialogInstance after construction and before showing. After the form
 * closes, the caller reads m_strUser and m_strPassword, which the FormClosing handler has copied
 * from the two boxes.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	/// <summary>
	/// Summary description for DlgUserPassword.
	/// </summary>
	public class DlgUserPassword : Dlg_Template
	{	
		//Public instance variables:
		public string m_strExplanation;
		public string m_strTextbox1Caption;
		public string m_strTextbox2Caption;
		/// <summary>
		/// When true, InitDialogInstance makes the user box read-only, so the preset m_strUser is
		/// shown but cannot be edited.
		/// </summary>
		public bool m_bTextbox1ReadOnly;
		public string m_strUser;
		public string m_strPassword;


		private System.ComponentModel.IContainer components;

		private IPLabel label_UserCaption;
		private IPLabel label_PasswordCaption;
		private IPTextBox textBox_User;
		private IPTextBox textBox_Password;
		private IPLabel linkLabel_Explanation;

		public DlgUserPassword()
		{
			InitializeComponent();
			m_strExplanation = "";
			m_strTextbox1Caption = "";
			m_strTextbox2Caption = "";
			m_bTextbox1ReadOnly = false;
			m_strUser = "";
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
			linkLabel_Explanation.Text = m_strExplanation;

			// Empty captions keep the designer defaults "User:" and "Password:".
			if(m_strTextbox1Caption.Length > 0)
			{
				label_UserCaption.Text = m_strTextbox1Caption;
			}

			if(m_strTextbox2Caption.Length > 0)
			{
				label_PasswordCaption.Text = m_strTextbox2Caption;
			}

			textBox_User.Text = m_strUser;
			textBox_Password.Text = m_strPassword;

			// This only ever turns read-only on; false leaves the box as the designer set it.
			if(m_bTextbox1ReadOnly)
			{
				textBox_User.ReadOnly = true;
			}

			return iReturn;
		}


		/// <summary>
		/// Overwrites both result fields on every close, so the caller sees whatever the boxes hold
		/// at that moment.
		/// </summary>
		private void DlgUserPassword_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			//Save the user entries:
			m_strUser = textBox_User.Text;
			m_strPassword = textBox_Password.Text;

		}

		/// <summary>
		/// The user box is focused last, so it wins when both boxes are empty. The password box
		/// gets focus only when the user name is already filled, for example a read-only preset
		/// user with no password. If both are filled, neither call runs.
		/// </summary>
		private void DlgUserPassword_Shown(object sender, System.EventArgs e)
		{
			if(textBox_Password.Text.Length == 0)
			{
				textBox_Password.Focus();
			}

			if(textBox_User.Text.Length == 0)
			{
				textBox_User.Focus();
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
			this.label_UserCaption = new Priveren.InstallUI.IPLabel();
			this.label_PasswordCaption = new Priveren.InstallUI.IPLabel();
			this.textBox_User = new Priveren.InstallUI.IPTextBox();
			this.textBox_Password = new Priveren.InstallUI.IPTextBox();
			this.linkLabel_Explanation = new Priveren.InstallUI.IPLabel();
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
			// label_UserCaption
			// 
			this.label_UserCaption.CSSClass = "font12 colormain";
			this.label_UserCaption.Location = new System.Drawing.Point(225, 265);
			this.label_UserCaption.Name = "label_UserCaption";
			this.label_UserCaption.Size = new System.Drawing.Size(340, 20);
			this.label_UserCaption.TabIndex = 29;
			this.label_UserCaption.Text = "User:";
			this.label_UserCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// label_PasswordCaption
			// 
			this.label_PasswordCaption.CSSClass = "font12 colormain";
			this.label_PasswordCaption.Location = new System.Drawing.Point(225, 335);
			this.label_PasswordCaption.Name = "label_PasswordCaption";
			this.label_PasswordCaption.Size = new System.Drawing.Size(340, 20);
			this.label_PasswordCaption.TabIndex = 30;
			this.label_PasswordCaption.Text = "Password:";
			this.label_PasswordCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// textBox_User
			// 
			this.textBox_User.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_User.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_User.IPUseCustom = false;
			this.textBox_User.Location = new System.Drawing.Point(225, 295);
			this.textBox_User.MaxLength = 512;
			this.textBox_User.Name = "textBox_User";
			this.textBox_User.Size = new System.Drawing.Size(340, 21);
			this.textBox_User.TabIndex = 4;
			// 
			// textBox_Password
			// 
			this.textBox_Password.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Password.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Password.IPUseCustom = false;
			this.textBox_Password.Location = new System.Drawing.Point(225, 365);
			this.textBox_Password.MaxLength = 512;
			this.textBox_Password.Name = "textBox_Password";
			this.textBox_Password.PasswordChar = '*';
			this.textBox_Password.Size = new System.Drawing.Size(340, 21);
			this.textBox_Password.TabIndex = 5;
			// 
			// linkLabel_Explanation
			// 
			this.linkLabel_Explanation.CSSClass = "font12 colormain";
			this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 113);
			this.linkLabel_Explanation.Name = "linkLabel_Explanation";
			this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 135);
			this.linkLabel_Explanation.TabIndex = 31;
			this.linkLabel_Explanation.TabStop = true;
			this.linkLabel_Explanation.Text = "Explanation";
			// 
			// DlgUserPassword
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.linkLabel_Explanation);
			this.Controls.Add(this.textBox_Password);
			this.Controls.Add(this.textBox_User);
			this.Controls.Add(this.label_PasswordCaption);
			this.Controls.Add(this.label_UserCaption);
			this.Name = "DlgUserPassword";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgUserPassword_FormClosing);
			this.Shown += new System.EventHandler(this.DlgUserPassword_Shown);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_UserCaption, 0);
			this.Controls.SetChildIndex(this.label_PasswordCaption, 0);
			this.Controls.SetChildIndex(this.textBox_User, 0);
			this.Controls.SetChildIndex(this.textBox_Password, 0);
			this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
		#endregion
	}
}
