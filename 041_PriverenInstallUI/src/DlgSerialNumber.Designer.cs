using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    partial class DlgSerialNumber
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private IPLabel label_Explanation;
        private IPLabel label_Textbox1Caption;
        private IPTextBox textBox_SerialNumber;
        private System.Windows.Forms.Button button_Change;
        private IPCheckBox checkBox_Option1;
        private IPLabel linkLabel_Hyperlink1;
        private IPLabel linkLabel_Hyperlink2;
        private IPLabel label_OptionsHeader;
        private IPCheckBox checkBox_Option2;
        private IPCheckBox checkBox_Option3;
        private IPLabel linkLabel_Footer;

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

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
			this.label_Explanation = new IPLabel();
			this.label_Textbox1Caption = new IPLabel();
			this.textBox_SerialNumber = new IPTextBox();
			this.button_Change = new System.Windows.Forms.Button();
			this.checkBox_Option1 = new IPCheckBox();
			this.linkLabel_Hyperlink1 = new IPLabel();
			this.linkLabel_Hyperlink2 = new IPLabel();
			this.label_OptionsHeader = new IPLabel();
			this.checkBox_Option2 = new IPCheckBox();
			this.checkBox_Option3 = new IPCheckBox();
			this.linkLabel_Footer = new IPLabel();
            this.SuspendLayout();
		    // 
		    // Button_Back
		    // 
		    this.button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);            
		    this.button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
		    this.button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
            // 
            // Button_Next
            // 
		    this.button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
		    this.button_Next.FlatAppearance.BorderSize = 0;
		    this.button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);            
		    this.button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);                          
            // 
			// label_Explanation
			// 
			this.label_Explanation.CSSClass = "font13 colormain bold";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.Size = new System.Drawing.Size(513, 50);
			this.label_Explanation.TabIndex = 28;
			// 
			// label_Textbox1Caption
			// 
			this.label_Textbox1Caption.CSSClass = "font13 colormain bold";
			this.label_Textbox1Caption.Location = new System.Drawing.Point(225, 207);
			this.label_Textbox1Caption.Name = "label_Textbox1Caption";
			this.label_Textbox1Caption.Size = new System.Drawing.Size(513, 20);
			this.label_Textbox1Caption.TabIndex = 29;
			// 
			// textBox_SerialNumber
			// 
			this.textBox_SerialNumber.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_SerialNumber.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.textBox_SerialNumber.IPUseCustom = false;
			this.textBox_SerialNumber.Location = new System.Drawing.Point(225, 235);
			this.textBox_SerialNumber.MaxLength = 64;
			this.textBox_SerialNumber.Name = "textBox_SerialNumber";
			this.textBox_SerialNumber.Size = new System.Drawing.Size(405, 21);
			this.textBox_SerialNumber.TabIndex = 4;
			// 
			// button_Change
			// 
            this.button_Change.BackColor = System.Drawing.Color.White;
		    this.button_Change.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
		    this.button_Change.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
		    this.button_Change.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
		    this.button_Change.FlatStyle = FlatStyle.Flat;
		    this.button_Change.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
		    this.button_Change.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.button_Change.Location = new System.Drawing.Point(638, 232);
			this.button_Change.Name = "button_Change";
			this.button_Change.Size = new System.Drawing.Size(100, 27);
			this.button_Change.TabIndex = 5;
			this.button_Change.Text = "Change";
			this.button_Change.UseVisualStyleBackColor = false;
			this.button_Change.Click += new System.EventHandler(this.button_Change_Click);
			// 
			// checkBox_Option1
			// 
			this.checkBox_Option1.AutoSize = true;
			this.checkBox_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.checkBox_Option1.IPUseCustom = false;
			this.checkBox_Option1.Location = new System.Drawing.Point(225, 173);
			this.checkBox_Option1.Name = "checkBox_Option1";
			this.checkBox_Option1.Size = new System.Drawing.Size(72, 19);
			this.checkBox_Option1.TabIndex = 6;
			this.checkBox_Option1.Text = "Option 1";
			this.checkBox_Option1.UseVisualStyleBackColor = true;
			this.checkBox_Option1.Click += new System.EventHandler(this.checkBox_Option1_Click);
			// 
			// linkLabel_Hyperlink1
			// 
			this.linkLabel_Hyperlink1.CSSClass = "font12 colormain";
			this.linkLabel_Hyperlink1.Location = new System.Drawing.Point(240, 275);
			this.linkLabel_Hyperlink1.Name = "linkLabel_Hyperlink1";
			this.linkLabel_Hyperlink1.Size = new System.Drawing.Size(450, 15);
			this.linkLabel_Hyperlink1.TabIndex = 7;
			this.linkLabel_Hyperlink1.TabStop = true;
			// 
			// linkLabel_Hyperlink2
			// 
			this.linkLabel_Hyperlink2.CSSClass = "font12 colormain";
			this.linkLabel_Hyperlink2.Location = new System.Drawing.Point(240, 295);
			this.linkLabel_Hyperlink2.Name = "linkLabel_Hyperlink2";
			this.linkLabel_Hyperlink2.Size = new System.Drawing.Size(450, 15);
			this.linkLabel_Hyperlink2.TabIndex = 8;
			this.linkLabel_Hyperlink2.TabStop = true;
			// 
			// label_OptionsHeader
			// 
			this.label_OptionsHeader.CSSClass = "font13 colormain bold";
            this.label_OptionsHeader.Location = new System.Drawing.Point(225, 320);
			this.label_OptionsHeader.Name = "label_OptionsHeader";
			this.label_OptionsHeader.Size = new System.Drawing.Size(520, 38);
			this.label_OptionsHeader.TabIndex = 35;
			// 
			// checkBox_Option2
			// 
			this.checkBox_Option2.AutoSize = true;
			this.checkBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.checkBox_Option2.IPUseCustom = false;
			this.checkBox_Option2.Location = new System.Drawing.Point(240, 360);
			this.checkBox_Option2.Name = "checkBox_Option2";
			this.checkBox_Option2.Size = new System.Drawing.Size(72, 19);
			this.checkBox_Option2.TabIndex = 9;
			this.checkBox_Option2.Text = "Option 2";
			this.checkBox_Option2.UseVisualStyleBackColor = true;
			this.checkBox_Option2.Click += new System.EventHandler(this.checkBox_Option2_Click);
			// 
			// checkBox_Option3
			// 
			this.checkBox_Option3.AutoSize = true;
			this.checkBox_Option3.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option3.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.checkBox_Option3.IPUseCustom = false;
			this.checkBox_Option3.Location = new System.Drawing.Point(240, 390);
			this.checkBox_Option3.Name = "checkBox_Option3";
			this.checkBox_Option3.Size = new System.Drawing.Size(72, 19);
			this.checkBox_Option3.TabIndex = 10;
			this.checkBox_Option3.Text = "Option 3";
			this.checkBox_Option3.UseVisualStyleBackColor = true;
			this.checkBox_Option3.Click += new System.EventHandler(this.checkBox_Option3_Click);
			// 
			// linkLabel_Footer
			// 
			this.linkLabel_Footer.CSSClass = "font12 colormain";
			this.linkLabel_Footer.Location = new System.Drawing.Point(225, 420);
			this.linkLabel_Footer.Name = "linkLabel_Footer";
			this.linkLabel_Footer.Size = new System.Drawing.Size(513, 60);
			this.linkLabel_Footer.TabIndex = 11;
			this.linkLabel_Footer.TabStop = true;
			// 
			// DlgSerialNumber
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.linkLabel_Footer);
			this.Controls.Add(this.checkBox_Option3);
			this.Controls.Add(this.checkBox_Option2);
			this.Controls.Add(this.label_OptionsHeader);
			this.Controls.Add(this.linkLabel_Hyperlink1);
			this.Controls.Add(this.linkLabel_Hyperlink2);
			this.Controls.Add(this.checkBox_Option1);
			this.Controls.Add(this.button_Change);
			this.Controls.Add(this.textBox_SerialNumber);
			this.Controls.Add(this.label_Textbox1Caption);
			this.Controls.Add(this.label_Explanation);
			this.Name = "DlgSerialNumber";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSerialNumber_FormClosing);
			this.Shown += new System.EventHandler(this.DlgSerialNumber_Shown);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
			this.Controls.SetChildIndex(this.textBox_SerialNumber, 0);
			this.Controls.SetChildIndex(this.button_Change, 0);
			this.Controls.SetChildIndex(this.checkBox_Option1, 0);
			this.Controls.SetChildIndex(this.linkLabel_Hyperlink1, 0);
			this.Controls.SetChildIndex(this.linkLabel_Hyperlink2, 0);
			this.Controls.SetChildIndex(this.label_OptionsHeader, 0);
			this.Controls.SetChildIndex(this.checkBox_Option2, 0);
			this.Controls.SetChildIndex(this.checkBox_Option3, 0);
			this.Controls.SetChildIndex(this.linkLabel_Footer, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
        }

        #endregion
    }
}
