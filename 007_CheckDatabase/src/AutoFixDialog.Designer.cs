namespace CheckDatabase
{
    partial class AutoFixDialog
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
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.label1 = new System.Windows.Forms.Label();
            this.lblAutoFixProgress = new System.Windows.Forms.Label();
            this.btnAutoFixCancel = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // progressBar1
            // 
            this.progressBar1.Location = new System.Drawing.Point(12, 25);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(335, 23);
            this.progressBar1.TabIndex = 0;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(48, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Progress";
            // 
            // lblAutoFixProgress
            // 
            this.lblAutoFixProgress.AutoSize = true;
            this.lblAutoFixProgress.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblAutoFixProgress.Location = new System.Drawing.Point(12, 51);
            this.lblAutoFixProgress.Name = "lblAutoFixProgress";
            this.lblAutoFixProgress.Size = new System.Drawing.Size(124, 13);
            this.lblAutoFixProgress.TabIndex = 2;
            this.lblAutoFixProgress.Text = "Updating record X of Y...";
            // 
            // btnAutoFixCancel
            // 
            this.btnAutoFixCancel.Location = new System.Drawing.Point(272, 77);
            this.btnAutoFixCancel.Name = "btnAutoFixCancel";
            this.btnAutoFixCancel.Size = new System.Drawing.Size(75, 23);
            this.btnAutoFixCancel.TabIndex = 3;
            this.btnAutoFixCancel.Text = "Cancel";
            this.btnAutoFixCancel.UseVisualStyleBackColor = true;
            this.btnAutoFixCancel.Click += new System.EventHandler(this.btnAutoFixCancel_Click);
            // 
            // AutoFixDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(359, 112);
            this.Controls.Add(this.btnAutoFixCancel);
            this.Controls.Add(this.lblAutoFixProgress);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.progressBar1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AutoFixDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Updating Database";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.ProgressBar progressBar1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label lblAutoFixProgress;
        private System.Windows.Forms.Button btnAutoFixCancel;
    }
}
