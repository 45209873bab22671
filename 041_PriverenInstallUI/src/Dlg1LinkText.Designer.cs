namespace Priveren.InstallUI
{
  partial class Dlg1LinkText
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
      this.linkLabel_Explanation = new IPLabel();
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
      // linkLabel_Explanation
      //
      this.linkLabel_Explanation.CSSClass = "font12 colormain";
      this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 113);
      this.linkLabel_Explanation.Name = "linkLabel_Explanation";
      this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 370);
      this.linkLabel_Explanation.TabIndex = 28;
      this.linkLabel_Explanation.TabStop = true;
      this.linkLabel_Explanation.Text = "Explanation with links.";
      //
      // Dlg1LinkText
      //
      this.ClientSize = new System.Drawing.Size(758, 560);
      this.Controls.Add(this.linkLabel_Explanation);
      this.Name = "Dlg1LinkText";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1LinkText_FormClosing);
      this.Shown += new System.EventHandler(this.Dlg1LinkText_Shown);
      this.Controls.SetChildIndex(this.button_Back, 0);
      this.Controls.SetChildIndex(this.button_Next, 0);
      this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
      this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion

    private IPLabel linkLabel_Explanation;
  }
}
