namespace Priveren.InstallUI
{
    partial class Dlg1HTML1Checkbox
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
            this.ipLabel_Explanation = new Priveren.InstallUI.IPLabel();
            this.ipCheckBox_Option1 = new Priveren.InstallUI.IPCheckBox();
            this.panel_WebBrowser = new System.Windows.Forms.Panel();
            this.webBrowser_HTML = new System.Windows.Forms.WebBrowser();
            this.panel_WebBrowser.SuspendLayout();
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
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 113);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 110);
            this.ipLabel_Explanation.TabIndex = 32;
            this.ipLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // ipCheckBox_Option1
            // 
            this.ipCheckBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.ipCheckBox_Option1.IPUseCustom = false;
            this.ipCheckBox_Option1.Location = new System.Drawing.Point(230, 451);
            this.ipCheckBox_Option1.Name = "ipCheckBox_Option1";
            this.ipCheckBox_Option1.Size = new System.Drawing.Size(507, 43);
            this.ipCheckBox_Option1.TabIndex = 5;
            this.ipCheckBox_Option1.Text = "Option 1";
            this.ipCheckBox_Option1.UseVisualStyleBackColor = true;
            this.ipCheckBox_Option1.Click += new System.EventHandler(this.ipCheckBox_Option1_Click);
            // 
            // panel_WebBrowser
            // 
            this.panel_WebBrowser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_WebBrowser.Controls.Add(this.webBrowser_HTML);
            this.panel_WebBrowser.Location = new System.Drawing.Point(225, 228);
            this.panel_WebBrowser.Name = "panel_WebBrowser";
            this.panel_WebBrowser.Size = new System.Drawing.Size(513, 217);
            this.panel_WebBrowser.TabIndex = 33;
            this.panel_WebBrowser.MouseEnter += new System.EventHandler(this.panel_WebBrowser_MouseEnter);
            this.panel_WebBrowser.MouseLeave += new System.EventHandler(this.panel_WebBrowser_MouseLeave);
            // 
            // webBrowser_HTML
            // 
            this.webBrowser_HTML.AllowWebBrowserDrop = false;
            this.webBrowser_HTML.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser_HTML.IsWebBrowserContextMenuEnabled = false;
            this.webBrowser_HTML.Location = new System.Drawing.Point(0, 0);
            this.webBrowser_HTML.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser_HTML.Name = "webBrowser_HTML";
            this.webBrowser_HTML.ScriptErrorsSuppressed = true;
            this.webBrowser_HTML.Size = new System.Drawing.Size(511, 215);
            this.webBrowser_HTML.TabIndex = 4;
            this.webBrowser_HTML.WebBrowserShortcutsEnabled = false;
            this.webBrowser_HTML.DocumentCompleted += new System.Windows.Forms.WebBrowserDocumentCompletedEventHandler(this.webBrowser_HTML_DocumentCompleted);
            // 
            // Dlg1HTML1Checkbox
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.panel_WebBrowser);
            this.Controls.Add(this.ipCheckBox_Option1);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Name = "Dlg1HTML1Checkbox";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1HTML1Checkbox_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg1HTML1Checkbox_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.ipCheckBox_Option1, 0);
            this.Controls.SetChildIndex(this.panel_WebBrowser, 0);
            this.panel_WebBrowser.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPLabel ipLabel_Explanation;
        private IPCheckBox ipCheckBox_Option1;
        private System.Windows.Forms.Panel panel_WebBrowser;
        private System.Windows.Forms.WebBrowser webBrowser_HTML;
    }
}
