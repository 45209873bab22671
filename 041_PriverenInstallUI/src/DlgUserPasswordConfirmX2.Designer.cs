namespace Priveren.InstallUI
{
    partial class DlgUserPasswordConfirmX2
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

        private void InitializeComponent()
        {
            this.ipLabel_Explanation = new IPLabel();
            this.ipTextBox_Username1 = new IPTextBox();
            this.ipTextBox_Password1 = new IPTextBox();
            this.ipTextBox_Confirm1 = new IPTextBox();
            this.ipTextBox_Username2 = new IPTextBox();
            this.ipTextBox_Password2 = new IPTextBox();
            this.ipTextBox_Confirm2 = new IPTextBox();
            this.ipLabel_Username1Caption = new IPLabel();
            this.ipLabel_Password1Caption = new IPLabel();
            this.ipLabel_Confirm1Caption = new IPLabel();
            this.ipLabel_Username2Caption = new IPLabel();
            this.ipLabel_Confirm2Caption = new IPLabel();
            this.ipLabel_Password2Caption = new IPLabel();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // TitleClose
            // 
            this.TitleClose.FlatAppearance.BorderSize = 0;
            // 
            // ipLabel_Explanation
            // 
            this.ipLabel_Explanation.AllowWebBrowserDrop = false;
            this.ipLabel_Explanation.CSSClass = "font12 colormain";
            this.ipLabel_Explanation.CSSDivClass = "";
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 110);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 90);
            this.ipLabel_Explanation.TabIndex = 32;
            this.ipLabel_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
            // 
            // ipTextBox_Username1
            // 
            this.ipTextBox_Username1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Username1.IPUseCustom = false;
            this.ipTextBox_Username1.Location = new System.Drawing.Point(226, 224);
            this.ipTextBox_Username1.MaxLength = 511;
            this.ipTextBox_Username1.Name = "ipTextBox_Username1";
            this.ipTextBox_Username1.Size = new System.Drawing.Size(340, 21);
            this.ipTextBox_Username1.TabIndex = 4;
            // 
            // ipTextBox_Password1
            // 
            this.ipTextBox_Password1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Password1.IPUseCustom = false;
            this.ipTextBox_Password1.Location = new System.Drawing.Point(226, 271);
            this.ipTextBox_Password1.MaxLength = 511;
            this.ipTextBox_Password1.Name = "ipTextBox_Password1";
            this.ipTextBox_Password1.PasswordChar = '*';
            this.ipTextBox_Password1.Size = new System.Drawing.Size(270, 21);
            this.ipTextBox_Password1.TabIndex = 5;
            // 
            // ipTextBox_Confirm1
            // 
            this.ipTextBox_Confirm1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Confirm1.IPUseCustom = false;
            this.ipTextBox_Confirm1.Location = new System.Drawing.Point(226, 316);
            this.ipTextBox_Confirm1.MaxLength = 511;
            this.ipTextBox_Confirm1.Name = "ipTextBox_Confirm1";
            this.ipTextBox_Confirm1.PasswordChar = '*';
            this.ipTextBox_Confirm1.Size = new System.Drawing.Size(270, 21);
            this.ipTextBox_Confirm1.TabIndex = 6;
            // 
            // ipTextBox_Username2
            // 
            this.ipTextBox_Username2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Username2.IPUseCustom = false;
            this.ipTextBox_Username2.Location = new System.Drawing.Point(226, 375);
            this.ipTextBox_Username2.MaxLength = 511;
            this.ipTextBox_Username2.Name = "ipTextBox_Username2";
            this.ipTextBox_Username2.Size = new System.Drawing.Size(340, 21);
            this.ipTextBox_Username2.TabIndex = 7;
            // 
            // ipTextBox_Password2
            // 
            this.ipTextBox_Password2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Password2.IPUseCustom = false;
            this.ipTextBox_Password2.Location = new System.Drawing.Point(226, 422);
            this.ipTextBox_Password2.MaxLength = 511;
            this.ipTextBox_Password2.Name = "ipTextBox_Password2";
            this.ipTextBox_Password2.PasswordChar = '*';
            this.ipTextBox_Password2.Size = new System.Drawing.Size(270, 21);
            this.ipTextBox_Password2.TabIndex = 8;
            // 
            // ipTextBox_Confirm2
            // 
            this.ipTextBox_Confirm2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipTextBox_Confirm2.IPUseCustom = false;
            this.ipTextBox_Confirm2.Location = new System.Drawing.Point(226, 467);
            this.ipTextBox_Confirm2.MaxLength = 511;
            this.ipTextBox_Confirm2.Name = "ipTextBox_Confirm2";
            this.ipTextBox_Confirm2.PasswordChar = '*';
            this.ipTextBox_Confirm2.Size = new System.Drawing.Size(270, 21);
            this.ipTextBox_Confirm2.TabIndex = 9;
            // 
            // ipLabel_Username1Caption
            // 
            this.ipLabel_Username1Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Username1Caption.CSSClass = "font12 colormain";
            this.ipLabel_Username1Caption.CSSDivClass = "";
            this.ipLabel_Username1Caption.Location = new System.Drawing.Point(226, 207);
            this.ipLabel_Username1Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Username1Caption.Name = "ipLabel_Username1Caption";
            this.ipLabel_Username1Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Username1Caption.ScrollBarsEnabled = false;
            this.ipLabel_Username1Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Username1Caption.TabIndex = 33;
            this.ipLabel_Username1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Password1Caption
            // 
            this.ipLabel_Password1Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Password1Caption.CSSClass = "font12 colormain";
            this.ipLabel_Password1Caption.CSSDivClass = "";
            this.ipLabel_Password1Caption.Location = new System.Drawing.Point(226, 254);
            this.ipLabel_Password1Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Password1Caption.Name = "ipLabel_Password1Caption";
            this.ipLabel_Password1Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Password1Caption.ScrollBarsEnabled = false;
            this.ipLabel_Password1Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Password1Caption.TabIndex = 34;
            this.ipLabel_Password1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Confirm1Caption
            // 
            this.ipLabel_Confirm1Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Confirm1Caption.CSSClass = "font12 colormain";
            this.ipLabel_Confirm1Caption.CSSDivClass = "";
            this.ipLabel_Confirm1Caption.Location = new System.Drawing.Point(226, 299);
            this.ipLabel_Confirm1Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Confirm1Caption.Name = "ipLabel_Confirm1Caption";
            this.ipLabel_Confirm1Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Confirm1Caption.ScrollBarsEnabled = false;
            this.ipLabel_Confirm1Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Confirm1Caption.TabIndex = 35;
            this.ipLabel_Confirm1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Username2Caption
            // 
            this.ipLabel_Username2Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Username2Caption.CSSClass = "font12 colormain";
            this.ipLabel_Username2Caption.CSSDivClass = "";
            this.ipLabel_Username2Caption.Location = new System.Drawing.Point(226, 358);
            this.ipLabel_Username2Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Username2Caption.Name = "ipLabel_Username2Caption";
            this.ipLabel_Username2Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Username2Caption.ScrollBarsEnabled = false;
            this.ipLabel_Username2Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Username2Caption.TabIndex = 36;
            this.ipLabel_Username2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Confirm2Caption
            // 
            this.ipLabel_Confirm2Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Confirm2Caption.CSSClass = "font12 colormain";
            this.ipLabel_Confirm2Caption.CSSDivClass = "";
            this.ipLabel_Confirm2Caption.Location = new System.Drawing.Point(226, 450);
            this.ipLabel_Confirm2Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Confirm2Caption.Name = "ipLabel_Confirm2Caption";
            this.ipLabel_Confirm2Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Confirm2Caption.ScrollBarsEnabled = false;
            this.ipLabel_Confirm2Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Confirm2Caption.TabIndex = 37;
            this.ipLabel_Confirm2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Password2Caption
            // 
            this.ipLabel_Password2Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Password2Caption.CSSClass = "font12 colormain";
            this.ipLabel_Password2Caption.CSSDivClass = "";
            this.ipLabel_Password2Caption.Location = new System.Drawing.Point(226, 405);
            this.ipLabel_Password2Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Password2Caption.Name = "ipLabel_Password2Caption";
            this.ipLabel_Password2Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Password2Caption.ScrollBarsEnabled = false;
            this.ipLabel_Password2Caption.Size = new System.Drawing.Size(513, 15);
            this.ipLabel_Password2Caption.TabIndex = 38;
            this.ipLabel_Password2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // DlgUserPasswordConfirmX2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.ipLabel_Password2Caption);
            this.Controls.Add(this.ipLabel_Confirm2Caption);
            this.Controls.Add(this.ipLabel_Username2Caption);
            this.Controls.Add(this.ipLabel_Confirm1Caption);
            this.Controls.Add(this.ipLabel_Password1Caption);
            this.Controls.Add(this.ipLabel_Username1Caption);
            this.Controls.Add(this.ipTextBox_Confirm2);
            this.Controls.Add(this.ipTextBox_Password2);
            this.Controls.Add(this.ipTextBox_Username2);
            this.Controls.Add(this.ipTextBox_Confirm1);
            this.Controls.Add(this.ipTextBox_Password1);
            this.Controls.Add(this.ipTextBox_Username1);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Name = "DlgUserPasswordConfirmX2";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgUserPasswordConfirmX2_FormClosing);
            this.Shown += new System.EventHandler(this.DlgUserPasswordConfirmX2_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Username1, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Password1, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Confirm1, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Username2, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Password2, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Confirm2, 0);
            this.Controls.SetChildIndex(this.ipLabel_Username1Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Password1Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Confirm1Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Username2Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Confirm2Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Password2Caption, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private IPLabel ipLabel_Explanation;
        private IPTextBox ipTextBox_Username1;
        private IPTextBox ipTextBox_Password1;
        private IPTextBox ipTextBox_Confirm1;
        private IPTextBox ipTextBox_Username2;
        private IPTextBox ipTextBox_Password2;
        private IPTextBox ipTextBox_Confirm2;
        private IPLabel ipLabel_Username1Caption;
        private IPLabel ipLabel_Password1Caption;
        private IPLabel ipLabel_Confirm1Caption;
        private IPLabel ipLabel_Username2Caption;
        private IPLabel ipLabel_Confirm2Caption;
        private IPLabel ipLabel_Password2Caption;
    }
}
