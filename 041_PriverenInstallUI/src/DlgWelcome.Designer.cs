namespace Priveren.InstallUI
{
    partial class DlgWelcome
    {
        private System.ComponentModel.IContainer components = null;

        private IPLabel label_Heading2;
        private IPLabel label_Explanation;
        private IPLabel linkLabel_Link1;
        private IPLabel linkLabel_Link2;
        private IPCheckBox checkBox_Option1;
        private IPLabel label_Option1Comment;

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
            this.label_Heading2 = new Priveren.InstallUI.IPLabel();
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.linkLabel_Link1 = new Priveren.InstallUI.IPLabel();
            this.linkLabel_Link2 = new Priveren.InstallUI.IPLabel();
            this.checkBox_Option1 = new Priveren.InstallUI.IPCheckBox();
            this.label_Option1Comment = new Priveren.InstallUI.IPLabel();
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
            // label_Heading2
            // 
            this.label_Heading2.CSSClass = "font12 colormain bold";
            this.label_Heading2.Location = new System.Drawing.Point(225, 113);
            this.label_Heading2.Margin = new System.Windows.Forms.Padding(0);
            this.label_Heading2.Name = "label_Heading2";
            this.label_Heading2.Size = new System.Drawing.Size(513, 45);
            this.label_Heading2.TabIndex = 8;
            this.label_Heading2.Text = "Heading 2";
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 163);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 120);
            this.label_Explanation.TabIndex = 9;
            this.label_Explanation.Text = "Explanation";
            // 
            // linkLabel_Link1
            // 
            this.linkLabel_Link1.CSSClass = "font12 colormain";
            this.linkLabel_Link1.Location = new System.Drawing.Point(225, 304);
            this.linkLabel_Link1.Name = "linkLabel_Link1";
            this.linkLabel_Link1.Size = new System.Drawing.Size(513, 20);
            this.linkLabel_Link1.TabIndex = 10;
            this.linkLabel_Link1.TabStop = true;
            this.linkLabel_Link1.Text = "link 1";
            // 
            // linkLabel_Link2
            // 
            this.linkLabel_Link2.CSSClass = "font12 colormain";
            this.linkLabel_Link2.Location = new System.Drawing.Point(225, 344);
            this.linkLabel_Link2.Name = "linkLabel_Link2";
            this.linkLabel_Link2.Size = new System.Drawing.Size(513, 20);
            this.linkLabel_Link2.TabIndex = 11;
            this.linkLabel_Link2.TabStop = true;
            this.linkLabel_Link2.Text = "link 2";
            // 
            // checkBox_Option1
            // 
            this.checkBox_Option1.Font = new System.Drawing.Font("Arial", 12.0f, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.checkBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.checkBox_Option1.IPUseCustom = false;
            this.checkBox_Option1.Location = new System.Drawing.Point(225, 407);
            this.checkBox_Option1.Name = "checkBox_Option1";
            this.checkBox_Option1.Size = new System.Drawing.Size(513, 17);
            this.checkBox_Option1.TabIndex = 12;
            this.checkBox_Option1.Text = "Option 1";
            this.checkBox_Option1.UseVisualStyleBackColor = true;
            this.checkBox_Option1.Click += new System.EventHandler(this.checkBox_Option1_Click);
            // 
            // label_Option1Comment
            // 
            this.label_Option1Comment.CSSClass = "font12 colormain";
            this.label_Option1Comment.Location = new System.Drawing.Point(240, 430);
            this.label_Option1Comment.Name = "label_Option1Comment";
            this.label_Option1Comment.Size = new System.Drawing.Size(498, 56);
            this.label_Option1Comment.TabIndex = 13;
            this.label_Option1Comment.Text = "Option 1 Description";
            // 
            // DlgWelcome
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_Option1Comment);
            this.Controls.Add(this.checkBox_Option1);
            this.Controls.Add(this.linkLabel_Link2);
            this.Controls.Add(this.linkLabel_Link1);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.label_Heading2);
            this.Name = "DlgWelcome";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Heading2, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.linkLabel_Link1, 0);
            this.Controls.SetChildIndex(this.linkLabel_Link2, 0);
            this.Controls.SetChildIndex(this.checkBox_Option1, 0);
            this.Controls.SetChildIndex(this.label_Option1Comment, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
