namespace Priveren.InstallUI
{
    partial class DlgWelcome4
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
            this.label_Explanation = new IPLabel();
            this.radioButton_Option1 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.label_Option1Description = new IPLabel();
            this.label_Option2Description = new IPLabel();
            this.label_OptionsHeading = new IPLabel();
            this.linkLabel_Link1 = new IPLabel();
            this.label_Explanation2 = new IPLabel();
            this.label_Graphic1Caption = new IPLabel();
            this.label_Graphic1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(5, 63, 95);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(202, 213, 216);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(5, 63, 95);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 60);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 50);
            this.label_Explanation.TabIndex = 29;
            this.label_Explanation.TabStop = true;
            this.label_Explanation.Text = "Explanation";
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.BackColor = System.Drawing.Color.Transparent;
            this.radioButton_Option1.CheckAlign = System.Drawing.ContentAlignment.TopLeft;
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 340);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(513, 45);
            this.radioButton_Option1.TabIndex = 4;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.radioButton_Option1.UseVisualStyleBackColor = false;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.BackColor = System.Drawing.Color.Transparent;
            this.radioButton_Option2.CheckAlign = System.Drawing.ContentAlignment.TopLeft;
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 400);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(513, 45);
            this.radioButton_Option2.TabIndex = 5;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.TextAlign = System.Drawing.ContentAlignment.TopLeft;
            this.radioButton_Option2.UseVisualStyleBackColor = false;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // label_Option1Description
            // 
            this.label_Option1Description.CSSClass = "font12 colormain";
            this.label_Option1Description.Location = new System.Drawing.Point(240, 365);
            this.label_Option1Description.Name = "label_Option1Description";
            this.label_Option1Description.Size = new System.Drawing.Size(498, 25);
            this.label_Option1Description.TabIndex = 32;
            this.label_Option1Description.Text = "Option 1 description";
            // 
            // label_Option2Description
            // 
            this.label_Option2Description.CSSClass = "font12 colormain";
            this.label_Option2Description.Location = new System.Drawing.Point(240, 425);
            this.label_Option2Description.Name = "label_Option2Description";
            this.label_Option2Description.Size = new System.Drawing.Size(498, 25);
            this.label_Option2Description.TabIndex = 33;
            this.label_Option2Description.Text = "Option 2 description";
            // 
            // label_OptionsHeading
            // 
            this.label_OptionsHeading.CSSClass = "font13 colormain";
            this.label_OptionsHeading.Location = new System.Drawing.Point(225, 315);
            this.label_OptionsHeading.Name = "label_OptionsHeading";
            this.label_OptionsHeading.Size = new System.Drawing.Size(513, 20);
            this.label_OptionsHeading.TabIndex = 34;
            this.label_OptionsHeading.Text = "Options heading";
            // 
            // linkLabel_Link1
            // 
            this.linkLabel_Link1.CSSClass = "font12 colormain";
            this.linkLabel_Link1.Location = new System.Drawing.Point(225, 450);
            this.linkLabel_Link1.Name = "linkLabel_Link1";
            this.linkLabel_Link1.Size = new System.Drawing.Size(513, 20);
            this.linkLabel_Link1.TabIndex = 6;
            this.linkLabel_Link1.TabStop = true;
            this.linkLabel_Link1.Text = "Link 1";
            // 
            // label_Explanation2
            // 
            this.label_Explanation2.CSSClass = "font11 colormain";
            this.label_Explanation2.Location = new System.Drawing.Point(225, 112);
            this.label_Explanation2.Name = "label_Explanation2";
            this.label_Explanation2.Size = new System.Drawing.Size(513, 40);
            this.label_Explanation2.TabIndex = 35;
            this.label_Explanation2.Text = "Explanation2";
            // 
            // label_Graphic1Caption
            // 
            this.label_Graphic1Caption.CSSClass = "font13 colormain bold";
            this.label_Graphic1Caption.Location = new System.Drawing.Point(225, 165);
            this.label_Graphic1Caption.Name = "label_Graphic1Caption";
            this.label_Graphic1Caption.Size = new System.Drawing.Size(513, 15);
            this.label_Graphic1Caption.TabIndex = 36;
            this.label_Graphic1Caption.Text = "Graphic Caption";
            // 
            // label_Graphic1
            // 
            this.label_Graphic1.ImageAlign = System.Drawing.ContentAlignment.TopLeft;
            this.label_Graphic1.Location = new System.Drawing.Point(225, 180);
            this.label_Graphic1.Name = "label_Graphic1";
            this.label_Graphic1.Size = new System.Drawing.Size(513, 120);
            this.label_Graphic1.TabIndex = 37;
            // 
            // DlgWelcome4
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.label_Graphic1);
            this.Controls.Add(this.label_Graphic1Caption);
            this.Controls.Add(this.label_Explanation2);
            this.Controls.Add(this.linkLabel_Link1);
            this.Controls.Add(this.label_OptionsHeading);
            this.Controls.Add(this.label_Option2Description);
            this.Controls.Add(this.label_Option1Description);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgWelcome4";
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Option1Description, 0);
            this.Controls.SetChildIndex(this.label_Option2Description, 0);
            this.Controls.SetChildIndex(this.label_OptionsHeading, 0);
            this.Controls.SetChildIndex(this.linkLabel_Link1, 0);
            this.Controls.SetChildIndex(this.label_Explanation2, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Graphic1Caption, 0);
            this.Controls.SetChildIndex(this.label_Graphic1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPLabel label_Explanation;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private IPLabel label_Option1Description;
        private IPLabel label_Option2Description;
        private IPLabel label_OptionsHeading;
        private IPLabel linkLabel_Link1;
        private IPLabel label_Explanation2;
        private IPLabel label_Graphic1Caption;
        private System.Windows.Forms.Label label_Graphic1;
    }
}
