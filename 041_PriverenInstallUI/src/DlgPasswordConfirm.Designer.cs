namespace Priveren.InstallUI
{
    partial class DlgPasswordConfirm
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
            this.label_PasswordCaption = new IPLabel();
            this.label_ConfirmCaption = new IPLabel();
            this.textBox_Password = new IPTextBox();
            this.textBox_Confirm = new IPTextBox();
            this.radioButton_Option1 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.panel_Option1Description = new System.Windows.Forms.Panel();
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
            this.label_Explanation.Size = new System.Drawing.Size(513, 110);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_PasswordCaption
            // 
            this.label_PasswordCaption.CSSClass = "font12 colormain";
            this.label_PasswordCaption.Location = new System.Drawing.Point(240, 333);
            this.label_PasswordCaption.Name = "label_PasswordCaption";
            this.label_PasswordCaption.Size = new System.Drawing.Size(340, 20);
            this.label_PasswordCaption.TabIndex = 29;
            this.label_PasswordCaption.Text = "Password:";
            this.label_PasswordCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_ConfirmCaption
            // 
            this.label_ConfirmCaption.CSSClass = "font12 colormain";
            this.label_ConfirmCaption.Location = new System.Drawing.Point(240, 393);
            this.label_ConfirmCaption.Name = "label_ConfirmCaption";
            this.label_ConfirmCaption.Size = new System.Drawing.Size(340, 20);
            this.label_ConfirmCaption.TabIndex = 30;
            this.label_ConfirmCaption.Text = "Confirm Password:";
            this.label_ConfirmCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_Password
            // 
            this.textBox_Password.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Password.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Password.IPUseCustom = false;
            this.textBox_Password.Location = new System.Drawing.Point(240, 363);
            this.textBox_Password.MaxLength = 512;
            this.textBox_Password.Name = "textBox_Password";
            this.textBox_Password.PasswordChar = '*';
            this.textBox_Password.Size = new System.Drawing.Size(340, 21);
            this.textBox_Password.TabIndex = 4;
            // 
            // textBox_Confirm
            // 
            this.textBox_Confirm.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Confirm.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.textBox_Confirm.IPUseCustom = false;
            this.textBox_Confirm.Location = new System.Drawing.Point(240, 423);
            this.textBox_Confirm.MaxLength = 512;
            this.textBox_Confirm.Name = "textBox_Confirm";
            this.textBox_Confirm.PasswordChar = '*';
            this.textBox_Confirm.Size = new System.Drawing.Size(340, 21);
            this.textBox_Confirm.TabIndex = 5;
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 233);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(500, 20);
            this.radioButton_Option1.TabIndex = 35;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 303);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(500, 20);
            this.radioButton_Option2.TabIndex = 36;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // panel_Option1Description
            // 
            this.panel_Option1Description.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.panel_Option1Description.Location = new System.Drawing.Point(225, 263);
            this.panel_Option1Description.Name = "panel_Option1Description";
            this.panel_Option1Description.Size = new System.Drawing.Size(483, 30);
            this.panel_Option1Description.TabIndex = 37;
            // 
            // DlgPasswordConfirm
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.panel_Option1Description);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.textBox_Confirm);
            this.Controls.Add(this.textBox_Password);
            this.Controls.Add(this.label_ConfirmCaption);
            this.Controls.Add(this.label_PasswordCaption);
            this.Controls.Add(this.label_Explanation);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgPasswordConfirm_FormClosing);
            this.Name = "DlgPasswordConfirm";
            this.Shown += new System.EventHandler(this.DlgPasswordConfirm_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_PasswordCaption, 0);
            this.Controls.SetChildIndex(this.label_ConfirmCaption, 0);
            this.Controls.SetChildIndex(this.textBox_Password, 0);
            this.Controls.SetChildIndex(this.textBox_Confirm, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.panel_Option1Description, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private IPLabel label_Explanation;
        private IPLabel label_PasswordCaption;
        private IPLabel label_ConfirmCaption;
        private IPTextBox textBox_Password;
        private IPTextBox textBox_Confirm;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private System.Windows.Forms.Panel panel_Option1Description;

    }
}
