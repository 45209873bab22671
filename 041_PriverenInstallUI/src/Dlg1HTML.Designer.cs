namespace Priveren.InstallUI
{
  partial class Dlg1HTML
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
      this.panel_WebBrowser = new System.Windows.Forms.Panel();
      this.webBrowser_HTML = new System.Windows.Forms.WebBrowser();
      this.button_Revalidate = new System.Windows.Forms.Button();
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
      // panel_WebBrowser
      //
      this.panel_WebBrowser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
      this.panel_WebBrowser.Controls.Add(this.webBrowser_HTML);
      this.panel_WebBrowser.Location = new System.Drawing.Point(225, 113);
      this.panel_WebBrowser.Name = "panel_WebBrowser";
      this.panel_WebBrowser.Size = new System.Drawing.Size(513, 375);
      this.panel_WebBrowser.TabIndex = 29;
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
      this.webBrowser_HTML.Size = new System.Drawing.Size(511, 373);
      this.webBrowser_HTML.TabIndex = 4;
      this.webBrowser_HTML.WebBrowserShortcutsEnabled = false;
      this.webBrowser_HTML.DocumentCompleted += new System.Windows.Forms.WebBrowserDocumentCompletedEventHandler(this.webBrowser_HTML_DocumentCompleted);
      //
      // button_Revalidate
      //
      this.button_Revalidate.BackColor = System.Drawing.Color.White;
      this.button_Revalidate.DialogResult = System.Windows.Forms.DialogResult.Retry;
      this.button_Revalidate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
      this.button_Revalidate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
      this.button_Revalidate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
      this.button_Revalidate.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.button_Revalidate.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
      this.button_Revalidate.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
      this.button_Revalidate.Location = new System.Drawing.Point(230, 508);
      this.button_Revalidate.Margin = new System.Windows.Forms.Padding(0);
      this.button_Revalidate.Name = "button_Revalidate";
      this.button_Revalidate.Size = new System.Drawing.Size(100, 32);
      this.button_Revalidate.TabIndex = 4;
      this.button_Revalidate.Text = "Revalidate";
      this.button_Revalidate.UseVisualStyleBackColor = false;
      this.button_Revalidate.Click += new System.EventHandler(this.button_Revalidate_Click);
      //
      // Dlg1HTML
      //
      this.ClientSize = new System.Drawing.Size(758, 560);
      this.Controls.Add(this.button_Revalidate);
      this.Controls.Add(this.panel_WebBrowser);
      this.Name = "Dlg1HTML";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1HTML_FormClosing);
      this.Shown += new System.EventHandler(this.Dlg1HTML_Shown);
      this.Controls.SetChildIndex(this.button_Back, 0);
      this.Controls.SetChildIndex(this.button_Next, 0);
      this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
      this.Controls.SetChildIndex(this.panel_WebBrowser, 0);
      this.Controls.SetChildIndex(this.button_Revalidate, 0);
      this.panel_WebBrowser.ResumeLayout(false);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion

    private System.Windows.Forms.Panel panel_WebBrowser;
    private System.Windows.Forms.WebBrowser webBrowser_HTML;
    private System.Windows.Forms.Button button_Revalidate;
  }
}
