namespace Priveren.InstallUI
{
  partial class Dlg1Folder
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
      this.textBox_Folder = new IPTextBox();
      this.button_Browse = new System.Windows.Forms.Button();
      this.pictureBox_TextboxGraphic = new System.Windows.Forms.PictureBox();
      this.label_TextboxCaption = new IPLabel();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TextboxGraphic)).BeginInit();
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
      // TitleClose
      //
      this.TitleClose.FlatAppearance.BorderSize = 0;
      //
      // label_Explanation
      //
      this.label_Explanation.AllowWebBrowserDrop = false;
      this.label_Explanation.CSSClass = "font12 colormain";
      this.label_Explanation.CSSDivClass = "";
      this.label_Explanation.Location = new System.Drawing.Point(225, 113);
      this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
      this.label_Explanation.Name = "label_Explanation";
      this.label_Explanation.ScriptErrorsSuppressed = true;
      this.label_Explanation.ScrollBarsEnabled = false;
      this.label_Explanation.Size = new System.Drawing.Size(513, 100);
      this.label_Explanation.TabIndex = 17;
      this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
      //
      // textBox_Folder
      //
      this.textBox_Folder.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
      this.textBox_Folder.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
      this.textBox_Folder.HideSelection = false;
      this.textBox_Folder.IPUseCustom = false;
      this.textBox_Folder.Location = new System.Drawing.Point(225, 256);
      this.textBox_Folder.MaxLength = 1024;
      this.textBox_Folder.Name = "textBox_Folder";
      this.textBox_Folder.Size = new System.Drawing.Size(405, 21);
      this.textBox_Folder.TabIndex = 4;
      this.textBox_Folder.Text = "Folder 1";
      this.textBox_Folder.WordWrap = false;
      //
      // button_Browse
      //
      this.button_Browse.BackColor = System.Drawing.Color.White;
      this.button_Browse.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(5, 63, 95);
      this.button_Browse.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.button_Browse.Font = new System.Drawing.Font("Tahoma", 11F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
      this.button_Browse.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
      this.button_Browse.Location = new System.Drawing.Point(633, 255);
      this.button_Browse.Margin = new System.Windows.Forms.Padding(1);
      this.button_Browse.Name = "button_Browse";
      this.button_Browse.Size = new System.Drawing.Size(75, 22);
      this.button_Browse.TabIndex = 5;
      this.button_Browse.Text = "Browse...";
      this.button_Browse.UseVisualStyleBackColor = false;
      this.button_Browse.Click += new System.EventHandler(this.button_Browse_Click);
      //
      // pictureBox_TextboxGraphic
      //
      this.pictureBox_TextboxGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Folder_32;
      this.pictureBox_TextboxGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
      this.pictureBox_TextboxGraphic.Location = new System.Drawing.Point(225, 222);
      this.pictureBox_TextboxGraphic.Name = "pictureBox_TextboxGraphic";
      this.pictureBox_TextboxGraphic.Size = new System.Drawing.Size(32, 32);
      this.pictureBox_TextboxGraphic.TabIndex = 20;
      this.pictureBox_TextboxGraphic.TabStop = false;
      //
      // label_TextboxCaption
      //
      this.label_TextboxCaption.AllowWebBrowserDrop = false;
      this.label_TextboxCaption.CSSClass = "font11 colormain";
      this.label_TextboxCaption.CSSDivClass = "";
      this.label_TextboxCaption.Location = new System.Drawing.Point(260, 224);
      this.label_TextboxCaption.Margin = new System.Windows.Forms.Padding(0);
      this.label_TextboxCaption.Name = "label_TextboxCaption";
      this.label_TextboxCaption.ScriptErrorsSuppressed = true;
      this.label_TextboxCaption.ScrollBarsEnabled = false;
      this.label_TextboxCaption.Size = new System.Drawing.Size(370, 30);
      this.label_TextboxCaption.TabIndex = 21;
      this.label_TextboxCaption.VerticalTextAlign = IPLabel.TextAlign.center;
      //
      // Dlg1Folder
      //
      this.ClientSize = new System.Drawing.Size(758, 560);
      this.Controls.Add(this.label_TextboxCaption);
      this.Controls.Add(this.pictureBox_TextboxGraphic);
      this.Controls.Add(this.button_Browse);
      this.Controls.Add(this.textBox_Folder);
      this.Controls.Add(this.label_Explanation);
      this.Name = "Dlg1Folder";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1Folder_FormClosing);
      this.Shown += new System.EventHandler(this.Dlg1Folder_Shown);
      this.Controls.SetChildIndex(this.button_Back, 0);
      this.Controls.SetChildIndex(this.button_Next, 0);
      this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
      this.Controls.SetChildIndex(this.label_Explanation, 0);
      this.Controls.SetChildIndex(this.textBox_Folder, 0);
      this.Controls.SetChildIndex(this.button_Browse, 0);
      this.Controls.SetChildIndex(this.pictureBox_TextboxGraphic, 0);
      this.Controls.SetChildIndex(this.label_TextboxCaption, 0);
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TextboxGraphic)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();
    }
    #endregion

    private IPLabel label_Explanation;
    private IPTextBox textBox_Folder;
    private System.Windows.Forms.Button button_Browse;
    private System.Windows.Forms.PictureBox pictureBox_TextboxGraphic;
    private IPLabel label_TextboxCaption;
  }
}
