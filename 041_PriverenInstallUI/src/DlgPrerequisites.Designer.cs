namespace Priveren.InstallUI
{
    partial class DlgPrerequisites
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
            this.pictureBox_OverallStatus = new System.Windows.Forms.PictureBox();
            this.label_Explanation = new IPLabel();
            this.tableLayoutPanel_PrereqItems = new System.Windows.Forms.TableLayoutPanel();
            this.label_Column1Heading = new IPLabel();
            this.label_Column2Heading = new IPLabel();
            this.label_Column3Heading = new IPLabel();
            this.panel_Table = new System.Windows.Forms.Panel();
            this.panel_WebBrowser = new System.Windows.Forms.Panel();
            this.webBrowser_DetailInfo = new System.Windows.Forms.WebBrowser();
            this.button_Revalidate = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_OverallStatus)).BeginInit();
            this.tableLayoutPanel_PrereqItems.SuspendLayout();
            this.panel_Table.SuspendLayout();
            this.panel_WebBrowser.SuspendLayout();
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
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(5)))), ((int)(((byte)(63)))), ((int)(((byte)(95)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            // 
            // TitleClose
            // 
            this.TitleClose.FlatAppearance.BorderSize = 0;
            // 
            // pictureBox_OverallStatus
            // 
            this.pictureBox_OverallStatus.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Success_48;
            this.pictureBox_OverallStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_OverallStatus.Location = new System.Drawing.Point(225, 108);
            this.pictureBox_OverallStatus.Name = "pictureBox_OverallStatus";
            this.pictureBox_OverallStatus.Size = new System.Drawing.Size(48, 48);
            this.pictureBox_OverallStatus.TabIndex = 28;
            this.pictureBox_OverallStatus.TabStop = false;
            // 
            // label_Explanation
            // 
            this.label_Explanation.AllowWebBrowserDrop = false;
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.CSSDivClass = "";
            this.label_Explanation.Location = new System.Drawing.Point(283, 108);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.ScriptErrorsSuppressed = true;
            this.label_Explanation.ScrollBarsEnabled = false;
            this.label_Explanation.Size = new System.Drawing.Size(455, 52);
            this.label_Explanation.TabIndex = 30;
            this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
            // 
            // tableLayoutPanel_PrereqItems
            // 
            this.tableLayoutPanel_PrereqItems.AutoScroll = true;
            this.tableLayoutPanel_PrereqItems.ColumnCount = 3;
            this.tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 26F));
            this.tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 330F));
            this.tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_PrereqItems.Controls.Add(this.label_Column1Heading, 0, 0);
            this.tableLayoutPanel_PrereqItems.Controls.Add(this.label_Column2Heading, 1, 0);
            this.tableLayoutPanel_PrereqItems.Controls.Add(this.label_Column3Heading, 2, 0);
            this.tableLayoutPanel_PrereqItems.Dock = System.Windows.Forms.DockStyle.Top;
            this.tableLayoutPanel_PrereqItems.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel_PrereqItems.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel_PrereqItems.Name = "tableLayoutPanel_PrereqItems";
            this.tableLayoutPanel_PrereqItems.RowCount = 2;
            this.tableLayoutPanel_PrereqItems.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_PrereqItems.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel_PrereqItems.Size = new System.Drawing.Size(509, 180);
            this.tableLayoutPanel_PrereqItems.TabIndex = 5;
            this.tableLayoutPanel_PrereqItems.TabStop = true;
            this.tableLayoutPanel_PrereqItems.MouseEnter += new System.EventHandler(this.tableLayoutPanel_PrereqItems_MouseEnter);
            // 
            // label_Column1Heading
            // 
            this.label_Column1Heading.AllowWebBrowserDrop = false;
            this.label_Column1Heading.CSSClass = "font12 colormain";
            this.label_Column1Heading.CSSDivClass = "";
            this.label_Column1Heading.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_Column1Heading.Location = new System.Drawing.Point(0, 0);
            this.label_Column1Heading.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column1Heading.Name = "label_Column1Heading";
            this.label_Column1Heading.ScriptErrorsSuppressed = true;
            this.label_Column1Heading.ScrollBarsEnabled = false;
            this.label_Column1Heading.Size = new System.Drawing.Size(PREREQ_TABLE_COLUMN1_WIDTH, 20);
            this.label_Column1Heading.TabIndex = 0;
            this.label_Column1Heading.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // label_Column2Heading
            // 
            this.label_Column2Heading.AllowWebBrowserDrop = false;
            this.label_Column2Heading.CSSClass = "font12 colormain";
            this.label_Column2Heading.CSSDivClass = "";
            this.label_Column2Heading.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_Column2Heading.Location = new System.Drawing.Point(PREREQ_TABLE_COLUMN1_WIDTH, 0);
            this.label_Column2Heading.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column2Heading.Name = "label_Column2Heading";
            this.label_Column2Heading.ScriptErrorsSuppressed = true;
            this.label_Column2Heading.ScrollBarsEnabled = false;
            this.label_Column2Heading.Size = new System.Drawing.Size(PREREQ_TABLE_COLUMN2_WIDTH, 20);
            this.label_Column2Heading.TabIndex = 1;
            this.label_Column2Heading.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // label_Column3Heading
            // 
            this.label_Column3Heading.AllowWebBrowserDrop = false;
            this.label_Column3Heading.CSSClass = "font12 colormain";
            this.label_Column3Heading.CSSDivClass = "";
            this.label_Column3Heading.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_Column3Heading.Location = new System.Drawing.Point(356, 0);
            this.label_Column3Heading.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column3Heading.Name = "label_Column3Heading";
            this.label_Column3Heading.ScriptErrorsSuppressed = true;
            this.label_Column3Heading.ScrollBarsEnabled = false;
            this.label_Column3Heading.Size = new System.Drawing.Size(177, 20);
            this.label_Column3Heading.TabIndex = 2;
            this.label_Column3Heading.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // panel_Table
            // 
            this.panel_Table.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_Table.Controls.Add(this.tableLayoutPanel_PrereqItems);
            this.panel_Table.Location = new System.Drawing.Point(225, 166);
            this.panel_Table.Name = "panel_Table";
            this.panel_Table.Size = new System.Drawing.Size(PREREQ_TABLE_WIDTH, 180);
            this.panel_Table.TabIndex = 32;
            // 
            // panel_WebBrowser
            // 
            this.panel_WebBrowser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_WebBrowser.Controls.Add(this.webBrowser_DetailInfo);
            this.panel_WebBrowser.Location = new System.Drawing.Point(225, 356);
            this.panel_WebBrowser.Name = "panel_WebBrowser";
            this.panel_WebBrowser.Size = new System.Drawing.Size(513, 140);
            this.panel_WebBrowser.TabIndex = 33;
            // 
            // webBrowser_DetailInfo
            // 
            this.webBrowser_DetailInfo.AllowWebBrowserDrop = false;
            this.webBrowser_DetailInfo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser_DetailInfo.IsWebBrowserContextMenuEnabled = false;
            this.webBrowser_DetailInfo.Location = new System.Drawing.Point(0, 0);
            this.webBrowser_DetailInfo.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser_DetailInfo.Name = "webBrowser_DetailInfo";
            this.webBrowser_DetailInfo.ScriptErrorsSuppressed = true;
            this.webBrowser_DetailInfo.Size = new System.Drawing.Size(PREREQ_TABLE_WIDTH, 138);
            this.webBrowser_DetailInfo.TabIndex = 6;
            this.webBrowser_DetailInfo.WebBrowserShortcutsEnabled = false;
            this.webBrowser_DetailInfo.DocumentCompleted += new System.Windows.Forms.WebBrowserDocumentCompletedEventHandler(this.webBrowserDetailInfo_DocumentCompleted);
            // 
            // button_Revalidate
            // 
            this.button_Revalidate.BackColor = System.Drawing.Color.White;
            this.button_Revalidate.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.button_Revalidate.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Revalidate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Revalidate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Revalidate.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Revalidate.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Revalidate.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Revalidate.Location = new System.Drawing.Point(225, 508);
            this.button_Revalidate.Margin = new System.Windows.Forms.Padding(0);
            this.button_Revalidate.Name = "button_Revalidate";
            this.button_Revalidate.Size = new System.Drawing.Size(130, 32);
            this.button_Revalidate.TabIndex = 4;
            this.button_Revalidate.Text = "Revalidate";
            this.button_Revalidate.UseVisualStyleBackColor = false;
            this.button_Revalidate.Click += new System.EventHandler(this.button_Revalidate_Click);
            // 
            // DlgPrerequisites
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Revalidate);
            this.Controls.Add(this.panel_WebBrowser);
            this.Controls.Add(this.panel_Table);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.pictureBox_OverallStatus);
            this.Name = "DlgPrerequisites";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgPrerequisites_FormClosing);
            this.Shown += new System.EventHandler(this.DlgPrerequisites_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.pictureBox_OverallStatus, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.panel_Table, 0);
            this.Controls.SetChildIndex(this.panel_WebBrowser, 0);
            this.Controls.SetChildIndex(this.button_Revalidate, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_OverallStatus)).EndInit();
            this.tableLayoutPanel_PrereqItems.ResumeLayout(false);
            this.panel_Table.ResumeLayout(false);
            this.panel_WebBrowser.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private System.Windows.Forms.PictureBox pictureBox_OverallStatus;
        private IPLabel label_Explanation;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_PrereqItems;
        private System.Windows.Forms.Panel panel_Table;
        private System.Windows.Forms.Panel panel_WebBrowser;
        private System.Windows.Forms.WebBrowser webBrowser_DetailInfo;
        private IPLabel label_Column1Heading;
        private IPLabel label_Column2Heading;
        private IPLabel label_Column3Heading;
        private System.Windows.Forms.Button button_Revalidate;
    }
}
