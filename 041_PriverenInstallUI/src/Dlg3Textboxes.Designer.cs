using System.Drawing;

namespace Priveren.InstallUI
{
    partial class Dlg3Textboxes
    {
        private System.ComponentModel.IContainer components;

        private IPLabel label_Explanation;
        private IPLabel label_Textbox1Caption;
        private IPLabel label_Textbox2Caption;
        private IPLabel label_Textbox3Caption;
        private IPTextBox textBox_Edit1;
        private IPTextBox textBox_Edit2;
        private IPTextBox textBox_Edit3;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.label_Textbox1Caption = new IPLabel();
            this.label_Textbox2Caption = new IPLabel();
            this.label_Textbox3Caption = new IPLabel();
            this.textBox_Edit1 = new IPTextBox();
            this.textBox_Edit2 = new IPTextBox();
            this.textBox_Edit3 = new IPTextBox();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new Point(228, 112);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new Size(513, 100);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_Textbox1Caption
            // 
            this.label_Textbox1Caption.CSSClass = "font12 colormain";
            this.label_Textbox1Caption.Location = new Point(228, 225);
            this.label_Textbox1Caption.Name = "label_Textbox1Caption";
            this.label_Textbox1Caption.Size = new Size(400, 15);
            this.label_Textbox1Caption.TabIndex = 29;
            this.label_Textbox1Caption.Text = "Textbox 1 caption";
            this.label_Textbox1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_Textbox2Caption
            // 
            this.label_Textbox2Caption.CSSClass = "font12 colormain";
            this.label_Textbox2Caption.Location = new Point(228, 310);
            this.label_Textbox2Caption.Name = "label_Textbox2Caption";
            this.label_Textbox2Caption.Size = new Size(400, 15);
            this.label_Textbox2Caption.TabIndex = 30;
            this.label_Textbox2Caption.Text = "Textbox 2 caption";
            this.label_Textbox2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // label_Textbox3Caption
            // 
            this.label_Textbox3Caption.CSSClass = "font12 colormain";
            this.label_Textbox3Caption.Location = new Point(228, 395);
            this.label_Textbox3Caption.Name = "label_Textbox3Caption";
            this.label_Textbox3Caption.Size = new Size(400, 15);
            this.label_Textbox3Caption.TabIndex = 31;
            this.label_Textbox3Caption.Text = "Textbox 3 caption";
            this.label_Textbox3Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // textBox_Edit1
            // 
            this.textBox_Edit1.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.textBox_Edit1.ForeColor = Color.FromArgb(79, 80, 81);
            this.textBox_Edit1.IPUseCustom = false;
            this.textBox_Edit1.Location = new Point(228, 242);
            this.textBox_Edit1.Name = "textBox_Edit1";
            this.textBox_Edit1.Size = new Size(405, 21);
            this.textBox_Edit1.TabIndex = 4;
            // 
            // textBox_Edit2
            // 
            this.textBox_Edit2.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.textBox_Edit2.ForeColor = Color.FromArgb(79, 80, 81);
            this.textBox_Edit2.IPUseCustom = false;
            this.textBox_Edit2.Location = new Point(228, 327);
            this.textBox_Edit2.Name = "textBox_Edit2";
            this.textBox_Edit2.Size = new Size(405, 21);
            this.textBox_Edit2.TabIndex = 5;
            // 
            // textBox_Edit3
            // 
            this.textBox_Edit3.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.textBox_Edit3.ForeColor = Color.FromArgb(79, 80, 81);
            this.textBox_Edit3.IPUseCustom = false;
            this.textBox_Edit3.Location = new Point(228, 412);
            this.textBox_Edit3.Name = "textBox_Edit3";
            this.textBox_Edit3.Size = new Size(405, 21);
            this.textBox_Edit3.TabIndex = 6;
            // 
            // Dlg3Textboxes
            // 
            this.ClientSize = new Size(758, 560);
            this.Controls.Add(this.textBox_Edit3);
            this.Controls.Add(this.textBox_Edit2);
            this.Controls.Add(this.textBox_Edit1);
            this.Controls.Add(this.label_Textbox3Caption);
            this.Controls.Add(this.label_Textbox2Caption);
            this.Controls.Add(this.label_Textbox1Caption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg3Textboxes";
            this.FormClosing += Dlg3Textboxes_FormClosing;
            this.Shown += Dlg3Textboxes_Shown;
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
            this.Controls.SetChildIndex(this.label_Textbox2Caption, 0);
            this.Controls.SetChildIndex(this.label_Textbox3Caption, 0);
            this.Controls.SetChildIndex(this.textBox_Edit1, 0);
            this.Controls.SetChildIndex(this.textBox_Edit2, 0);
            this.Controls.SetChildIndex(this.textBox_Edit3, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
