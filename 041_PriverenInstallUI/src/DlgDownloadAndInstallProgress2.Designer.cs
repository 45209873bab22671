namespace Priveren.InstallUI {
    partial class DlgDownloadAndInstallProgress2 : Dlg_Template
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
            this.tableLayoutPanel_ProductList = new System.Windows.Forms.TableLayoutPanel();
            this.tableLayoutPanel_CurStatus = new System.Windows.Forms.TableLayoutPanel();
            this.SuspendLayout();
            // 
            // linkLabel_Cancel
            // 
            this.linkLabel_Cancel.ActiveLinkColor = System.Drawing.Color.Blue;
            this.linkLabel_Cancel.Location = new System.Drawing.Point(350, 508);
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(5)))), ((int)(((byte)(63)))), ((int)(((byte)(95)))));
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
            // label_Explanation
            // 
            this.label_Explanation.AllowWebBrowserDrop = false;
            this.label_Explanation.CSSClass = "font12 colormain bold";
            this.label_Explanation.CSSDivClass = "";
            this.label_Explanation.Location = new System.Drawing.Point(231, 110);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.ScriptErrorsSuppressed = true;
            this.label_Explanation.ScrollBarsEnabled = false;
            this.label_Explanation.Size = new System.Drawing.Size(510, 65);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // tableLayoutPanel_ProductList
            // 
            this.tableLayoutPanel_ProductList.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.tableLayoutPanel_ProductList.AutoScroll = true;
            this.tableLayoutPanel_ProductList.AutoScrollMinSize = new System.Drawing.Size(5, 5);
            this.tableLayoutPanel_ProductList.ColumnCount = 1;
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_ProductList.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.tableLayoutPanel_ProductList.Location = new System.Drawing.Point(231, 215);
            this.tableLayoutPanel_ProductList.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel_ProductList.Name = "tableLayoutPanel_ProductList";
            this.tableLayoutPanel_ProductList.RowCount = 2;
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35F));
            this.tableLayoutPanel_ProductList.Size = new System.Drawing.Size(510, 280);
            this.tableLayoutPanel_ProductList.TabIndex = 29;
            this.tableLayoutPanel_ProductList.MouseEnter += new System.EventHandler(this.tableLayoutPanel_ProductList_MouseEnter);
            this.tableLayoutPanel_ProductList.MouseLeave += new System.EventHandler(this.tableLayoutPanel_ProductList_MouseLeave);
            // 
            // tableLayoutPanel_CurStatus
            // 
            this.tableLayoutPanel_CurStatus.ColumnCount = 2;
            this.tableLayoutPanel_CurStatus.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            this.tableLayoutPanel_CurStatus.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_CurStatus.Location = new System.Drawing.Point(231, 180);
            this.tableLayoutPanel_CurStatus.Name = "tableLayoutPanel_CurStatus";
            this.tableLayoutPanel_CurStatus.RowCount = 1;
            this.tableLayoutPanel_CurStatus.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel_CurStatus.Size = new System.Drawing.Size(510, 30);
            this.tableLayoutPanel_CurStatus.TabIndex = 30;
            // 
            // DlgDownloadAndInstallProgress2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.tableLayoutPanel_CurStatus);
            this.Controls.Add(this.tableLayoutPanel_ProductList);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgDownloadAndInstallProgress2";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgDownloadAndInstallProgress_FormClosing);
            this.Shown += new System.EventHandler(this.DlgDownloadAndInstallProgress_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_ProductList, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_CurStatus, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
