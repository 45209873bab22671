namespace Priveren.InstallUI
{
    partial class DlgCertificate3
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
            this.linkLabel_Explanation = new Priveren.InstallUI.IPLabel();
            this.label_OptionsHeading = new Priveren.InstallUI.IPLabel();
            this.radioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
            this.textBox_Option2 = new Priveren.InstallUI.IPTextBox();
            this.button_Option2 = new System.Windows.Forms.Button();
            this.radioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
            this.label_Option1Desc = new Priveren.InstallUI.IPLabel();
            this.textBox_Option2_pass = new Priveren.InstallUI.IPTextBox();
            this.Label_Option2_pass_Caption = new Priveren.InstallUI.IPLabel();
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
            // linkLabel_Explanation
            // 
            this.linkLabel_Explanation.AllowWebBrowserDrop = false;
            this.linkLabel_Explanation.CSSClass = "font12 colormain";
            this.linkLabel_Explanation.CSSDivClass = "";
            this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 114);
            this.linkLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.linkLabel_Explanation.Name = "linkLabel_Explanation";
            this.linkLabel_Explanation.ScriptErrorsSuppressed = true;
            this.linkLabel_Explanation.ScrollBarsEnabled = false;
            this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 50);
            this.linkLabel_Explanation.TabIndex = 28;
            this.linkLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // label_OptionsHeading
            // 
            this.label_OptionsHeading.AllowWebBrowserDrop = false;
            this.label_OptionsHeading.CSSClass = "font14 colormain";
            this.label_OptionsHeading.CSSDivClass = "";
            this.label_OptionsHeading.Location = new System.Drawing.Point(225, 179);
            this.label_OptionsHeading.Margin = new System.Windows.Forms.Padding(0);
            this.label_OptionsHeading.Name = "label_OptionsHeading";
            this.label_OptionsHeading.ScriptErrorsSuppressed = true;
            this.label_OptionsHeading.ScrollBarsEnabled = false;
            this.label_OptionsHeading.Size = new System.Drawing.Size(513, 20);
            this.label_OptionsHeading.TabIndex = 29;
            this.label_OptionsHeading.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 315);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
            this.radioButton_Option2.TabIndex = 9;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 3 (select existing cert file)";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // textBox_Option2
            // 
            this.textBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Option2.IPUseCustom = false;
            this.textBox_Option2.Location = new System.Drawing.Point(240, 352);
            this.textBox_Option2.MaxLength = 1023;
            this.textBox_Option2.Name = "textBox_Option2";
            this.textBox_Option2.Size = new System.Drawing.Size(388, 21);
            this.textBox_Option2.TabIndex = 10;
            // 
            // button_Option2
            // 
            this.button_Option2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.button_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Option2.Location = new System.Drawing.Point(638, 350);
            this.button_Option2.Margin = new System.Windows.Forms.Padding(1);
            this.button_Option2.Name = "button_Option2";
            this.button_Option2.Size = new System.Drawing.Size(100, 26);
            this.button_Option2.TabIndex = 11;
            this.button_Option2.Text = "Browse...";
            this.button_Option2.UseVisualStyleBackColor = false;
            this.button_Option2.Click += new System.EventHandler(this.button_Option2_Click);
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 230);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(513, 20);
            this.radioButton_Option1.TabIndex = 4;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1 (new self-signed cert)";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // label_Option1Desc
            // 
            this.label_Option1Desc.AllowWebBrowserDrop = false;
            this.label_Option1Desc.CSSClass = "font12 colormain";
            this.label_Option1Desc.CSSDivClass = "";
            this.label_Option1Desc.Location = new System.Drawing.Point(240, 255);
            this.label_Option1Desc.Margin = new System.Windows.Forms.Padding(0);
            this.label_Option1Desc.Name = "label_Option1Desc";
            this.label_Option1Desc.ScriptErrorsSuppressed = true;
            this.label_Option1Desc.ScrollBarsEnabled = false;
            this.label_Option1Desc.Size = new System.Drawing.Size(498, 18);
            this.label_Option1Desc.TabIndex = 48;
            this.label_Option1Desc.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // textBox_Option2_pass
            // 
            this.textBox_Option2_pass.IPUseCustom = false;
            this.textBox_Option2_pass.Location = new System.Drawing.Point(240, 424);
            this.textBox_Option2_pass.Name = "textBox_Option2_pass";
            this.textBox_Option2_pass.PasswordChar = '*';
            this.textBox_Option2_pass.Size = new System.Drawing.Size(254, 21);
            this.textBox_Option2_pass.TabIndex = 49;
            // 
            // Label_Option2_pass_Caption
            // 
            this.Label_Option2_pass_Caption.AllowWebBrowserDrop = false;
            this.Label_Option2_pass_Caption.CSSClass = "font12 colormain";
            this.Label_Option2_pass_Caption.CSSDivClass = "";
            this.Label_Option2_pass_Caption.Location = new System.Drawing.Point(240, 400);
            this.Label_Option2_pass_Caption.Margin = new System.Windows.Forms.Padding(0);
            this.Label_Option2_pass_Caption.MinimumSize = new System.Drawing.Size(20, 20);
            this.Label_Option2_pass_Caption.Name = "Label_Option2_pass_Caption";
            this.Label_Option2_pass_Caption.ScriptErrorsSuppressed = true;
            this.Label_Option2_pass_Caption.ScrollBarsEnabled = false;
            this.Label_Option2_pass_Caption.Size = new System.Drawing.Size(254, 21);
            this.Label_Option2_pass_Caption.TabIndex = 50;
            this.Label_Option2_pass_Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // DlgCertificate3
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.Label_Option2_pass_Caption);
            this.Controls.Add(this.textBox_Option2_pass);
            this.Controls.Add(this.label_Option1Desc);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.button_Option2);
            this.Controls.Add(this.textBox_Option2);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.label_OptionsHeading);
            this.Controls.Add(this.linkLabel_Explanation);
            this.Name = "DlgCertificate3";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgCertificate_FormClosing);
            this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.label_OptionsHeading, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.textBox_Option2, 0);
            this.Controls.SetChildIndex(this.button_Option2, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.label_Option1Desc, 0);
            this.Controls.SetChildIndex(this.textBox_Option2_pass, 0);
            this.Controls.SetChildIndex(this.Label_Option2_pass_Caption, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        private IPLabel linkLabel_Explanation;
        private IPLabel label_OptionsHeading;
        private IPRadioButton radioButton_Option2;
        private IPTextBox textBox_Option2;
        private System.Windows.Forms.Button button_Option2;
        private IPRadioButton radioButton_Option1;
        private IPLabel label_Option1Desc;
        private IPTextBox textBox_Option2_pass;
        private IPLabel Label_Option2_pass_Caption;
    }
}
