namespace Priveren.InstallUI
{
	partial class Dlg5Textboxes1Checkbox
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		#region Windows Form Designer generated code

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

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.ipLabel_Explanation = new Priveren.InstallUI.IPLabel();
			this.ipTextBox_Edit1 = new Priveren.InstallUI.IPTextBox();
			this.ipTextBox_Edit2 = new Priveren.InstallUI.IPTextBox();
			this.ipTextBox_Edit3 = new Priveren.InstallUI.IPTextBox();
			this.ipTextBox_Edit4 = new Priveren.InstallUI.IPTextBox();
			this.ipTextBox_Edit5 = new Priveren.InstallUI.IPTextBox();
			this.ipCheckBox1 = new Priveren.InstallUI.IPCheckBox();
			this.ipLabel_Textbox1Caption = new Priveren.InstallUI.IPLabel();
			this.ipLabel_Textbox2Caption = new Priveren.InstallUI.IPLabel();
			this.ipLabel_Textbox3Caption = new Priveren.InstallUI.IPLabel();
			this.ipLabel_Textbox4Caption = new Priveren.InstallUI.IPLabel();
			this.ipLabel_Textbox5Caption = new Priveren.InstallUI.IPLabel();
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
			// TitleClose
			// 
			this.TitleClose.FlatAppearance.BorderSize = 0;
			// 
			// ipLabel_Explanation
			// 
			this.ipLabel_Explanation.AllowWebBrowserDrop = false;
			this.ipLabel_Explanation.CSSClass = "font12 colormain";
			this.ipLabel_Explanation.CSSDivClass = "";
			this.ipLabel_Explanation.Location = new System.Drawing.Point(228, 112);
			this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Explanation.MinimumSize = new System.Drawing.Size(20, 20);
			this.ipLabel_Explanation.Name = "ipLabel_Explanation";
			this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
			this.ipLabel_Explanation.ScrollBarsEnabled = false;
			this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 90);
			this.ipLabel_Explanation.TabIndex = 32;
			this.ipLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// ipTextBox_Edit1
			// 
			this.ipTextBox_Edit1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.ipTextBox_Edit1.IPUseCustom = false;
			this.ipTextBox_Edit1.Location = new System.Drawing.Point(228, 232);
			this.ipTextBox_Edit1.Name = "ipTextBox_Edit1";
			this.ipTextBox_Edit1.Size = new System.Drawing.Size(405, 21);
			this.ipTextBox_Edit1.TabIndex = 4;
			// 
			// ipTextBox_Edit2
			// 
			this.ipTextBox_Edit2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.ipTextBox_Edit2.IPUseCustom = false;
			this.ipTextBox_Edit2.Location = new System.Drawing.Point(228, 290);
			this.ipTextBox_Edit2.Name = "ipTextBox_Edit2";
			this.ipTextBox_Edit2.Size = new System.Drawing.Size(405, 21);
			this.ipTextBox_Edit2.TabIndex = 5;
			// 
			// ipTextBox_Edit3
			// 
			this.ipTextBox_Edit3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.ipTextBox_Edit3.IPUseCustom = false;
			this.ipTextBox_Edit3.Location = new System.Drawing.Point(228, 335);
			this.ipTextBox_Edit3.Name = "ipTextBox_Edit3";
			this.ipTextBox_Edit3.Size = new System.Drawing.Size(405, 21);
			this.ipTextBox_Edit3.TabIndex = 6;
			// 
			// ipTextBox_Edit4
			// 
			this.ipTextBox_Edit4.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.ipTextBox_Edit4.IPUseCustom = false;
			this.ipTextBox_Edit4.Location = new System.Drawing.Point(228, 418);
			this.ipTextBox_Edit4.Name = "ipTextBox_Edit4";
			this.ipTextBox_Edit4.Size = new System.Drawing.Size(405, 21);
			this.ipTextBox_Edit4.TabIndex = 8;
			// 
			// ipTextBox_Edit5
			// 
			this.ipTextBox_Edit5.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.ipTextBox_Edit5.IPUseCustom = false;
			this.ipTextBox_Edit5.Location = new System.Drawing.Point(228, 463);
			this.ipTextBox_Edit5.Name = "ipTextBox_Edit5";
			this.ipTextBox_Edit5.Size = new System.Drawing.Size(405, 21);
			this.ipTextBox_Edit5.TabIndex = 9;
			// 
			// ipCheckBox1
			// 
			this.ipCheckBox1.IPUseCustom = false;
			this.ipCheckBox1.Location = new System.Drawing.Point(228, 362);
			this.ipCheckBox1.Name = "ipCheckBox1";
			this.ipCheckBox1.Size = new System.Drawing.Size(510, 32);
			this.ipCheckBox1.TabIndex = 7;
			this.ipCheckBox1.Text = "ipCheckBox1";
			this.ipCheckBox1.UseVisualStyleBackColor = true;
			this.ipCheckBox1.Click += new System.EventHandler(this.ipCheckBox1_Click);
			// 
			// ipLabel_Textbox1Caption
			// 
			this.ipLabel_Textbox1Caption.AllowWebBrowserDrop = false;
			this.ipLabel_Textbox1Caption.CSSClass = "font12 colormain";
			this.ipLabel_Textbox1Caption.CSSDivClass = "";
			this.ipLabel_Textbox1Caption.Location = new System.Drawing.Point(228, 215);
			this.ipLabel_Textbox1Caption.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Textbox1Caption.Name = "ipLabel_Textbox1Caption";
			this.ipLabel_Textbox1Caption.ScriptErrorsSuppressed = true;
			this.ipLabel_Textbox1Caption.ScrollBarsEnabled = false;
			this.ipLabel_Textbox1Caption.Size = new System.Drawing.Size(400, 15);
			this.ipLabel_Textbox1Caption.TabIndex = 39;
			this.ipLabel_Textbox1Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// ipLabel_Textbox2Caption
			// 
			this.ipLabel_Textbox2Caption.AllowWebBrowserDrop = false;
			this.ipLabel_Textbox2Caption.CSSClass = "font12 colormain";
			this.ipLabel_Textbox2Caption.CSSDivClass = "";
			this.ipLabel_Textbox2Caption.Location = new System.Drawing.Point(228, 273);
			this.ipLabel_Textbox2Caption.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Textbox2Caption.Name = "ipLabel_Textbox2Caption";
			this.ipLabel_Textbox2Caption.ScriptErrorsSuppressed = true;
			this.ipLabel_Textbox2Caption.ScrollBarsEnabled = false;
			this.ipLabel_Textbox2Caption.Size = new System.Drawing.Size(400, 15);
			this.ipLabel_Textbox2Caption.TabIndex = 40;
			this.ipLabel_Textbox2Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// ipLabel_Textbox3Caption
			// 
			this.ipLabel_Textbox3Caption.AllowWebBrowserDrop = false;
			this.ipLabel_Textbox3Caption.CSSClass = "font12 colormain";
			this.ipLabel_Textbox3Caption.CSSDivClass = "";
			this.ipLabel_Textbox3Caption.Location = new System.Drawing.Point(228, 318);
			this.ipLabel_Textbox3Caption.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Textbox3Caption.Name = "ipLabel_Textbox3Caption";
			this.ipLabel_Textbox3Caption.ScriptErrorsSuppressed = true;
			this.ipLabel_Textbox3Caption.ScrollBarsEnabled = false;
			this.ipLabel_Textbox3Caption.Size = new System.Drawing.Size(400, 15);
			this.ipLabel_Textbox3Caption.TabIndex = 41;
			this.ipLabel_Textbox3Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// ipLabel_Textbox4Caption
			// 
			this.ipLabel_Textbox4Caption.AllowWebBrowserDrop = false;
			this.ipLabel_Textbox4Caption.CSSClass = "font12 colormain";
			this.ipLabel_Textbox4Caption.CSSDivClass = "";
			this.ipLabel_Textbox4Caption.Location = new System.Drawing.Point(228, 401);
			this.ipLabel_Textbox4Caption.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Textbox4Caption.Name = "ipLabel_Textbox4Caption";
			this.ipLabel_Textbox4Caption.ScriptErrorsSuppressed = true;
			this.ipLabel_Textbox4Caption.ScrollBarsEnabled = false;
			this.ipLabel_Textbox4Caption.Size = new System.Drawing.Size(400, 15);
			this.ipLabel_Textbox4Caption.TabIndex = 42;
			this.ipLabel_Textbox4Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// ipLabel_Textbox5Caption
			// 
			this.ipLabel_Textbox5Caption.AllowWebBrowserDrop = false;
			this.ipLabel_Textbox5Caption.CSSClass = "font12 colormain";
			this.ipLabel_Textbox5Caption.CSSDivClass = "";
			this.ipLabel_Textbox5Caption.Location = new System.Drawing.Point(228, 446);
			this.ipLabel_Textbox5Caption.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Textbox5Caption.Name = "ipLabel_Textbox5Caption";
			this.ipLabel_Textbox5Caption.ScriptErrorsSuppressed = true;
			this.ipLabel_Textbox5Caption.ScrollBarsEnabled = false;
			this.ipLabel_Textbox5Caption.Size = new System.Drawing.Size(400, 15);
			this.ipLabel_Textbox5Caption.TabIndex = 43;
			this.ipLabel_Textbox5Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
			// 
			// Dlg5Textboxes1Checkbox
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.ipLabel_Textbox5Caption);
			this.Controls.Add(this.ipLabel_Textbox4Caption);
			this.Controls.Add(this.ipLabel_Textbox3Caption);
			this.Controls.Add(this.ipLabel_Textbox2Caption);
			this.Controls.Add(this.ipLabel_Textbox1Caption);
			this.Controls.Add(this.ipCheckBox1);
			this.Controls.Add(this.ipTextBox_Edit5);
			this.Controls.Add(this.ipTextBox_Edit4);
			this.Controls.Add(this.ipTextBox_Edit3);
			this.Controls.Add(this.ipTextBox_Edit2);
			this.Controls.Add(this.ipTextBox_Edit1);
			this.Controls.Add(this.ipLabel_Explanation);
			this.Name = "Dlg5Textboxes1Checkbox";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg5Textboxes1Checkbox_FormClosing);
			this.Shown += new System.EventHandler(this.Dlg5Textboxes1Checkbox_Shown);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
			this.Controls.SetChildIndex(this.ipTextBox_Edit1, 0);
			this.Controls.SetChildIndex(this.ipTextBox_Edit2, 0);
			this.Controls.SetChildIndex(this.ipTextBox_Edit3, 0);
			this.Controls.SetChildIndex(this.ipTextBox_Edit4, 0);
			this.Controls.SetChildIndex(this.ipTextBox_Edit5, 0);
			this.Controls.SetChildIndex(this.ipCheckBox1, 0);
			this.Controls.SetChildIndex(this.ipLabel_Textbox1Caption, 0);
			this.Controls.SetChildIndex(this.ipLabel_Textbox2Caption, 0);
			this.Controls.SetChildIndex(this.ipLabel_Textbox3Caption, 0);
			this.Controls.SetChildIndex(this.ipLabel_Textbox4Caption, 0);
			this.Controls.SetChildIndex(this.ipLabel_Textbox5Caption, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		private IPLabel ipLabel_Explanation;
		private IPTextBox ipTextBox_Edit1;
		private IPTextBox ipTextBox_Edit2;
		private IPTextBox ipTextBox_Edit3;
		private IPTextBox ipTextBox_Edit4;
		private IPTextBox ipTextBox_Edit5;
		private IPCheckBox ipCheckBox1;
		private IPLabel ipLabel_Textbox1Caption;
		private IPLabel ipLabel_Textbox2Caption;
		private IPLabel ipLabel_Textbox3Caption;
		private IPLabel ipLabel_Textbox4Caption;
		private IPLabel ipLabel_Textbox5Caption;
	}
}
