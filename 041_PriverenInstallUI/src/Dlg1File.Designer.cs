namespace Priveren.InstallUI
{
    partial class Dlg1File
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
            this.label_TextboxCaption = new IPLabel();
            this.textBox_File = new IPTextBox();
            this.button_Browse = new System.Windows.Forms.Button();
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
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 140);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_TextboxCaption
            // 
            this.label_TextboxCaption.CSSClass = "font13 colormain bold";
            this.label_TextboxCaption.Location = new System.Drawing.Point(225, 268);
            this.label_TextboxCaption.Name = "label_TextboxCaption";
            this.label_TextboxCaption.Size = new System.Drawing.Size(405, 30);
            this.label_TextboxCaption.TabIndex = 29;
            this.label_TextboxCaption.Text = "Textbox caption";
            this.label_TextboxCaption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_File
            // 
            this.textBox_File.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_File.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_File.IPUseCustom = false;
            this.textBox_File.Location = new System.Drawing.Point(225, 301);
            this.textBox_File.Name = "textBox_File";
            this.textBox_File.Size = new System.Drawing.Size(405, 21);
            this.textBox_File.TabIndex = 4;
            this.textBox_File.Text = "File 1";
            // 
            // button_Browse
            // 
            this.button_Browse.BackColor = System.Drawing.Color.White;
            this.button_Browse.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Browse.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Browse.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Browse.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Browse.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Browse.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.button_Browse.Location = new System.Drawing.Point(633, 299);
            this.button_Browse.Margin = new System.Windows.Forms.Padding(1);
            this.button_Browse.Name = "button_Browse";
            this.button_Browse.Size = new System.Drawing.Size(100, 25);
            this.button_Browse.TabIndex = 5;
            this.button_Browse.Text = "Browse...";
            this.button_Browse.UseVisualStyleBackColor = false;
            this.button_Browse.Click += new System.EventHandler(this.button_Browse_Click);
            // 
            // Dlg1File
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Browse);
            this.Controls.Add(this.textBox_File);
            this.Controls.Add(this.label_TextboxCaption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg1File";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1File_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg1File_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_TextboxCaption, 0);
            this.Controls.SetChildIndex(this.textBox_File, 0);
            this.Controls.SetChildIndex(this.button_Browse, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPLabel label_Explanation;
        private IPLabel label_TextboxCaption;
        private IPTextBox textBox_File;
        private System.Windows.Forms.Button button_Browse;
    }
}
