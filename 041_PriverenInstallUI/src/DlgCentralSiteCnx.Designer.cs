namespace Priveren.InstallUI
{
    partial class DlgCentralSiteCnx
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Explanation;
        private IPLabel label_AddressCaption;
        private IPLabel label_PortCaption;
        private IPLabel label_Explanation2;
        private System.Windows.Forms.Button button_TestConnection;
        private IPLabel label_UserCaption;
        private IPLabel label_PasswordCaption;
        private IPLabel label_ConfirmCaption;
        private System.Windows.Forms.Label label_TestStatus;
        private System.ComponentModel.BackgroundWorker backgroundWorker_TestCnx;
        private IPTextBox textBox_Address;
        private IPTextBox textBox_Port;
        private IPTextBox textBox_User;
        private IPTextBox textBox_Password;
        private IPTextBox textBox_Confirm;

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
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.label_AddressCaption = new Priveren.InstallUI.IPLabel();
            this.label_PortCaption = new Priveren.InstallUI.IPLabel();
            this.label_Explanation2 = new Priveren.InstallUI.IPLabel();
            this.textBox_Address = new Priveren.InstallUI.IPTextBox();
            this.textBox_Port = new Priveren.InstallUI.IPTextBox();
            this.button_TestConnection = new System.Windows.Forms.Button();
            this.label_UserCaption = new Priveren.InstallUI.IPLabel();
            this.label_PasswordCaption = new Priveren.InstallUI.IPLabel();
            this.label_ConfirmCaption = new Priveren.InstallUI.IPLabel();
            this.textBox_User = new Priveren.InstallUI.IPTextBox();
            this.textBox_Password = new Priveren.InstallUI.IPTextBox();
            this.textBox_Confirm = new Priveren.InstallUI.IPTextBox();
            this.backgroundWorker_TestCnx = new System.ComponentModel.BackgroundWorker();
            this.label_TestStatus = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // button_Back Properties
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            // 
            // button_Next Properties
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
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
            this.label_Explanation.Size = new System.Drawing.Size(513, 75);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_AddressCaption
            // 
            this.label_AddressCaption.AllowWebBrowserDrop = false;
            this.label_AddressCaption.CSSClass = "font12 colormain bold";
            this.label_AddressCaption.CSSDivClass = "";
            this.label_AddressCaption.Location = new System.Drawing.Point(225, 193);
            this.label_AddressCaption.Margin = new System.Windows.Forms.Padding(0);
            this.label_AddressCaption.Name = "label_AddressCaption";
            this.label_AddressCaption.ScriptErrorsSuppressed = true;
            this.label_AddressCaption.ScrollBarsEnabled = false;
            this.label_AddressCaption.Size = new System.Drawing.Size(100, 17);
            this.label_AddressCaption.TabIndex = 29;
            this.label_AddressCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_PortCaption
            // 
            this.label_PortCaption.AllowWebBrowserDrop = false;
            this.label_PortCaption.CSSClass = "font12 colormain bold";
            this.label_PortCaption.CSSDivClass = "";
            this.label_PortCaption.Location = new System.Drawing.Point(225, 228);
            this.label_PortCaption.Margin = new System.Windows.Forms.Padding(0);
            this.label_PortCaption.Name = "label_PortCaption";
            this.label_PortCaption.ScriptErrorsSuppressed = true;
            this.label_PortCaption.ScrollBarsEnabled = false;
            this.label_PortCaption.Size = new System.Drawing.Size(100, 17);
            this.label_PortCaption.TabIndex = 30;
            this.label_PortCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_Explanation2
            // 
            this.label_Explanation2.AllowWebBrowserDrop = false;
            this.label_Explanation2.CSSClass = "font12 colormain";
            this.label_Explanation2.CSSDivClass = "";
            this.label_Explanation2.Location = new System.Drawing.Point(225, 303);
            this.label_Explanation2.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation2.Name = "label_Explanation2";
            this.label_Explanation2.ScriptErrorsSuppressed = true;
            this.label_Explanation2.ScrollBarsEnabled = false;
            this.label_Explanation2.Size = new System.Drawing.Size(513, 67);
            this.label_Explanation2.TabIndex = 31;
            this.label_Explanation2.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // textBox_Address
            // 
            this.textBox_Address.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Address.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Address.IPUseCustom = false;
            this.textBox_Address.Location = new System.Drawing.Point(350, 193);
            this.textBox_Address.MaxLength = 2048;
            this.textBox_Address.Name = "textBox_Address";
            this.textBox_Address.Size = new System.Drawing.Size(283, 21);
            this.textBox_Address.TabIndex = 4;
            // 
            // textBox_Port
            // 
            this.textBox_Port.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Port.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Port.IPUseCustom = false;
            this.textBox_Port.Location = new System.Drawing.Point(350, 228);
            this.textBox_Port.MaxLength = 5;
            this.textBox_Port.Name = "textBox_Port";
            this.textBox_Port.Size = new System.Drawing.Size(100, 21);
            this.textBox_Port.TabIndex = 5;
            // 
            // button_TestConnection
            // 
            this.button_TestConnection.BackColor = System.Drawing.Color.White;
            this.button_TestConnection.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_TestConnection.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_TestConnection.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.button_TestConnection.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_TestConnection.Location = new System.Drawing.Point(474, 226);
            this.button_TestConnection.Name = "button_TestConnection";
            this.button_TestConnection.Size = new System.Drawing.Size(159, 25);
            this.button_TestConnection.TabIndex = 6;
            this.button_TestConnection.Text = "Test Connection";
            this.button_TestConnection.UseVisualStyleBackColor = false;
            this.button_TestConnection.Click += new System.EventHandler(this.button_TestConnection_Click);
            // 
            // label_UserCaption
            // 
            this.label_UserCaption.AllowWebBrowserDrop = false;
            this.label_UserCaption.CSSClass = "font12 colormain bold";
            this.label_UserCaption.CSSDivClass = "";
            this.label_UserCaption.Location = new System.Drawing.Point(225, 386);
            this.label_UserCaption.Margin = new System.Windows.Forms.Padding(0);
            this.label_UserCaption.Name = "label_UserCaption";
            this.label_UserCaption.ScriptErrorsSuppressed = true;
            this.label_UserCaption.ScrollBarsEnabled = false;
            this.label_UserCaption.Size = new System.Drawing.Size(125, 17);
            this.label_UserCaption.TabIndex = 35;
            this.label_UserCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_PasswordCaption
            // 
            this.label_PasswordCaption.AllowWebBrowserDrop = false;
            this.label_PasswordCaption.CSSClass = "font12 colormain bold";
            this.label_PasswordCaption.CSSDivClass = "";
            this.label_PasswordCaption.Location = new System.Drawing.Point(225, 438);
            this.label_PasswordCaption.Margin = new System.Windows.Forms.Padding(0);
            this.label_PasswordCaption.Name = "label_PasswordCaption";
            this.label_PasswordCaption.ScriptErrorsSuppressed = true;
            this.label_PasswordCaption.ScrollBarsEnabled = false;
            this.label_PasswordCaption.Size = new System.Drawing.Size(125, 17);
            this.label_PasswordCaption.TabIndex = 36;
            this.label_PasswordCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_ConfirmCaption
            // 
            this.label_ConfirmCaption.AllowWebBrowserDrop = false;
            this.label_ConfirmCaption.CSSClass = "font12 colormain bold";
            this.label_ConfirmCaption.CSSDivClass = "";
            this.label_ConfirmCaption.Location = new System.Drawing.Point(225, 468);
            this.label_ConfirmCaption.Margin = new System.Windows.Forms.Padding(0);
            this.label_ConfirmCaption.Name = "label_ConfirmCaption";
            this.label_ConfirmCaption.ScriptErrorsSuppressed = true;
            this.label_ConfirmCaption.ScrollBarsEnabled = false;
            this.label_ConfirmCaption.Size = new System.Drawing.Size(125, 17);
            this.label_ConfirmCaption.TabIndex = 37;
            this.label_ConfirmCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // textBox_User
            // 
            this.textBox_User.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_User.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_User.IPUseCustom = false;
            this.textBox_User.Location = new System.Drawing.Point(350, 386);
            this.textBox_User.MaxLength = 512;
            this.textBox_User.Name = "textBox_User";
            this.textBox_User.Size = new System.Drawing.Size(283, 21);
            this.textBox_User.TabIndex = 7;
            // 
            // textBox_Password
            // 
            this.textBox_Password.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Password.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Password.IPUseCustom = false;
            this.textBox_Password.Location = new System.Drawing.Point(350, 438);
            this.textBox_Password.MaxLength = 512;
            this.textBox_Password.Name = "textBox_Password";
            this.textBox_Password.PasswordChar = '*';
            this.textBox_Password.Size = new System.Drawing.Size(283, 21);
            this.textBox_Password.TabIndex = 8;
            // 
            // textBox_Confirm
            // 
            this.textBox_Confirm.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Confirm.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Confirm.IPUseCustom = false;
            this.textBox_Confirm.Location = new System.Drawing.Point(350, 468);
            this.textBox_Confirm.MaxLength = 512;
            this.textBox_Confirm.Name = "textBox_Confirm";
            this.textBox_Confirm.PasswordChar = '*';
            this.textBox_Confirm.Size = new System.Drawing.Size(283, 21);
            this.textBox_Confirm.TabIndex = 9;
            // 
            // backgroundWorker_TestCnx
            // 
            this.backgroundWorker_TestCnx.DoWork += new System.ComponentModel.DoWorkEventHandler(this.backgroundWorker_TestCnx_DoWork);
            this.backgroundWorker_TestCnx.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(this.backgroundWorker_TestCnx_RunWorkerCompleted);
            // 
            // label_TestStatus
            // 
            this.label_TestStatus.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_TestStatus.Location = new System.Drawing.Point(350, 258);
            this.label_TestStatus.Margin = new System.Windows.Forms.Padding(0);
            this.label_TestStatus.Name = "label_TestStatus";
            this.label_TestStatus.Size = new System.Drawing.Size(283, 40);
            this.label_TestStatus.TabIndex = 38;
            this.label_TestStatus.Text = "Test status";
            // 
            // DlgCentralSiteCnx
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_TestStatus);
            this.Controls.Add(this.textBox_Confirm);
            this.Controls.Add(this.textBox_Password);
            this.Controls.Add(this.textBox_User);
            this.Controls.Add(this.label_ConfirmCaption);
            this.Controls.Add(this.label_PasswordCaption);
            this.Controls.Add(this.label_UserCaption);
            this.Controls.Add(this.button_TestConnection);
            this.Controls.Add(this.textBox_Port);
            this.Controls.Add(this.textBox_Address);
            this.Controls.Add(this.label_Explanation2);
            this.Controls.Add(this.label_PortCaption);
            this.Controls.Add(this.label_AddressCaption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgCentralSiteCnx";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_AddressCaption, 0);
            this.Controls.SetChildIndex(this.label_PortCaption, 0);
            this.Controls.SetChildIndex(this.label_Explanation2, 0);
            this.Controls.SetChildIndex(this.textBox_Address, 0);
            this.Controls.SetChildIndex(this.textBox_Port, 0);
            this.Controls.SetChildIndex(this.button_TestConnection, 0);
            this.Controls.SetChildIndex(this.label_UserCaption, 0);
            this.Controls.SetChildIndex(this.label_PasswordCaption, 0);
            this.Controls.SetChildIndex(this.label_ConfirmCaption, 0);
            this.Controls.SetChildIndex(this.textBox_User, 0);
            this.Controls.SetChildIndex(this.textBox_Password, 0);
            this.Controls.SetChildIndex(this.textBox_Confirm, 0);
            this.Controls.SetChildIndex(this.label_TestStatus, 0);
            this.Shown += new System.EventHandler(this.DlgCentralSiteCnx_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
