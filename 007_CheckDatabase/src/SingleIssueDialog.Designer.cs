namespace CheckDatabase
{
    partial class SingleIssueDialog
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
            this.lblTable = new System.Windows.Forms.Label();
            this.txtTable = new System.Windows.Forms.TextBox();
            this.lblColumn = new System.Windows.Forms.Label();
            this.txtColumn = new System.Windows.Forms.TextBox();
            this.lblRecordId = new System.Windows.Forms.Label();
            this.txtRecordId = new System.Windows.Forms.TextBox();
            this.lblLengths = new System.Windows.Forms.Label();
            this.txtLengths = new System.Windows.Forms.TextBox();
            this.lblData = new System.Windows.Forms.Label();
            this.txtData = new System.Windows.Forms.TextBox();
            this.lblFixedData = new System.Windows.Forms.Label();
            this.txtFixedData = new System.Windows.Forms.TextBox();
            this.btnFix = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // lblTable
            // 
            this.lblTable.AutoSize = true;
            this.lblTable.Location = new System.Drawing.Point(12, 15);
            this.lblTable.Name = "lblTable";
            this.lblTable.Size = new System.Drawing.Size(37, 13);
            this.lblTable.TabIndex = 0;
            this.lblTable.Text = "Table:";
            // 
            // txtTable
            // 
            this.txtTable.Location = new System.Drawing.Point(110, 12);
            this.txtTable.Name = "txtTable";
            this.txtTable.ReadOnly = true;
            this.txtTable.Size = new System.Drawing.Size(330, 20);
            this.txtTable.TabIndex = 1;
            // 
            // lblColumn
            // 
            this.lblColumn.AutoSize = true;
            this.lblColumn.Location = new System.Drawing.Point(12, 41);
            this.lblColumn.Name = "lblColumn";
            this.lblColumn.Size = new System.Drawing.Size(45, 13);
            this.lblColumn.TabIndex = 2;
            this.lblColumn.Text = "Column:";
            // 
            // txtColumn
            // 
            this.txtColumn.Location = new System.Drawing.Point(110, 38);
            this.txtColumn.Name = "txtColumn";
            this.txtColumn.ReadOnly = true;
            this.txtColumn.Size = new System.Drawing.Size(330, 20);
            this.txtColumn.TabIndex = 3;
            // 
            // lblRecordId
            // 
            this.lblRecordId.AutoSize = true;
            this.lblRecordId.Location = new System.Drawing.Point(12, 67);
            this.lblRecordId.Name = "lblRecordId";
            this.lblRecordId.Size = new System.Drawing.Size(59, 13);
            this.lblRecordId.TabIndex = 4;
            this.lblRecordId.Text = "Record ID:";
            // 
            // txtRecordId
            // 
            this.txtRecordId.Location = new System.Drawing.Point(110, 64);
            this.txtRecordId.Name = "txtRecordId";
            this.txtRecordId.ReadOnly = true;
            this.txtRecordId.Size = new System.Drawing.Size(330, 20);
            this.txtRecordId.TabIndex = 5;
            // 
            // lblLengths
            // 
            this.lblLengths.AutoSize = true;
            this.lblLengths.Location = new System.Drawing.Point(12, 93);
            this.lblLengths.Name = "lblLengths";
            this.lblLengths.Size = new System.Drawing.Size(69, 13);
            this.lblLengths.TabIndex = 6;
            this.lblLengths.Text = "Data length:";
            // 
            // txtLengths
            // 
            this.txtLengths.Location = new System.Drawing.Point(110, 90);
            this.txtLengths.Name = "txtLengths";
            this.txtLengths.ReadOnly = true;
            this.txtLengths.Size = new System.Drawing.Size(330, 20);
            this.txtLengths.TabIndex = 7;
            // 
            // lblData
            // 
            this.lblData.AutoSize = true;
            this.lblData.Location = new System.Drawing.Point(12, 119);
            this.lblData.Name = "lblData";
            this.lblData.Size = new System.Drawing.Size(74, 13);
            this.lblData.TabIndex = 8;
            this.lblData.Text = "Current value:";
            // 
            // txtData
            // 
            this.txtData.Location = new System.Drawing.Point(110, 116);
            this.txtData.Multiline = true;
            this.txtData.Name = "txtData";
            this.txtData.ReadOnly = true;
            this.txtData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtData.Size = new System.Drawing.Size(330, 80);
            this.txtData.TabIndex = 9;
            // 
            // lblFixedData
            // 
            this.lblFixedData.AutoSize = true;
            this.lblFixedData.Location = new System.Drawing.Point(12, 205);
            this.lblFixedData.Name = "lblFixedData";
            this.lblFixedData.Size = new System.Drawing.Size(84, 13);
            this.lblFixedData.TabIndex = 10;
            this.lblFixedData.Text = "Value after fix:";
            // 
            // txtFixedData
            // 
            this.txtFixedData.Location = new System.Drawing.Point(110, 202);
            this.txtFixedData.Multiline = true;
            this.txtFixedData.Name = "txtFixedData";
            this.txtFixedData.ReadOnly = true;
            this.txtFixedData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtFixedData.Size = new System.Drawing.Size(330, 80);
            this.txtFixedData.TabIndex = 11;
            // 
            // btnFix
            // 
            this.btnFix.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnFix.Location = new System.Drawing.Point(284, 292);
            this.btnFix.Name = "btnFix";
            this.btnFix.Size = new System.Drawing.Size(75, 23);
            this.btnFix.TabIndex = 12;
            this.btnFix.Text = "Fix Record";
            this.btnFix.UseVisualStyleBackColor = true;
            // 
            // btnClose
            // 
            this.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnClose.Location = new System.Drawing.Point(365, 292);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 13;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            // 
            // SingleIssueDialog
            // 
            this.AcceptButton = this.btnFix;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnClose;
            this.ClientSize = new System.Drawing.Size(452, 327);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.btnFix);
            this.Controls.Add(this.txtFixedData);
            this.Controls.Add(this.lblFixedData);
            this.Controls.Add(this.txtData);
            this.Controls.Add(this.lblData);
            this.Controls.Add(this.txtLengths);
            this.Controls.Add(this.lblLengths);
            this.Controls.Add(this.txtRecordId);
            this.Controls.Add(this.lblRecordId);
            this.Controls.Add(this.txtColumn);
            this.Controls.Add(this.lblColumn);
            this.Controls.Add(this.txtTable);
            this.Controls.Add(this.lblTable);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SingleIssueDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Database Issue";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lblTable;
        private System.Windows.Forms.TextBox txtTable;
        private System.Windows.Forms.Label lblColumn;
        private System.Windows.Forms.TextBox txtColumn;
        private System.Windows.Forms.Label lblRecordId;
        private System.Windows.Forms.TextBox txtRecordId;
        private System.Windows.Forms.Label lblLengths;
        private System.Windows.Forms.TextBox txtLengths;
        private System.Windows.Forms.Label lblData;
        private System.Windows.Forms.TextBox txtData;
        private System.Windows.Forms.Label lblFixedData;
        private System.Windows.Forms.TextBox txtFixedData;
        private System.Windows.Forms.Button btnFix;
        private System.Windows.Forms.Button btnClose;
    }
}
