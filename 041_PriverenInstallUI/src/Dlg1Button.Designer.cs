namespace Priveren.InstallUI
{
    partial class Dlg1Button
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
            this.button_Button1 = new System.Windows.Forms.Button();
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
            this.label_Explanation.Location = new System.Drawing.Point(225, 123);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 140);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // button_Button1
            // 
            this.button_Button1.AutoSize = true;
            this.button_Button1.BackColor = System.Drawing.Color.White;
            this.button_Button1.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.button_Button1.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Button1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Button1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Button1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Button1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.button_Button1.Location = new System.Drawing.Point(431, 283);
            this.button_Button1.Margin = new System.Windows.Forms.Padding(1);
            this.button_Button1.Name = "button_Button1";
            this.button_Button1.Size = new System.Drawing.Size(100, 32);
            this.button_Button1.TabIndex = 4;
            this.button_Button1.Text = "Button 1";
            this.button_Button1.UseVisualStyleBackColor = false;
            this.button_Button1.Click += new System.EventHandler(this.button_Button1_Click);
            // 
            // Dlg1Button
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Button1);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg1Button";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1Button_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg1Button_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.button_Button1, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private IPLabel label_Explanation;
        private System.Windows.Forms.Button button_Button1;
    }
}
