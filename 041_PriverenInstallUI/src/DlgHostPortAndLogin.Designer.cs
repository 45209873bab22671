using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    partial class DlgHostPortAndLogin
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.label_Hostname = new Priveren.InstallUI.IPLabel();
            this.textBox_Hostname = new Priveren.InstallUI.IPTextBox();
            this.checkBox_Localhost = new Priveren.InstallUI.IPCheckBox();
            this.groupBox_UserPassword = new System.Windows.Forms.GroupBox();
            this.textBox_Password = new Priveren.InstallUI.IPTextBox();
            this.label_Password = new Priveren.InstallUI.IPLabel();
            this.textBox_LoginName = new Priveren.InstallUI.IPTextBox();
            this.label_LoginName = new Priveren.InstallUI.IPLabel();
            this.label_Port = new Priveren.InstallUI.IPLabel();
            this.textBox_Port = new Priveren.InstallUI.IPTextBox();
            this.ipCheckBox_Option2 = new Priveren.InstallUI.IPCheckBox();
            this.groupBox_UserPassword.SuspendLayout();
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
            // TitleClose
            // 
            this.TitleClose.FlatAppearance.BorderSize = 0;
            // 
            // label_Explanation
            // 
            this.label_Explanation.AllowWebBrowserDrop = false;
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.CSSDivClass = "";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.ScriptErrorsSuppressed = true;
            this.label_Explanation.ScrollBarsEnabled = false;
            this.label_Explanation.Size = new System.Drawing.Size(513, 105);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
            // 
            // label_Hostname
            // 
            this.label_Hostname.AllowWebBrowserDrop = false;
            this.label_Hostname.CSSClass = "font12 colormain";
            this.label_Hostname.CSSDivClass = "";
            this.label_Hostname.Location = new System.Drawing.Point(225, 223);
            this.label_Hostname.Margin = new System.Windows.Forms.Padding(0);
            this.label_Hostname.Name = "label_Hostname";
            this.label_Hostname.ScriptErrorsSuppressed = true;
            this.label_Hostname.ScrollBarsEnabled = false;
            this.label_Hostname.Size = new System.Drawing.Size(260, 15);
            this.label_Hostname.TabIndex = 29;
            this.label_Hostname.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_Hostname 
            // 
            this.textBox_Hostname.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Hostname.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Hostname.IPUseCustom = false;
            this.textBox_Hostname.Location = new System.Drawing.Point(225, 240);
            this.textBox_Hostname.MaxLength = 1023;
            this.textBox_Hostname.Name = "textBox_Hostname";
            this.textBox_Hostname.Size = new System.Drawing.Size(260, 21);
            this.textBox_Hostname.TabIndex = 4;
            // 
            // checkBox_Localhost
            // 
            this.checkBox_Localhost.AutoSize = true;
            this.checkBox_Localhost.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.checkBox_Localhost.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.checkBox_Localhost.IPUseCustom = false;
            this.checkBox_Localhost.Location = new System.Drawing.Point(225, 267);
            this.checkBox_Localhost.Name = "checkBox_Localhost";
            this.checkBox_Localhost.Size = new System.Drawing.Size(80, 19);
            this.checkBox_Localhost.TabIndex = 6;
            this.checkBox_Localhost.Text = "Localhost";
            this.checkBox_Localhost.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.checkBox_Localhost.UseVisualStyleBackColor = true;
            this.checkBox_Localhost.Click += new System.EventHandler(this.checkBox_Localhost_Click);
            // 
            // groupBox_UserPassword
            // 
            this.groupBox_UserPassword.Controls.Add(this.textBox_Password);
            this.groupBox_UserPassword.Controls.Add(this.label_Password);
            this.groupBox_UserPassword.Controls.Add(this.textBox_LoginName);
            this.groupBox_UserPassword.Controls.Add(this.label_LoginName);
            this.groupBox_UserPassword.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.groupBox_UserPassword.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.groupBox_UserPassword.Location = new System.Drawing.Point(225, 323);
            this.groupBox_UserPassword.Name = "groupBox_UserPassword";
            this.groupBox_UserPassword.Size = new System.Drawing.Size(425, 155);
            this.groupBox_UserPassword.TabIndex = 32;
            this.groupBox_UserPassword.TabStop = false;
            this.groupBox_UserPassword.Text = "Login";
            // 
            // textBox_Password
            // 
            this.textBox_Password.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Password.IPUseCustom = false;
            this.textBox_Password.Location = new System.Drawing.Point(50, 105);
            this.textBox_Password.MaxLength = 511;
            this.textBox_Password.Name = "textBox_Password";
            this.textBox_Password.PasswordChar = '*';
            this.textBox_Password.Size = new System.Drawing.Size(312, 21);
            this.textBox_Password.TabIndex = 9;
            // 
            // label_Password
            // 
            this.label_Password.AllowWebBrowserDrop = false;
            this.label_Password.CSSClass = "font12 colormain";
            this.label_Password.CSSDivClass = "";
            this.label_Password.Location = new System.Drawing.Point(49, 88);
            this.label_Password.Margin = new System.Windows.Forms.Padding(0);
            this.label_Password.Name = "label_Password";
            this.label_Password.ScriptErrorsSuppressed = true;
            this.label_Password.ScrollBarsEnabled = false;
            this.label_Password.Size = new System.Drawing.Size(310, 15);
            this.label_Password.TabIndex = 2;
            this.label_Password.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_LoginName
            // 
            this.textBox_LoginName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_LoginName.IPUseCustom = false;
            this.textBox_LoginName.Location = new System.Drawing.Point(50, 45);
            this.textBox_LoginName.MaxLength = 511;
            this.textBox_LoginName.Name = "textBox_LoginName";
            this.textBox_LoginName.Size = new System.Drawing.Size(312, 21);
            this.textBox_LoginName.TabIndex = 8;
            // 
            // label_LoginName
            // 
            this.label_LoginName.AllowWebBrowserDrop = false;
            this.label_LoginName.CSSClass = "font12 colormain";
            this.label_LoginName.CSSDivClass = "";
            this.label_LoginName.Location = new System.Drawing.Point(49, 28);
            this.label_LoginName.Margin = new System.Windows.Forms.Padding(0);
            this.label_LoginName.Name = "label_LoginName";
            this.label_LoginName.ScriptErrorsSuppressed = true;
            this.label_LoginName.ScrollBarsEnabled = false;
            this.label_LoginName.Size = new System.Drawing.Size(310, 15);
            this.label_LoginName.TabIndex = 0;
            this.label_LoginName.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_Port
            // 
            this.label_Port.AllowWebBrowserDrop = false;
            this.label_Port.CSSClass = "font12 colormain";
            this.label_Port.CSSDivClass = "";
            this.label_Port.Location = new System.Drawing.Point(510, 223);
            this.label_Port.Margin = new System.Windows.Forms.Padding(0);
            this.label_Port.Name = "label_Port";
            this.label_Port.ScriptErrorsSuppressed = true;
            this.label_Port.ScrollBarsEnabled = false;
            this.label_Port.Size = new System.Drawing.Size(100, 15);
            this.label_Port.TabIndex = 33;
            this.label_Port.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_Port 
            // 
            this.textBox_Port.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Port.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Port.IPUseCustom = false;
            this.textBox_Port.Location = new System.Drawing.Point(510, 240);
            this.textBox_Port.MaxLength = 5;
            this.textBox_Port.Name = "textBox_Port";
            this.textBox_Port.Size = new System.Drawing.Size(75, 21);
            this.textBox_Port.TabIndex = 5;
            this.textBox_Port.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textBox_Port_KeyPress);
            // 
            // ipCheckBox_Option2
            // 
            this.ipCheckBox_Option2.AutoSize = true;
            this.ipCheckBox_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.ipCheckBox_Option2.IPUseCustom = false;
            this.ipCheckBox_Option2.Location = new System.Drawing.Point(225, 295);
            this.ipCheckBox_Option2.Name = "ipCheckBox_Option2";
            this.ipCheckBox_Option2.Size = new System.Drawing.Size(72, 19);
            this.ipCheckBox_Option2.TabIndex = 7;
            this.ipCheckBox_Option2.Text = "Option 2";
            this.ipCheckBox_Option2.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.ipCheckBox_Option2.UseVisualStyleBackColor = true;
            // 
            // DlgHostPortAndLogin
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.ipCheckBox_Option2);
            this.Controls.Add(this.textBox_Port);
            this.Controls.Add(this.label_Port);
            this.Controls.Add(this.groupBox_UserPassword);
            this.Controls.Add(this.checkBox_Localhost);
            this.Controls.Add(this.textBox_Hostname);
            this.Controls.Add(this.label_Hostname);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgHostPortAndLogin";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgHostPortAndLogin_FormClosing);
            this.Shown += new System.EventHandler(this.DlgHostPortAndLogin_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Hostname, 0);
            this.Controls.SetChildIndex(this.textBox_Hostname, 0);
            this.Controls.SetChildIndex(this.checkBox_Localhost, 0);
            this.Controls.SetChildIndex(this.groupBox_UserPassword, 0);
            this.Controls.SetChildIndex(this.label_Port, 0);
            this.Controls.SetChildIndex(this.textBox_Port, 0);
            this.Controls.SetChildIndex(this.ipCheckBox_Option2, 0);
            this.groupBox_UserPassword.ResumeLayout(false);
            this.groupBox_UserPassword.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
        private IPLabel label_Explanation;
        private IPLabel label_Hostname;
        private IPTextBox textBox_Hostname;
        private IPCheckBox checkBox_Localhost;
        private System.Windows.Forms.GroupBox groupBox_UserPassword;
        private IPTextBox textBox_Password;
        private IPLabel label_Password;
        private IPTextBox textBox_LoginName;
        private IPLabel label_LoginName;
        private IPLabel label_Port;
        private IPTextBox textBox_Port;
        private IPCheckBox ipCheckBox_Option2;
    }
}
