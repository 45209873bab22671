namespace Priveren.InstallUI
{
  partial class Dlg1Listbox
  {
    private System.ComponentModel.IContainer components = null;

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    private void InitializeComponent()
    {
      this.label_Explanation = new IPLabel();
      this.listBox_List1 = new System.Windows.Forms.ListBox();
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
      this.label_Explanation.Location = new System.Drawing.Point(225, 110);
      this.label_Explanation.Name = "label_Explanation";
      this.label_Explanation.Size = new System.Drawing.Size(513, 115);
      this.label_Explanation.TabIndex = 44;
      this.label_Explanation.Text = "Explanation";
      //
      // listBox_List1
      //
      this.listBox_List1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
      this.listBox_List1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
      this.listBox_List1.FormattingEnabled = true;
      this.listBox_List1.HorizontalScrollbar = true;
      this.listBox_List1.ItemHeight = 15;
      this.listBox_List1.Location = new System.Drawing.Point(225, 230);
      this.listBox_List1.Name = "listBox_List1";
      this.listBox_List1.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple;
      this.listBox_List1.Size = new System.Drawing.Size(513, 260);
      this.listBox_List1.TabIndex = 4;
      //
      // Dlg1Listbox
      //
      this.ClientSize = new System.Drawing.Size(758, 560);
      this.Controls.Add(this.listBox_List1);
      this.Controls.Add(this.label_Explanation);
      this.Name = "Dlg1Listbox";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1Listbox_FormClosing);
      this.Shown += new System.EventHandler(this.Dlg1Listbox_Shown);
      this.Controls.SetChildIndex(this.button_Back, 0);
      this.Controls.SetChildIndex(this.button_Next, 0);
      this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
      this.Controls.SetChildIndex(this.label_Explanation, 0);
      this.Controls.SetChildIndex(this.listBox_List1, 0);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion

    private IPLabel label_Explanation;
    private System.Windows.Forms.ListBox listBox_List1;
  }
}
