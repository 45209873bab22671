namespace Priveren.InstallUI
{
    partial class DlgEvalRegistration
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
			this.label_Explanation = new Priveren.InstallUI.IPLabel();
			this.checkBox_HaveSerial = new Priveren.InstallUI.IPCheckBox();
			this.label_InputHeading = new Priveren.InstallUI.IPLabel();
			this.label_FirstName = new Priveren.InstallUI.IPLabel();
			this.label_LastName = new Priveren.InstallUI.IPLabel();
			this.label_Email = new Priveren.InstallUI.IPLabel();
			this.label_Phone = new Priveren.InstallUI.IPLabel();
			this.label_Company = new Priveren.InstallUI.IPLabel();
			this.textBox_FirstName = new Priveren.InstallUI.IPTextBox();
			this.textBox_LastName = new Priveren.InstallUI.IPTextBox();
			this.textBox_Email = new Priveren.InstallUI.IPTextBox();
			this.textBox_Phone = new Priveren.InstallUI.IPTextBox();
			this.textBox_Company = new Priveren.InstallUI.IPTextBox();
			this.comboBox_Country = new System.Windows.Forms.ComboBox();
			this.comboBox_StateProvinceReseller = new System.Windows.Forms.ComboBox();
			this.comboBox_NumOfDevices = new System.Windows.Forms.ComboBox();
			this.panel_Info = new System.Windows.Forms.Panel();
			this.label_Divider1 = new System.Windows.Forms.Label();
			this.label_Divider2 = new System.Windows.Forms.Label();
			this.panel_Info.SuspendLayout();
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
			this.label_Explanation.AllowWebBrowserDrop = false;
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.CSSDivClass = "";
			this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.ScriptErrorsSuppressed = true;
			this.label_Explanation.ScrollBarsEnabled = false;
			this.label_Explanation.Size = new System.Drawing.Size(513, 88);
			this.label_Explanation.TabIndex = 28;
			this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// checkBox_HaveSerial
			// 
			this.checkBox_HaveSerial.AutoSize = true;
			this.checkBox_HaveSerial.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_HaveSerial.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_HaveSerial.IPUseCustom = false;
			this.checkBox_HaveSerial.Location = new System.Drawing.Point(225, 212);
			this.checkBox_HaveSerial.Name = "checkBox_HaveSerial";
			this.checkBox_HaveSerial.Size = new System.Drawing.Size(193, 19);
			this.checkBox_HaveSerial.TabIndex = 4;
			this.checkBox_HaveSerial.Text = "I already have an activation key";
			this.checkBox_HaveSerial.UseVisualStyleBackColor = true;
			this.checkBox_HaveSerial.Click += new System.EventHandler(this.checkBox_HaveSerial_Click);
			// 
			// label_InputHeading
			// 
			this.label_InputHeading.AllowWebBrowserDrop = false;
			this.label_InputHeading.CSSClass = "font12 colormain";
			this.label_InputHeading.CSSDivClass = "";
			this.label_InputHeading.Location = new System.Drawing.Point(225, 240);
			this.label_InputHeading.Margin = new System.Windows.Forms.Padding(0);
			this.label_InputHeading.Name = "label_InputHeading";
			this.label_InputHeading.ScriptErrorsSuppressed = true;
			this.label_InputHeading.ScrollBarsEnabled = false;
			this.label_InputHeading.Size = new System.Drawing.Size(500, 16);
			this.label_InputHeading.TabIndex = 30;
			this.label_InputHeading.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_FirstName
			// 
			this.label_FirstName.AllowWebBrowserDrop = false;
			this.label_FirstName.CSSClass = "font12 colormain bold";
			this.label_FirstName.CSSDivClass = "";
			this.label_FirstName.Location = new System.Drawing.Point(1, 8);
			this.label_FirstName.Margin = new System.Windows.Forms.Padding(0);
			this.label_FirstName.Name = "label_FirstName";
			this.label_FirstName.ScriptErrorsSuppressed = true;
			this.label_FirstName.ScrollBarsEnabled = false;
			this.label_FirstName.Size = new System.Drawing.Size(165, 20);
			this.label_FirstName.TabIndex = 31;
			this.label_FirstName.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_LastName
			// 
			this.label_LastName.AllowWebBrowserDrop = false;
			this.label_LastName.CSSClass = "font12 colormain bold";
			this.label_LastName.CSSDivClass = "";
			this.label_LastName.Location = new System.Drawing.Point(1, 35);
			this.label_LastName.Margin = new System.Windows.Forms.Padding(0);
			this.label_LastName.Name = "label_LastName";
			this.label_LastName.ScriptErrorsSuppressed = true;
			this.label_LastName.ScrollBarsEnabled = false;
			this.label_LastName.Size = new System.Drawing.Size(165, 20);
			this.label_LastName.TabIndex = 32;
			this.label_LastName.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_Email
			// 
			this.label_Email.AllowWebBrowserDrop = false;
			this.label_Email.CSSClass = "font12 colormain bold";
			this.label_Email.CSSDivClass = "";
			this.label_Email.Location = new System.Drawing.Point(1, 62);
			this.label_Email.Margin = new System.Windows.Forms.Padding(0);
			this.label_Email.Name = "label_Email";
			this.label_Email.ScriptErrorsSuppressed = true;
			this.label_Email.ScrollBarsEnabled = false;
			this.label_Email.Size = new System.Drawing.Size(165, 20);
			this.label_Email.TabIndex = 33;
			this.label_Email.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_Phone
			// 
			this.label_Phone.AllowWebBrowserDrop = false;
			this.label_Phone.CSSClass = "font12 colormain bold";
			this.label_Phone.CSSDivClass = "";
			this.label_Phone.Location = new System.Drawing.Point(1, 89);
			this.label_Phone.Margin = new System.Windows.Forms.Padding(0);
			this.label_Phone.Name = "label_Phone";
			this.label_Phone.ScriptErrorsSuppressed = true;
			this.label_Phone.ScrollBarsEnabled = false;
			this.label_Phone.Size = new System.Drawing.Size(165, 20);
			this.label_Phone.TabIndex = 34;
			this.label_Phone.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// label_Company
			// 
			this.label_Company.AllowWebBrowserDrop = false;
			this.label_Company.CSSClass = "font12 colormain";
			this.label_Company.CSSDivClass = "";
			this.label_Company.Location = new System.Drawing.Point(1, 116);
			this.label_Company.Margin = new System.Windows.Forms.Padding(0);
			this.label_Company.Name = "label_Company";
			this.label_Company.ScriptErrorsSuppressed = true;
			this.label_Company.ScrollBarsEnabled = false;
			this.label_Company.Size = new System.Drawing.Size(165, 20);
			this.label_Company.TabIndex = 35;
			this.label_Company.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// textBox_FirstName
			// 
			this.textBox_FirstName.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_FirstName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_FirstName.IPUseCustom = false;
			this.textBox_FirstName.Location = new System.Drawing.Point(170, 8);
			this.textBox_FirstName.Name = "textBox_FirstName";
			this.textBox_FirstName.Size = new System.Drawing.Size(320, 21);
			this.textBox_FirstName.TabIndex = 5;
			this.textBox_FirstName.TextChanged += new System.EventHandler(this.textBox_FirstName_TextChanged);
			this.textBox_FirstName.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.textBox_FirstName_KeyPress);
			// 
			// textBox_LastName
			// 
			this.textBox_LastName.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_LastName.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_LastName.IPUseCustom = false;
			this.textBox_LastName.Location = new System.Drawing.Point(170, 35);
			this.textBox_LastName.Name = "textBox_LastName";
			this.textBox_LastName.Size = new System.Drawing.Size(320, 21);
			this.textBox_LastName.TabIndex = 6;
			// 
			// textBox_Email
			// 
			this.textBox_Email.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Email.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Email.IPUseCustom = false;
			this.textBox_Email.Location = new System.Drawing.Point(170, 62);
			this.textBox_Email.Name = "textBox_Email";
			this.textBox_Email.Size = new System.Drawing.Size(320, 21);
			this.textBox_Email.TabIndex = 7;
			// 
			// textBox_Phone
			// 
			this.textBox_Phone.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Phone.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Phone.IPUseCustom = false;
			this.textBox_Phone.Location = new System.Drawing.Point(170, 89);
			this.textBox_Phone.Name = "textBox_Phone";
			this.textBox_Phone.Size = new System.Drawing.Size(320, 21);
			this.textBox_Phone.TabIndex = 8;
			// 
			// textBox_Company
			// 
			this.textBox_Company.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Company.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Company.IPUseCustom = false;
			this.textBox_Company.Location = new System.Drawing.Point(170, 116);
			this.textBox_Company.Name = "textBox_Company";
			this.textBox_Company.Size = new System.Drawing.Size(320, 21);
			this.textBox_Company.TabIndex = 9;
			// 
			// comboBox_Country
			// 
			this.comboBox_Country.BackColor = System.Drawing.Color.White;
			this.comboBox_Country.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox_Country.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.comboBox_Country.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.comboBox_Country.FormattingEnabled = true;
			this.comboBox_Country.Location = new System.Drawing.Point(170, 143);
			this.comboBox_Country.MaxDropDownItems = 15;
			this.comboBox_Country.Name = "comboBox_Country";
			this.comboBox_Country.Size = new System.Drawing.Size(320, 23);
			this.comboBox_Country.TabIndex = 10;
			this.comboBox_Country.SelectionChangeCommitted += new System.EventHandler(this.comboBox_Country_SelectionChangeCommitted);
			// 
			// comboBox_StateProvinceReseller
			// 
			this.comboBox_StateProvinceReseller.BackColor = System.Drawing.Color.White;
			this.comboBox_StateProvinceReseller.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox_StateProvinceReseller.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.comboBox_StateProvinceReseller.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.comboBox_StateProvinceReseller.FormattingEnabled = true;
			this.comboBox_StateProvinceReseller.Location = new System.Drawing.Point(170, 171);
			this.comboBox_StateProvinceReseller.MaxDropDownItems = 15;
			this.comboBox_StateProvinceReseller.Name = "comboBox_StateProvinceReseller";
			this.comboBox_StateProvinceReseller.Size = new System.Drawing.Size(320, 23);
			this.comboBox_StateProvinceReseller.TabIndex = 11;
			// 
			// comboBox_NumOfDevices
			// 
			this.comboBox_NumOfDevices.BackColor = System.Drawing.Color.White;
			this.comboBox_NumOfDevices.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox_NumOfDevices.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.comboBox_NumOfDevices.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.comboBox_NumOfDevices.FormattingEnabled = true;
			this.comboBox_NumOfDevices.Location = new System.Drawing.Point(170, 199);
			this.comboBox_NumOfDevices.MaxDropDownItems = 15;
			this.comboBox_NumOfDevices.Name = "comboBox_NumOfDevices";
			this.comboBox_NumOfDevices.Size = new System.Drawing.Size(320, 23);
			this.comboBox_NumOfDevices.TabIndex = 12;
			// 
			// panel_Info
			// 
			this.panel_Info.AutoScroll = true;
			this.panel_Info.AutoScrollMargin = new System.Drawing.Size(5, 0);
			this.panel_Info.BackColor = System.Drawing.Color.Transparent;
			this.panel_Info.Controls.Add(this.comboBox_Country);
			this.panel_Info.Controls.Add(this.comboBox_NumOfDevices);
			this.panel_Info.Controls.Add(this.comboBox_StateProvinceReseller);
			this.panel_Info.Controls.Add(this.textBox_Company);
			this.panel_Info.Controls.Add(this.textBox_Phone);
			this.panel_Info.Controls.Add(this.textBox_Email);
			this.panel_Info.Controls.Add(this.textBox_LastName);
			this.panel_Info.Controls.Add(this.textBox_FirstName);
			this.panel_Info.Controls.Add(this.label_Company);
			this.panel_Info.Controls.Add(this.label_Phone);
			this.panel_Info.Controls.Add(this.label_Email);
			this.panel_Info.Controls.Add(this.label_LastName);
			this.panel_Info.Controls.Add(this.label_FirstName);
			this.panel_Info.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.panel_Info.Location = new System.Drawing.Point(225, 262);
			this.panel_Info.Name = "panel_Info";
			this.panel_Info.Size = new System.Drawing.Size(513, 228);
			this.panel_Info.TabIndex = 36;
			// 
			// label_Divider1
			// 
			this.label_Divider1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.label_Divider1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(217)))), ((int)(((byte)(219)))), ((int)(((byte)(219)))));
			this.label_Divider1.Location = new System.Drawing.Point(225, 262);
			this.label_Divider1.Name = "label_Divider1";
			this.label_Divider1.Size = new System.Drawing.Size(513, 2);
			this.label_Divider1.TabIndex = 37;
			// 
			// label_Divider2
			// 
			this.label_Divider2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.label_Divider2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(217)))), ((int)(((byte)(219)))), ((int)(((byte)(219)))));
			this.label_Divider2.Location = new System.Drawing.Point(225, 490);
			this.label_Divider2.Name = "label_Divider2";
			this.label_Divider2.Size = new System.Drawing.Size(513, 2);
			this.label_Divider2.TabIndex = 38;
			// 
			// DlgEvalRegistration
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.label_Divider2);
			this.Controls.Add(this.label_Divider1);
			this.Controls.Add(this.label_InputHeading);
			this.Controls.Add(this.checkBox_HaveSerial);
			this.Controls.Add(this.label_Explanation);
			this.Controls.Add(this.panel_Info);
			this.Name = "DlgEvalRegistration";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgEvalRegistration_FormClosing);
			this.Shown += new System.EventHandler(this.DlgEvalRegistration_Shown);
			this.Controls.SetChildIndex(this.panel_Info, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.checkBox_HaveSerial, 0);
			this.Controls.SetChildIndex(this.label_InputHeading, 0);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Divider1, 0);
			this.Controls.SetChildIndex(this.label_Divider2, 0);
			this.panel_Info.ResumeLayout(false);
			this.panel_Info.PerformLayout();
			this.ResumeLayout(false);
			this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Panel panel_Info;
        private System.Windows.Forms.Label label_Divider1;
        private System.Windows.Forms.Label label_Divider2;
    }
}
