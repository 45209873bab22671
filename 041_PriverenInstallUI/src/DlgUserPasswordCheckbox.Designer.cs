namespace Priveren.InstallUI
{
    partial class DlgUserPasswordCheckbox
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
            this.label_UserCaption = new IPLabel();
            this.label_PasswordCaption = new IPLabel();
            this.textBox_User = new IPTextBox();
            this.textBox_Password = new IPTextBox();
            this.linkLabel_Explanation = new IPLabel();
            this.checkbox_UseWinAuth = new IPCheckBox();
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
            this.label_UserCaption.Location = new System.Drawing.Point(225, 275);
            this.label_UserCaption.Name = "label_UserCaption";
            this.label_UserCaption.Size = new System.Drawing.Size(340, 20);
            this.label_UserCaption.TabIndex = 29;
            this.label_UserCaption.Text = "User:";
            this.label_UserCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_PasswordCaption
            // 
            this.label_PasswordCaption.CSSClass = "font12 colormain";
            this.label_PasswordCaption.Location = new System.Drawing.Point(225, 345);
            this.label_PasswordCaption.Name = "label_PasswordCaption";
            this.label_PasswordCaption.Size = new System.Drawing.Size(340, 20);
            this.label_PasswordCaption.TabIndex = 30;
            this.label_PasswordCaption.Text = "Password:";
            this.label_PasswordCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_User
            // 
            this.textBox_User.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_User.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_User.IPUseCustom = false;
            this.textBox_User.Location = new System.Drawing.Point(225, 305);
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
            this.textBox_Password.Location = new System.Drawing.Point(225, 375);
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
            this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 100);
            this.linkLabel_Explanation.TabIndex = 31;
            this.linkLabel_Explanation.TabStop = true;
            this.linkLabel_Explanation.Text = "Explanation";            
            // 
            // checkbox_UseWinAuth
            // 
            this.checkbox_UseWinAuth.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.checkbox_UseWinAuth.IPUseCustom = false;
            this.checkbox_UseWinAuth.Location = new System.Drawing.Point(225, 240);
            this.checkbox_UseWinAuth.Name = "checkbox_UseWinAuth";
            this.checkbox_UseWinAuth.Size = new System.Drawing.Size(513, 20);
            this.checkbox_UseWinAuth.TabIndex = 32;
            this.checkbox_UseWinAuth.Text = "Use Windows auth";
            this.checkbox_UseWinAuth.UseVisualStyleBackColor = true;
            this.checkbox_UseWinAuth.Click += new System.EventHandler(this.checkbox_UseWinAuth_Click);
            // 
            // DlgUserPasswordCheckbox
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.checkbox_UseWinAuth);
            this.Controls.Add(this.linkLabel_Explanation);
            this.Controls.Add(this.textBox_Password);
            this.Controls.Add(this.textBox_User);
            this.Controls.Add(this.label_PasswordCaption);
            this.Controls.Add(this.label_UserCaption);
            this.Name = "DlgUserPasswordCheckbox";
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
            this.Controls.SetChildIndex(this.checkbox_UseWinAuth, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPLabel label_UserCaption;
        private IPLabel label_PasswordCaption;
        private IPTextBox textBox_User;
        private IPTextBox textBox_Password;
        private IPLabel linkLabel_Explanation;
        private IPCheckBox checkbox_UseWinAuth;
    }
}
