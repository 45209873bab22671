using System;
using System.Drawing;

namespace Priveren.InstallUI
{
    partial class DlgErrorDetails_NoTemplate
    {
        private System.ComponentModel.IContainer components;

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
            this.button_Close = new System.Windows.Forms.Button();
            this.pictureBox_Title = new System.Windows.Forms.PictureBox();
            this.label_Title = new IPLabel();
            this.panel_Message = new System.Windows.Forms.Panel();
            this.richTextBox_Message = new System.Windows.Forms.RichTextBox();
            this.panel_Details = new System.Windows.Forms.Panel();
            this.webBrowser_Details = new System.Windows.Forms.WebBrowser();
            this.label_DlgID = new System.Windows.Forms.Label();
            this.titlebar = new System.Windows.Forms.Panel();
            this.TitleClose = new System.Windows.Forms.Button();
            this.TitleText = new System.Windows.Forms.Label();
            this.TitleBackground = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Title)).BeginInit();
            this.panel_Message.SuspendLayout();
            this.panel_Details.SuspendLayout();
            this.titlebar.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.TitleBackground)).BeginInit();
            this.SuspendLayout();
            // 
            // button_Close
            // 
            this.button_Close.BackColor = System.Drawing.Color.FromArgb(0,123,137);
            this.button_Close.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_Close.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0,123,137);
            this.button_Close.FlatAppearance.BorderSize = 0;
            this.button_Close.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Close.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Close.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Close.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Close.ForeColor = System.Drawing.Color.White;
            this.button_Close.Location = new System.Drawing.Point(638, 508);
            this.button_Close.Name = "button_Close";
            this.button_Close.Size = new System.Drawing.Size(100, 32);
            this.button_Close.TabIndex = 1;
            this.button_Close.Text = "Close";
            this.button_Close.UseVisualStyleBackColor = false;
            this.button_Close.Click += new System.EventHandler(this.button_Close_Click);
            // 
            // pictureBox_Title
            // 
            this.pictureBox_Title.BackgroundImage = Priveren.InstallUI.Properties.Resources.I_Failed_48;
            this.pictureBox_Title.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_Title.Location = new System.Drawing.Point(20, 68);
            this.pictureBox_Title.Name = "pictureBox_Title";
            this.pictureBox_Title.Size = new System.Drawing.Size(48, 48);
            this.pictureBox_Title.TabIndex = 4;
            this.pictureBox_Title.TabStop = false;
            // 
            // label_Title
            // 
            this.label_Title.AllowWebBrowserDrop = false;
            this.label_Title.CSSClass = "font24 colormain";
            this.label_Title.CSSDivClass = "";
            this.label_Title.Location = new System.Drawing.Point(78, 68);
            this.label_Title.Margin = new System.Windows.Forms.Padding(0);
            this.label_Title.Name = "label_Title";
            this.label_Title.ScriptErrorsSuppressed = true;
            this.label_Title.ScrollBarsEnabled = false;
            this.label_Title.Size = new System.Drawing.Size(660, 48);
            this.label_Title.TabIndex = 5;
            this.label_Title.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // panel_Message
            // 
            this.panel_Message.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_Message.Controls.Add(this.richTextBox_Message);
            this.panel_Message.Location = new System.Drawing.Point(20, 136);
            this.panel_Message.Name = "panel_Message";
            this.panel_Message.Size = new System.Drawing.Size(718, 128);
            this.panel_Message.TabIndex = 6;
            // 
            // richTextBox_Message
            // 
            this.richTextBox_Message.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.richTextBox_Message.BackColor = System.Drawing.Color.White;
            this.richTextBox_Message.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.richTextBox_Message.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.richTextBox_Message.Location = new System.Drawing.Point(10, 0);
            this.richTextBox_Message.Margin = new System.Windows.Forms.Padding(10);
            this.richTextBox_Message.Name = "richTextBox_Message";
            this.richTextBox_Message.ReadOnly = true;
            this.richTextBox_Message.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical;
            this.richTextBox_Message.ShortcutsEnabled = false;
            this.richTextBox_Message.Size = new System.Drawing.Size(707, 127);
            this.richTextBox_Message.TabIndex = 0;
            this.richTextBox_Message.Text = "";
            // 
            // panel_Details
            // 
            this.panel_Details.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_Details.Controls.Add(this.webBrowser_Details);
            this.panel_Details.Location = new System.Drawing.Point(20, 284);
            this.panel_Details.Name = "panel_Details";
            this.panel_Details.Size = new System.Drawing.Size(718, 204);
            this.panel_Details.TabIndex = 7;
            this.panel_Details.MouseEnter += new System.EventHandler(this.panel_Details_MouseEnter);
            // 
            // webBrowser_Details
            // 
            this.webBrowser_Details.AllowWebBrowserDrop = false;
            this.webBrowser_Details.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser_Details.IsWebBrowserContextMenuEnabled = false;
            this.webBrowser_Details.Location = new System.Drawing.Point(0, 0);
            this.webBrowser_Details.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser_Details.Name = "webBrowser_Details";
            this.webBrowser_Details.ScriptErrorsSuppressed = true;
            this.webBrowser_Details.Size = new System.Drawing.Size(716, 202);
            this.webBrowser_Details.TabIndex = 0;
            this.webBrowser_Details.WebBrowserShortcutsEnabled = false;
            this.webBrowser_Details.DocumentCompleted += new System.Windows.Forms.WebBrowserDocumentCompletedEventHandler(this.webBrowser_Details_DocumentCompleted);
            // 
            // label_DlgID
            // 
            this.label_DlgID.Location = new System.Drawing.Point(17, 526);
            this.label_DlgID.Name = "label_DlgID";
            this.label_DlgID.Size = new System.Drawing.Size(140, 23);
            this.label_DlgID.TabIndex = 8;
            this.label_DlgID.Text = "Dlg ID (for automation)";
            this.label_DlgID.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // titlebar
            // 
            this.titlebar.BackColor = System.Drawing.Color.DimGray;
            this.titlebar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.titlebar.Controls.Add(this.TitleClose);
            this.titlebar.Controls.Add(this.TitleText);
            this.titlebar.Controls.Add(this.TitleBackground);
            this.titlebar.Font = new System.Drawing.Font("Arial Narrow", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.titlebar.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
            this.titlebar.Location = new System.Drawing.Point(0, 0);
            this.titlebar.Margin = new System.Windows.Forms.Padding(0);
            this.titlebar.Name = "titlebar";
            this.titlebar.Size = new System.Drawing.Size(758, 48);
            this.titlebar.TabIndex = 28;
            // 
            // TitleClose
            // 
            this.TitleClose.BackColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.TitleClose.FlatAppearance.BorderSize = 0;
            this.TitleClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.TitleClose.Image = Priveren.InstallUI.Properties.Resources.I_Close_16px_normal;
            this.TitleClose.Location = new System.Drawing.Point(720, 12);
            this.TitleClose.Margin = new System.Windows.Forms.Padding(0);
            this.TitleClose.Name = "TitleClose";
            this.TitleClose.Size = new System.Drawing.Size(23, 23);
            this.TitleClose.TabIndex = 0;
            this.TitleClose.UseVisualStyleBackColor = false;
            this.TitleClose.Click += new System.EventHandler(this.TitlePanel_CloseButton);
            this.TitleClose.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitleClose_OnMousePress);
            this.TitleClose.MouseHover += new System.EventHandler(this.TitleClose_OnMouseHover);
            this.TitleClose.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitleClose_OnMouseUp);
            // 
            // TitleText
            // 
            this.TitleText.AutoSize = true;
            this.TitleText.BackColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.TitleText.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.TitleText.Font = new System.Drawing.Font("Arial", 22F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.TitleText.ForeColor = System.Drawing.Color.FromArgb(239, 242, 242);
            this.TitleText.Location = new System.Drawing.Point(15, 10);
            this.TitleText.Margin = new System.Windows.Forms.Padding(0);
            this.TitleText.Name = "TitleText";
            this.TitleText.Size = new System.Drawing.Size(52, 25);
            this.TitleText.TabIndex = 1;
            this.TitleText.Text = "Title";
            this.TitleText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.TitleText.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseDown);
            this.TitleText.MouseMove += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseMove);
            this.TitleText.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseUp);
            // 
            // TitleBackground
            // 
            this.TitleBackground.BackColor = System.Drawing.Color.DodgerBlue;
            this.TitleBackground.Image = Priveren.InstallUI.Properties.Resources.HeaderBackgroundFill_758x48;
            this.TitleBackground.Location = new System.Drawing.Point(0, 0);
            this.TitleBackground.Margin = new System.Windows.Forms.Padding(0);
            this.TitleBackground.Name = "TitleBackground";
            this.TitleBackground.Size = new System.Drawing.Size(758, 48);
            this.TitleBackground.TabIndex = 2;
            this.TitleBackground.TabStop = false;
            this.TitleBackground.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseDown);
            this.TitleBackground.MouseMove += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseMove);
            this.TitleBackground.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseUp);
            // 
            // DlgErrorDetails_NoTemplate
            // 
            this.AcceptButton = this.button_Close;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_DlgID);
            this.Controls.Add(this.panel_Details);
            this.Controls.Add(this.panel_Message);
            this.Controls.Add(this.label_Title);
            this.Controls.Add(this.pictureBox_Title);
            this.Controls.Add(this.button_Close);
            this.Controls.Add(this.titlebar);
            this.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DlgErrorDetails_NoTemplate";
            this.ShowIcon = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "DlgErrorDetails_NoTemplate";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgErrorDetails_NoTemplate_FormClosing);
            this.Shown += new System.EventHandler(this.DlgErrorDetails_NoTemplate_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Title)).EndInit();
            this.panel_Message.ResumeLayout(false);
            this.panel_Details.ResumeLayout(false);
            this.titlebar.ResumeLayout(false);
            this.titlebar.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.TitleBackground)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button button_Close;
        private System.Windows.Forms.PictureBox pictureBox_Title;
        private IPLabel label_Title;
        private System.Windows.Forms.Panel panel_Message;
        private System.Windows.Forms.Panel panel_Details;
        private System.Windows.Forms.RichTextBox richTextBox_Message;
        private System.Windows.Forms.WebBrowser webBrowser_Details;
        private System.Windows.Forms.Label label_DlgID;
        private System.Windows.Forms.Panel titlebar;
        private System.Windows.Forms.Button TitleClose;
        private System.Windows.Forms.Label TitleText;
        private System.Windows.Forms.PictureBox TitleBackground;
    }
}
