namespace Priveren.InstallUI
{
	partial class Dlg2Textboxes3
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
			if(disposing && (components != null))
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
			this.label_Explanation = new Priveren.InstallUI.IPLabel();
			this.label_Textbox1Caption = new Priveren.InstallUI.IPLabel();
			this.label_Textbox2Caption = new Priveren.InstallUI.IPLabel();
			this.textBox_Edit1 = new Priveren.InstallUI.IPTextBox();
			this.textBox_Edit2 = new Priveren.InstallUI.IPTextBox();
			this.SuspendLayout();
			// 
			// button_Back
			// 
			this.button_Back.FlatAppearance.BorderColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
			this.button_Back.FlatAppearance.MouseDownBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Back.FlatAppearance.MouseOverBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			// 
			// button_Next
			// 
			this.button_Next.FlatAppearance.BorderColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
			this.button_Next.FlatAppearance.BorderSize = 0;
			this.button_Next.FlatAppearance.MouseDownBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			this.button_Next.FlatAppearance.MouseOverBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			// 
			// label_Explanation
			// 
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.Size = new System.Drawing.Size(513, 80);
			this.label_Explanation.TabIndex = 17;
			this.label_Explanation.Text = "Explanation";
			// 
			// label_Textbox1Caption
			// 
			this.label_Textbox1Caption.CSSClass = "font12 colormain bold";
			this.label_Textbox1Caption.Location = new System.Drawing.Point(225, 205);
			this.label_Textbox1Caption.Name = "label_Textbox1Caption";
			this.label_Textbox1Caption.Size = new System.Drawing.Size(513, 15);
			this.label_Textbox1Caption.TabIndex = 18;
			this.label_Textbox1Caption.Text = "Textbox 1 caption";
			this.label_Textbox1Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// label_Textbox2Caption
			// 
			this.label_Textbox2Caption.CSSClass = "font12 colormain bold";
			this.label_Textbox2Caption.Location = new System.Drawing.Point(225, 280);
			this.label_Textbox2Caption.Name = "label_Textbox2Caption";
			this.label_Textbox2Caption.Size = new System.Drawing.Size(513, 15);
			this.label_Textbox2Caption.TabIndex = 19;
			this.label_Textbox2Caption.Text = "Textbox 2 caption";
			this.label_Textbox2Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
			// 
			// textBox_Edit1
			// 
			this.textBox_Edit1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Edit1.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Edit1.IPUseCustom = false;
			this.textBox_Edit1.Location = new System.Drawing.Point(225, 225);
			this.textBox_Edit1.Name = "textBox_Edit1";
			this.textBox_Edit1.Size = new System.Drawing.Size(405, 21);
			this.textBox_Edit1.TabIndex = 4;
			// 
			// textBox_Edit2
			// 
			this.textBox_Edit2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox_Edit2.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.textBox_Edit2.IPUseCustom = false;
			this.textBox_Edit2.Location = new System.Drawing.Point(225, 300);
			this.textBox_Edit2.Name = "textBox_Edit2";
			this.textBox_Edit2.Size = new System.Drawing.Size(405, 21);
			this.textBox_Edit2.TabIndex = 5;
			// 
			// Dlg2Textboxes3
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.textBox_Edit2);
			this.Controls.Add(this.textBox_Edit1);
			this.Controls.Add(this.label_Textbox2Caption);
			this.Controls.Add(this.label_Textbox1Caption);
			this.Controls.Add(this.label_Explanation);
			this.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.Name = "Dlg2Textboxes3";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg2Textboxes_FormClosing);
			this.Shown += new System.EventHandler(this.Dlg2Textboxes_Shown);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
			this.Controls.SetChildIndex(this.label_Textbox2Caption, 0);
			this.Controls.SetChildIndex(this.textBox_Edit1, 0);
			this.Controls.SetChildIndex(this.textBox_Edit2, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private IPLabel label_Explanation;
		private IPLabel label_Textbox1Caption;
		private IPLabel label_Textbox2Caption;
		private IPTextBox textBox_Edit1;
		private IPTextBox textBox_Edit2;
	}
}
