namespace Priveren.InstallUI
{
    partial class Dlg3RadioButtons
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Windows Form Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.groupBox_Options = new System.Windows.Forms.GroupBox();
            this.radioButton_Option3 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.radioButton_Option1 = new IPRadioButton();
            this.label_GroupBox1Description = new IPLabel();
            this.groupBox_Options.SuspendLayout();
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
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 100);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // groupBox_Options
            // 
            this.groupBox_Options.Controls.Add(this.radioButton_Option3);
            this.groupBox_Options.Controls.Add(this.radioButton_Option2);
            this.groupBox_Options.Controls.Add(this.radioButton_Option1);
            this.groupBox_Options.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox_Options.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.groupBox_Options.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.groupBox_Options.Location = new System.Drawing.Point(225, 238);
            this.groupBox_Options.Margin = new System.Windows.Forms.Padding(0);
            this.groupBox_Options.Name = "groupBox_Options";
            this.groupBox_Options.Padding = new System.Windows.Forms.Padding(0);
            this.groupBox_Options.Size = new System.Drawing.Size(513, 230);
            this.groupBox_Options.TabIndex = 18;
            this.groupBox_Options.TabStop = false;
            this.groupBox_Options.Text = "Group box 1";
            // 
            // radioButton_Option3
            // 
            this.radioButton_Option3.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option3.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPUseCustom = false;
            this.radioButton_Option3.Location = new System.Drawing.Point(45, 160);
            this.radioButton_Option3.Name = "radioButton_Option3";
            this.radioButton_Option3.Size = new System.Drawing.Size(390, 50);
            this.radioButton_Option3.TabIndex = 6;
            this.radioButton_Option3.TabStop = true;
            this.radioButton_Option3.Text = "Option 3";
            this.radioButton_Option3.UseVisualStyleBackColor = true;
            this.radioButton_Option3.Click += new System.EventHandler(this.radioButton_Option3_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(45, 95);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(390, 50);
            this.radioButton_Option2.TabIndex = 5;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(45, 30);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(390, 50);
            this.radioButton_Option1.TabIndex = 4;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // label_GroupBox1Description
            // 
            this.label_GroupBox1Description.CSSClass = "font14 colormain";
            this.label_GroupBox1Description.Location = new System.Drawing.Point(225, 220);
            this.label_GroupBox1Description.Name = "label_GroupBox1Description";
            this.label_GroupBox1Description.Size = new System.Drawing.Size(513, 16);
            this.label_GroupBox1Description.TabIndex = 19;
            this.label_GroupBox1Description.Text = "Group box 1 description";
            this.label_GroupBox1Description.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // Dlg3RadioButtons
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_GroupBox1Description);
            this.Controls.Add(this.groupBox_Options);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg3RadioButtons";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.groupBox_Options, 0);
            this.Controls.SetChildIndex(this.label_GroupBox1Description, 0);
            this.groupBox_Options.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private IPLabel label_Explanation;
        private System.Windows.Forms.GroupBox groupBox_Options;
        private IPLabel label_GroupBox1Description;
        private IPRadioButton radioButton_Option2;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option3;
    }
}
