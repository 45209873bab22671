namespace Priveren.InstallUI
{
    partial class DlgUninstallSurvey 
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
            this.ipTextBox_GeneralComment = new IPTextBox();
            this.tableLayoutPanel_UninstallReasons = new System.Windows.Forms.TableLayoutPanel();
            this.ipLabel_UninstallReasonsCaption = new IPLabel();
            this.ipLabel_GeneralCommentCaption = new IPLabel();
            this.ipLabel_Explanation = new IPLabel();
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
            // ipTextBox_GeneralComment
            // 
            this.ipTextBox_GeneralComment.IPUseCustom = false;
            this.ipTextBox_GeneralComment.Location = new System.Drawing.Point(225, 418);
            this.ipTextBox_GeneralComment.MaxLength = 250;
            this.ipTextBox_GeneralComment.Multiline = true;
            this.ipTextBox_GeneralComment.Name = "ipTextBox_GeneralComment";
            this.ipTextBox_GeneralComment.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.ipTextBox_GeneralComment.Size = new System.Drawing.Size(520, 72);
            this.ipTextBox_GeneralComment.TabIndex = 14;
            this.ipTextBox_GeneralComment.TextChanged += new System.EventHandler(this.ipTextBox_GeneralComment_TextChanged);
            this.ipTextBox_GeneralComment.MouseEnter += new System.EventHandler(this.ipTextBox_GeneralComment_MouseEnter);
            // 
            // tableLayoutPanel_UninstallReasons
            // 
            this.tableLayoutPanel_UninstallReasons.ColumnCount = 2;
            this.tableLayoutPanel_UninstallReasons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_UninstallReasons.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_UninstallReasons.Location = new System.Drawing.Point(225, 185);
            this.tableLayoutPanel_UninstallReasons.Margin = new System.Windows.Forms.Padding(0);
            this.tableLayoutPanel_UninstallReasons.Name = "tableLayoutPanel_UninstallReasons";
            this.tableLayoutPanel_UninstallReasons.RowCount = 2;
            this.tableLayoutPanel_UninstallReasons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_UninstallReasons.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_UninstallReasons.Size = new System.Drawing.Size(520, 205);
            this.tableLayoutPanel_UninstallReasons.TabIndex = 34;
            this.tableLayoutPanel_UninstallReasons.MouseEnter += new System.EventHandler(this.tableLayoutPanel_UninstallReasons_MouseEnter);
            this.tableLayoutPanel_UninstallReasons.MouseLeave += new System.EventHandler(this.tableLayoutPanel_UninstallReasons_MouseLeave);
            // 
            // ipLabel_UninstallReasonsCaption
            // 
            this.ipLabel_UninstallReasonsCaption.AllowWebBrowserDrop = false;
            this.ipLabel_UninstallReasonsCaption.CSSClass = "font12 colormain";
            this.ipLabel_UninstallReasonsCaption.CSSDivClass = "";
            this.ipLabel_UninstallReasonsCaption.Location = new System.Drawing.Point(225, 147);
            this.ipLabel_UninstallReasonsCaption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_UninstallReasonsCaption.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_UninstallReasonsCaption.Name = "ipLabel_UninstallReasonsCaption";
            this.ipLabel_UninstallReasonsCaption.ScriptErrorsSuppressed = true;
            this.ipLabel_UninstallReasonsCaption.ScrollBarsEnabled = false;
            this.ipLabel_UninstallReasonsCaption.Size = new System.Drawing.Size(520, 36);
            this.ipLabel_UninstallReasonsCaption.TabIndex = 35;
            this.ipLabel_UninstallReasonsCaption.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // ipLabel_GeneralCommentCaption
            // 
            this.ipLabel_GeneralCommentCaption.AllowWebBrowserDrop = false;
            this.ipLabel_GeneralCommentCaption.CSSClass = "font12 colormain";
            this.ipLabel_GeneralCommentCaption.CSSDivClass = "";
            this.ipLabel_GeneralCommentCaption.Location = new System.Drawing.Point(225, 396);
            this.ipLabel_GeneralCommentCaption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_GeneralCommentCaption.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_GeneralCommentCaption.Name = "ipLabel_GeneralCommentCaption";
            this.ipLabel_GeneralCommentCaption.ScriptErrorsSuppressed = true;
            this.ipLabel_GeneralCommentCaption.ScrollBarsEnabled = false;
            this.ipLabel_GeneralCommentCaption.Size = new System.Drawing.Size(520, 20);
            this.ipLabel_GeneralCommentCaption.TabIndex = 36;
            this.ipLabel_GeneralCommentCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // ipLabel_Explanation
            // 
            this.ipLabel_Explanation.AllowWebBrowserDrop = false;
            this.ipLabel_Explanation.CSSClass = "font12 colormain";
            this.ipLabel_Explanation.CSSDivClass = "";
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 108);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(520, 35);
            this.ipLabel_Explanation.TabIndex = 37;
            this.ipLabel_Explanation.VerticalTextAlign = IPLabel.TextAlign.center;
            // 
            // DlgUninstallSurvey
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Controls.Add(this.ipLabel_GeneralCommentCaption);
            this.Controls.Add(this.ipLabel_UninstallReasonsCaption);
            this.Controls.Add(this.tableLayoutPanel_UninstallReasons);
            this.Controls.Add(this.ipTextBox_GeneralComment);
            this.Name = "DlgUninstallSurvey";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgUninstallSurvey_FormClosing);
            this.Shown += new System.EventHandler(this.DlgUninstallSurvey_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipTextBox_GeneralComment, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_UninstallReasons, 0);
            this.Controls.SetChildIndex(this.ipLabel_UninstallReasonsCaption, 0);
            this.Controls.SetChildIndex(this.ipLabel_GeneralCommentCaption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPTextBox ipTextBox_GeneralComment;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_UninstallReasons;
        private IPLabel ipLabel_UninstallReasonsCaption;
        private IPLabel ipLabel_GeneralCommentCaption;
        private IPLabel ipLabel_Explanation;
    }
}
