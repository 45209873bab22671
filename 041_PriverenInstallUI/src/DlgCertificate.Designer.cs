using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgCertificate : Dlg_Template
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private IPLabel linkLabel_Explanation;
        
        private IPLabel label_OptionsHeading;
        
        private IPRadioButton radioButton_Option3;
        private IPTextBox textBox_Option3;
        private System.Windows.Forms.Button button_Option3;
        private IPLabel label_Option3Description;
        
        private IPRadioButton radioButton_Option1;
        private IPLabel label_Option1Description;
        
        private IPRadioButton radioButton_Option2;
        private System.Windows.Forms.ComboBox comboBox_Option2;

        private IPLabel label_Option1TextboxCaption;
        private IPTextBox textBox_Option1; 
        private System.Windows.Forms.Button button_Option2;
        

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
            linkLabel_Explanation = new IPLabel();
            label_OptionsHeading = new IPLabel();
            radioButton_Option3 = new IPRadioButton();
            textBox_Option3 = new IPTextBox();
            button_Option3 = new System.Windows.Forms.Button();
            label_Option3Description = new IPLabel();
            radioButton_Option1 = new IPRadioButton();
            label_Option1Description = new IPLabel();
            radioButton_Option2 = new IPRadioButton();
            comboBox_Option2 = new ComboBox();
            label_Option1TextboxCaption = new IPLabel();
            textBox_Option1 = new IPTextBox();
            button_Option2 = new System.Windows.Forms.Button();
            SuspendLayout();
            button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
            button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
            button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
            button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
            button_Next.FlatAppearance.BorderSize = 0;
            button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);
            button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);
            // 
            // linkLabel_Explanation
            // 
            linkLabel_Explanation.CSSClass = "font12 colormain";
            linkLabel_Explanation.Location = new Point(225, 114);
            linkLabel_Explanation.Name = "linkLabel_Explanation";
            linkLabel_Explanation.Size = new Size(513, 50);
            linkLabel_Explanation.TabIndex = 28;
            linkLabel_Explanation.TabStop = true;
            linkLabel_Explanation.Text = "Explanation";
            // 
            // label_OptionsHeading
            // 
            label_OptionsHeading.CSSClass = "font14 colormain";
            label_OptionsHeading.Location = new Point(225, 179);
            label_OptionsHeading.Name = "label_OptionsHeading";
            label_OptionsHeading.Size = new Size(513, 20);
            label_OptionsHeading.TabIndex = 29;
            label_OptionsHeading.Text = "Options heading";
            // 
            // radioButton_Option3
            // 
            radioButton_Option3.Font = new Font("Arial", 13F, FontStyle.Bold, GraphicsUnit.Pixel);
            radioButton_Option3.ForeColor = Color.FromArgb(79, 80, 81);
            radioButton_Option3.IPBorderColor = Color.Empty;
            radioButton_Option3.IPOffColor = Color.Empty;
            radioButton_Option3.IPOnColor = Color.Empty;
            radioButton_Option3.IPUseCustom = false;
            radioButton_Option3.Location = new Point(225, 399);
            radioButton_Option3.Name = "radioButton_Option3";
            radioButton_Option3.Size = new Size(513, 20);
            radioButton_Option3.TabIndex = 9;
            radioButton_Option3.TabStop = true;
            radioButton_Option3.Text = "Option 3 (select existing cert file)";
            radioButton_Option3.UseVisualStyleBackColor = true;
            radioButton_Option3.Click += new System.EventHandler(radioButton_Option3_Click);
            // 
            // textBox_Option3
            // 
            textBox_Option3.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Option3.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Option3.IPUseCustom = false;
            textBox_Option3.Location = new Point(240, 424);
            textBox_Option3.MaxLength = 1023;
            textBox_Option3.Name = "textBox_Option3";
            textBox_Option3.Size = new Size(388, 21);
            textBox_Option3.TabIndex = 10;
            // 
            // button_Option3
            // 
            button_Option3.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            button_Option3.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            button_Option3.ForeColor = Color.FromArgb(79, 80, 81);
            button_Option3.Location = new Point(638, 422);
            button_Option3.Margin = new System.Windows.Forms.Padding(1);
            button_Option3.Name = "button_Option3";
            button_Option3.Size = new Size(100, 26);
            button_Option3.TabIndex = 11;
            button_Option3.Text = "Browse...";
            button_Option3.UseVisualStyleBackColor = false;
            button_Option3.Click += new System.EventHandler(button_Option3_Click);
            // 
            // label_Option3Description
            // 
            label_Option3Description.CSSClass = "font12 colormain";
            label_Option3Description.Location = new Point(240, 454);
            label_Option3Description.Name = "label_Option3Description";
            label_Option3Description.Size = new Size(498, 35);
            label_Option3Description.TabIndex = 41;
            label_Option3Description.Text = "Option 3 description";
            // 
            // radioButton_Option1
            // 
            radioButton_Option1.Font = new Font("Arial", 13F, FontStyle.Bold, GraphicsUnit.Pixel);
            radioButton_Option1.ForeColor = Color.FromArgb(79, 80, 81);
            radioButton_Option1.IPBorderColor = Color.Empty;
            radioButton_Option1.IPOffColor = Color.Empty;
            radioButton_Option1.IPOnColor = Color.Empty;
            radioButton_Option1.IPUseCustom = false;
            radioButton_Option1.Location = new Point(225, 204);
            radioButton_Option1.Name = "radioButton_Option1";
            radioButton_Option1.Size = new Size(513, 20);
            radioButton_Option1.TabIndex = 4;
            radioButton_Option1.TabStop = true;
            radioButton_Option1.Text = "Option 1 (new self-signed cert)";
            radioButton_Option1.UseVisualStyleBackColor = true;
            radioButton_Option1.Click += new System.EventHandler(radioButton_Option1_Click);
            // 
            // label_Option1Description
            // 
            label_Option1Description.CSSClass = "font12 colormain";
            label_Option1Description.Location = new Point(240, 279);
            label_Option1Description.Name = "label_Option1Description";
            label_Option1Description.Size = new Size(498, 35);
            label_Option1Description.TabIndex = 43;
            label_Option1Description.Text = "Option 1 description";
            // 
            // radioButton_Option2
            // 
            radioButton_Option2.Font = new Font("Arial", 13F, FontStyle.Bold, GraphicsUnit.Pixel);
            radioButton_Option2.ForeColor = Color.FromArgb(79, 80, 81);
            radioButton_Option2.IPBorderColor = Color.Empty;
            radioButton_Option2.IPOffColor = Color.Empty;
            radioButton_Option2.IPOnColor = Color.Empty;
            radioButton_Option2.IPUseCustom = false;
            radioButton_Option2.Location = new Point(225, 324);
            radioButton_Option2.Name = "radioButton_Option2";
            radioButton_Option2.Size = new Size(513, 20);
            radioButton_Option2.TabIndex = 6;
            radioButton_Option2.TabStop = true;
            radioButton_Option2.Text = "Option 2 (select existing cert in store)";
            radioButton_Option2.UseVisualStyleBackColor = true;
            radioButton_Option2.Click += new System.EventHandler(radioButton_Option2_Click);
            // 
            // comboBox_Option2
            // 
            comboBox_Option2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            comboBox_Option2.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            comboBox_Option2.ForeColor = Color.FromArgb(79, 80, 81);
            comboBox_Option2.FormattingEnabled = true;
            comboBox_Option2.Location = new Point(240, 349);
            comboBox_Option2.Name = "comboBox_Option2";
            comboBox_Option2.Size = new Size(250, 23);
            comboBox_Option2.TabIndex = 7;
            // 
            // label_Option1TextboxCaption
            // 
            label_Option1TextboxCaption.CSSClass = "font12 colormain";
            label_Option1TextboxCaption.Location = new Point(240, 229);
            label_Option1TextboxCaption.Name = "label_Option1TextboxCaption";
            label_Option1TextboxCaption.Size = new Size(498, 18);
            label_Option1TextboxCaption.TabIndex = 48;
            label_Option1TextboxCaption.Text = "Option 1 caption";
            // 
            // textBox_Option1
            // 
            textBox_Option1.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Option1.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Option1.IPUseCustom = false;
            textBox_Option1.Location = new Point(240, 249);
            textBox_Option1.MaxLength = 1023;
            textBox_Option1.Name = "textBox_Option1";
            textBox_Option1.Size = new Size(250, 21);
            textBox_Option1.TabIndex = 5;
            // 
            // button_Option2
            // 
            button_Option2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            button_Option2.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            button_Option2.ForeColor = Color.FromArgb(79, 80, 81);
            button_Option2.Location = new Point(500, 347);
            button_Option2.Margin = new System.Windows.Forms.Padding(1);
            button_Option2.Name = "button_Option2";
            button_Option2.Size = new Size(100, 26);
            button_Option2.TabIndex = 8;
            button_Option2.Text = "View Details";
            button_Option2.UseVisualStyleBackColor = false;
            button_Option2.Click += new System.EventHandler(button_Option2_Click);
            // 
            // DlgCertificate
            // 
            ClientSize = new Size(758, 560);
            Controls.Add(button_Option2);
            Controls.Add(textBox_Option1);
            Controls.Add(label_Option1TextboxCaption);
            Controls.Add(comboBox_Option2);
            Controls.Add(radioButton_Option2);
            Controls.Add(label_Option1Description);
            Controls.Add(radioButton_Option1);
            Controls.Add(label_Option3Description);
            Controls.Add(button_Option3);
            Controls.Add(textBox_Option3);
            Controls.Add(radioButton_Option3);
            Controls.Add(label_OptionsHeading);
            Controls.Add(linkLabel_Explanation);
            Name = "DlgCertificate";
            FormClosing += new System.Windows.Forms.FormClosingEventHandler(DlgCertificate_FormClosing);
            Controls.SetChildIndex(linkLabel_Explanation, 0);
            Controls.SetChildIndex(label_OptionsHeading, 0);
            Controls.SetChildIndex(radioButton_Option3, 0);
            Controls.SetChildIndex(textBox_Option3, 0);
            Controls.SetChildIndex(button_Option3, 0);
            Controls.SetChildIndex(button_Back, 0);
            Controls.SetChildIndex(button_Next, 0);
            Controls.SetChildIndex(linkLabel_Cancel, 0);
            Controls.SetChildIndex(label_Option3Description, 0);
            Controls.SetChildIndex(radioButton_Option1, 0);
            Controls.SetChildIndex(label_Option1Description, 0);
            Controls.SetChildIndex(radioButton_Option2, 0);
            Controls.SetChildIndex(comboBox_Option2, 0);
            Controls.SetChildIndex(label_Option1TextboxCaption, 0);
            Controls.SetChildIndex(textBox_Option1, 0);
            Controls.SetChildIndex(button_Option2, 0);
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion
    }
}
