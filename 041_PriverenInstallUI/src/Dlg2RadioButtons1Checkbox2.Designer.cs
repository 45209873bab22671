namespace Priveren.InstallUI {
	public partial class Dlg2RadioButtons1Checkbox2 {
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent() {
			this.ipLabel_Explanation = new Priveren.InstallUI.IPLabel();
			this.ipRadioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
			this.ipRadioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
			this.ipLabel_Option1Description = new Priveren.InstallUI.IPLabel();
			this.ipLabel_Option2Description = new Priveren.InstallUI.IPLabel();
			this.ipCheckBox_Option3 = new Priveren.InstallUI.IPCheckBox();
			this.pictureBox_Graphic1 = new System.Windows.Forms.PictureBox();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Graphic1)).BeginInit();
			this.SuspendLayout();
			// 
			// buttonBack
			// 
			this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
			this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			// 
			// buttonNext
			// 
			this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
			this.button_Next.FlatAppearance.BorderSize = 0;
			this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			// 
			// ipLabel_Explanation
			// 
			this.ipLabel_Explanation.AllowWebBrowserDrop = false;
			this.ipLabel_Explanation.CSSClass = "font12 colormain";
			this.ipLabel_Explanation.CSSDivClass = "";
			this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 113);
			this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Explanation.MinimumSize = new System.Drawing.Size(20, 20);
			this.ipLabel_Explanation.Name = "ipLabel_Explanation";
			this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
			this.ipLabel_Explanation.ScrollBarsEnabled = false;
			this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 75);
			this.ipLabel_Explanation.TabIndex = 32;
			this.ipLabel_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// ipRadioButton_Option1
			// 
			this.ipRadioButton_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.ipRadioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPUseCustom = false;
			this.ipRadioButton_Option1.Location = new System.Drawing.Point(225, 202);
			this.ipRadioButton_Option1.Name = "ipRadioButton_Option1";
			this.ipRadioButton_Option1.Size = new System.Drawing.Size(300, 32);
			this.ipRadioButton_Option1.TabIndex = 4;
			this.ipRadioButton_Option1.TabStop = true;
			this.ipRadioButton_Option1.Text = "Option 1";
			this.ipRadioButton_Option1.UseVisualStyleBackColor = true;
			this.ipRadioButton_Option1.Click += new System.EventHandler(this.ipRadioButton_Option1_Click);
			// 
			// ipRadioButton_Option2
			// 
			this.ipRadioButton_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.ipRadioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPUseCustom = false;
			this.ipRadioButton_Option2.Location = new System.Drawing.Point(225, 353);
			this.ipRadioButton_Option2.Name = "ipRadioButton_Option2";
			this.ipRadioButton_Option2.Size = new System.Drawing.Size(300, 32);
			this.ipRadioButton_Option2.TabIndex = 5;
			this.ipRadioButton_Option2.TabStop = true;
			this.ipRadioButton_Option2.Text = "Option 2";
			this.ipRadioButton_Option2.UseVisualStyleBackColor = true;
			this.ipRadioButton_Option2.Click += new System.EventHandler(this.ipRadioButton_Option2_Click);
			// 
			// ipLabel_Option1Description
			// 
			this.ipLabel_Option1Description.AllowWebBrowserDrop = false;
			this.ipLabel_Option1Description.CSSClass = "font11 colormain";
			this.ipLabel_Option1Description.CSSDivClass = "";
			this.ipLabel_Option1Description.Location = new System.Drawing.Point(243, 237);
			this.ipLabel_Option1Description.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Option1Description.MinimumSize = new System.Drawing.Size(20, 20);
			this.ipLabel_Option1Description.Name = "ipLabel_Option1Description";
			this.ipLabel_Option1Description.ScriptErrorsSuppressed = true;
			this.ipLabel_Option1Description.ScrollBarsEnabled = false;
			this.ipLabel_Option1Description.Size = new System.Drawing.Size(275, 110);
			this.ipLabel_Option1Description.TabIndex = 35;
			this.ipLabel_Option1Description.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// ipLabel_Option2Description
			// 
			this.ipLabel_Option2Description.AllowWebBrowserDrop = false;
			this.ipLabel_Option2Description.CSSClass = "font11 colormain";
			this.ipLabel_Option2Description.CSSDivClass = "";
			this.ipLabel_Option2Description.Location = new System.Drawing.Point(243, 388);
			this.ipLabel_Option2Description.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Option2Description.MinimumSize = new System.Drawing.Size(20, 20);
			this.ipLabel_Option2Description.Name = "ipLabel_Option2Description";
			this.ipLabel_Option2Description.ScriptErrorsSuppressed = true;
			this.ipLabel_Option2Description.ScrollBarsEnabled = false;
			this.ipLabel_Option2Description.Size = new System.Drawing.Size(275, 50);
			this.ipLabel_Option2Description.TabIndex = 36;
			this.ipLabel_Option2Description.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// ipCheckBox_Option3
			// 
			this.ipCheckBox_Option3.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
			this.ipCheckBox_Option3.IPUseCustom = false;
			this.ipCheckBox_Option3.Location = new System.Drawing.Point(243, 445);
			this.ipCheckBox_Option3.Name = "ipCheckBox_Option3";
			this.ipCheckBox_Option3.Size = new System.Drawing.Size(275, 32);
			this.ipCheckBox_Option3.TabIndex = 6;
			this.ipCheckBox_Option3.Text = "Option 3";
			this.ipCheckBox_Option3.UseVisualStyleBackColor = false;
			this.ipCheckBox_Option3.Click += new System.EventHandler(this.ipCheckBox_Option3_Click);
			// 
			// pictureBox_Graphic1
			// 
			this.pictureBox_Graphic1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
			this.pictureBox_Graphic1.Location = new System.Drawing.Point(540, 195);
			this.pictureBox_Graphic1.Margin = new System.Windows.Forms.Padding(0);
			this.pictureBox_Graphic1.Name = "pictureBox_Graphic1";
			this.pictureBox_Graphic1.Size = new System.Drawing.Size(200, 280);
			this.pictureBox_Graphic1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
			this.pictureBox_Graphic1.TabIndex = 38;
			this.pictureBox_Graphic1.TabStop = false;
			// 
			// Dlg2RadioButtons1Checkbox2
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.pictureBox_Graphic1);
			this.Controls.Add(this.ipCheckBox_Option3);
			this.Controls.Add(this.ipLabel_Option2Description);
			this.Controls.Add(this.ipLabel_Option1Description);
			this.Controls.Add(this.ipRadioButton_Option2);
			this.Controls.Add(this.ipRadioButton_Option1);
			this.Controls.Add(this.ipLabel_Explanation);
			this.Name = "Dlg2RadioButtons1Checkbox2";
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
			this.Controls.SetChildIndex(this.ipRadioButton_Option1, 0);
			this.Controls.SetChildIndex(this.ipRadioButton_Option2, 0);
			this.Controls.SetChildIndex(this.ipLabel_Option1Description, 0);
			this.Controls.SetChildIndex(this.ipLabel_Option2Description, 0);
			this.Controls.SetChildIndex(this.ipCheckBox_Option3, 0);
			this.Controls.SetChildIndex(this.pictureBox_Graphic1, 0);
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Graphic1)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private Priveren.InstallUI.IPLabel ipLabel_Explanation;
		private Priveren.InstallUI.IPRadioButton ipRadioButton_Option1;
		private Priveren.InstallUI.IPRadioButton ipRadioButton_Option2;
		private Priveren.InstallUI.IPLabel ipLabel_Option1Description;
		private Priveren.InstallUI.IPLabel ipLabel_Option2Description;
		private Priveren.InstallUI.IPCheckBox ipCheckBox_Option3;
		private System.Windows.Forms.PictureBox pictureBox_Graphic1;
	}
}
