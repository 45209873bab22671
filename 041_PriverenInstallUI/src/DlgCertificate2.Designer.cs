namespace Priveren.InstallUI
{
	partial class DlgCertificate2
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
			this.linkLabel_Explanation = new Priveren.InstallUI.IPLabel();
			this.radioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
			this.label_Option1Description = new Priveren.InstallUI.IPLabel();
			this.radioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
			this.comboBox_Option2 = new System.Windows.Forms.ComboBox();
			this.button_Option2 = new System.Windows.Forms.Button();
			this.linkLabel_Footer = new Priveren.InstallUI.IPLabel();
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
			// linkLabel_Explanation
			// 
			this.linkLabel_Explanation.CSSClass = "font12 colormain";
			this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 114);
			this.linkLabel_Explanation.Name = "linkLabel_Explanation";
			this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 50);
			this.linkLabel_Explanation.TabIndex = 28;
			this.linkLabel_Explanation.TabStop = true;
			this.linkLabel_Explanation.Text = "Explanation";
			// 
			// radioButton_Option1
			// 
			this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option1.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.radioButton_Option1.IPBorderColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOffColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOnColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option1.IPUseCustom = false;
			this.radioButton_Option1.Location = new System.Drawing.Point(225, 180);
			this.radioButton_Option1.Name = "radioButton_Option1";
			this.radioButton_Option1.Size = new System.Drawing.Size(513, 20);
			this.radioButton_Option1.TabIndex = 4;
			this.radioButton_Option1.TabStop = true;
			this.radioButton_Option1.Text = "Option 1 (new self-signed cert)";
			this.radioButton_Option1.UseVisualStyleBackColor = true;
			this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
			// 
			// label_Option1Description
			// 
			this.label_Option1Description.CSSClass = "font12 colormain";
			this.label_Option1Description.Location = new System.Drawing.Point(240, 205);
			this.label_Option1Description.Name = "label_Option1Description";
			this.label_Option1Description.Size = new System.Drawing.Size(498, 35);
			this.label_Option1Description.TabIndex = 43;
			this.label_Option1Description.Text = "Option 1 description";
			// 
			// radioButton_Option2
			// 
			this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option2.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.radioButton_Option2.IPBorderColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOffColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOnColor = global::System.Drawing.Color.Empty;
			this.radioButton_Option2.IPUseCustom = false;
			this.radioButton_Option2.Location = new System.Drawing.Point(225, 250);
			this.radioButton_Option2.Name = "radioButton_Option2";
			this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
			this.radioButton_Option2.TabIndex = 6;
			this.radioButton_Option2.TabStop = true;
			this.radioButton_Option2.Text = "Option 2 (select existing cert in store)";
			this.radioButton_Option2.UseVisualStyleBackColor = true;
			this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
			// 
			// comboBox_Option2
			// 
			this.comboBox_Option2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.comboBox_Option2.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.comboBox_Option2.FormattingEnabled = true;
			this.comboBox_Option2.Location = new System.Drawing.Point(240, 275);
			this.comboBox_Option2.Name = "comboBox_Option2";
			this.comboBox_Option2.Size = new System.Drawing.Size(370, 23);
			this.comboBox_Option2.TabIndex = 7;
			// 
			// button_Option2
			// 
			this.button_Option2.FlatAppearance.BorderColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
			this.button_Option2.FlatAppearance.MouseDownBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Option2.FlatAppearance.MouseOverBackColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Option2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.button_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.button_Option2.ForeColor = global::System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.button_Option2.Location = new System.Drawing.Point(620, 271);
			this.button_Option2.Margin = new System.Windows.Forms.Padding(1);
			this.button_Option2.Name = "button_Option2";
			this.button_Option2.Size = new System.Drawing.Size(118, 32);
			this.button_Option2.TabIndex = 8;
			this.button_Option2.Text = "View Details";
			this.button_Option2.UseVisualStyleBackColor = false;
			this.button_Option2.Click += new System.EventHandler(this.button_Option2_Click);
			// 
			// linkLabel_Footer
			// 
			this.linkLabel_Footer.CSSClass = "font12 colormain padding5left";
			this.linkLabel_Footer.CSSDivClass = "colorroadmapbackground border";
			this.linkLabel_Footer.Location = new System.Drawing.Point(225, 440);
			this.linkLabel_Footer.Name = "linkLabel_Footer";
			this.linkLabel_Footer.Padding = new System.Windows.Forms.Padding(5, 0, 0, 0);
			this.linkLabel_Footer.Size = new System.Drawing.Size(513, 40);
			this.linkLabel_Footer.TabIndex = 44;
			this.linkLabel_Footer.TabStop = true;
			this.linkLabel_Footer.Text = "Footer";
			this.linkLabel_Footer.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
			// 
			// DlgCertificate2
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.linkLabel_Footer);
			this.Controls.Add(this.button_Option2);
			this.Controls.Add(this.comboBox_Option2);
			this.Controls.Add(this.radioButton_Option2);
			this.Controls.Add(this.label_Option1Description);
			this.Controls.Add(this.radioButton_Option1);
			this.Controls.Add(this.linkLabel_Explanation);
			this.Name = "DlgCertificate2";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgCertificate_FormClosing);
			this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.radioButton_Option1, 0);
			this.Controls.SetChildIndex(this.label_Option1Description, 0);
			this.Controls.SetChildIndex(this.radioButton_Option2, 0);
			this.Controls.SetChildIndex(this.comboBox_Option2, 0);
			this.Controls.SetChildIndex(this.button_Option2, 0);
			this.Controls.SetChildIndex(this.linkLabel_Footer, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private IPLabel linkLabel_Explanation;
		private IPRadioButton radioButton_Option1;
		private IPLabel label_Option1Description;
		private IPRadioButton radioButton_Option2;
		private System.Windows.Forms.ComboBox comboBox_Option2;
		private System.Windows.Forms.Button button_Option2;
		private IPLabel linkLabel_Footer;
	}
}
