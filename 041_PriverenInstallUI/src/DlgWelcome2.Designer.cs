namespace Priveren.InstallUI
{
    partial class DlgWelcome2
    {
        private System.ComponentModel.IContainer components = null;

        private IPLabel label_Heading2;
        private IPLabel label_Explanation;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private IPLabel label_Option1Description;
        private IPLabel label_Option2Description;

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
            this.radioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
            this.radioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
            this.label_Option1Description = new Priveren.InstallUI.IPLabel();
            this.label_Option2Description = new Priveren.InstallUI.IPLabel();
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
            this.label_Heading2.TabIndex = 28;
            this.label_Heading2.Text = "Heading 2";
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 163);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 90);
            this.label_Explanation.TabIndex = 29;
            this.label_Explanation.Text = "Explanation";
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.AutoSize = true;
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13.0f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 273);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(79, 20);
            this.radioButton_Option1.TabIndex = 30;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.AutoSize = true;
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13.0f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 378);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(79, 20);
            this.radioButton_Option2.TabIndex = 31;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // label_Option1Description
            // 
            this.label_Option1Description.CSSClass = "font12 colormain";
            this.label_Option1Description.Location = new System.Drawing.Point(240, 303);
            this.label_Option1Description.Name = "label_Option1Description";
            this.label_Option1Description.Size = new System.Drawing.Size(498, 65);
            this.label_Option1Description.TabIndex = 32;
            this.label_Option1Description.Text = "Option 1 description";
            // 
            // label_Option2Description
            // 
            this.label_Option2Description.CSSClass = "font12 colormain";
            this.label_Option2Description.Location = new System.Drawing.Point(240, 408);
            this.label_Option2Description.Name = "label_Option2Description";
            this.label_Option2Description.Size = new System.Drawing.Size(498, 65);
            this.label_Option2Description.TabIndex = 33;
            this.label_Option2Description.Text = "Option 2 description";
            // 
            // DlgWelcome2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_Option2Description);
            this.Controls.Add(this.label_Option1Description);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.label_Heading2);
            this.Name = "DlgWelcome2";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Heading2, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.label_Option1Description, 0);
            this.Controls.SetChildIndex(this.label_Option2Description, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
