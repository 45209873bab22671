namespace Priveren.InstallUI {
	public partial class Dlg2RadioButtons2 {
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
			this.groupBox_Options = new System.Windows.Forms.GroupBox();
			this.ipLabel_Option1Description = new Priveren.InstallUI.IPLabel();
			this.ipRadioButton_Option2 = new IPRadioButton();
			this.ipRadioButton_Option1 = new IPRadioButton();
			this.groupBox_Options.SuspendLayout();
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
			// TitleClose
			// 
			this.TitleClose.FlatAppearance.BorderSize = 0;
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
			this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 120);
			this.ipLabel_Explanation.TabIndex = 32;
			this.ipLabel_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// groupBox_Options
			// 
			this.groupBox_Options.Controls.Add(this.ipLabel_Option1Description);
			this.groupBox_Options.Controls.Add(this.ipRadioButton_Option2);
			this.groupBox_Options.Controls.Add(this.ipRadioButton_Option1);
			this.groupBox_Options.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.groupBox_Options.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.groupBox_Options.Location = new System.Drawing.Point(225, 242);
			this.groupBox_Options.Margin = new System.Windows.Forms.Padding(0);
			this.groupBox_Options.Name = "groupBox_Options";
			this.groupBox_Options.Padding = new System.Windows.Forms.Padding(0);
			this.groupBox_Options.Size = new System.Drawing.Size(513, 230);
			this.groupBox_Options.TabIndex = 33;
			this.groupBox_Options.TabStop = false;
			this.groupBox_Options.Text = "Group Box 1";
			// 
			// ipLabel_Option1Description
			// 
			this.ipLabel_Option1Description.AllowWebBrowserDrop = false;
			this.ipLabel_Option1Description.CSSClass = "font12 colormain";
			this.ipLabel_Option1Description.CSSDivClass = "";
			this.ipLabel_Option1Description.Location = new System.Drawing.Point(41, 61);
			this.ipLabel_Option1Description.Margin = new System.Windows.Forms.Padding(0);
			this.ipLabel_Option1Description.Name = "ipLabel_Option1Description";
			this.ipLabel_Option1Description.ScriptErrorsSuppressed = true;
			this.ipLabel_Option1Description.ScrollBarsEnabled = false;
			this.ipLabel_Option1Description.Size = new System.Drawing.Size(459, 110);
			this.ipLabel_Option1Description.TabIndex = 20;
			this.ipLabel_Option1Description.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// ipRadioButton_Option2
			// 
			this.ipRadioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.ipRadioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option2.IPUseCustom = false;
			this.ipRadioButton_Option2.Location = new System.Drawing.Point(20, 183);
			this.ipRadioButton_Option2.Name = "ipRadioButton_Option2";
			this.ipRadioButton_Option2.Size = new System.Drawing.Size(480, 36);
			this.ipRadioButton_Option2.TabIndex = 5;
			this.ipRadioButton_Option2.TabStop = true;
			this.ipRadioButton_Option2.Text = "Option 2";
			this.ipRadioButton_Option2.UseVisualStyleBackColor = true;
			this.ipRadioButton_Option2.Click += new System.EventHandler(this.ipRadioButton_Option2_Click);
			// 
			// ipRadioButton_Option1
			// 
			this.ipRadioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.ipRadioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
			this.ipRadioButton_Option1.IPUseCustom = false;
			this.ipRadioButton_Option1.Location = new System.Drawing.Point(20, 18);
			this.ipRadioButton_Option1.Name = "ipRadioButton_Option1";
			this.ipRadioButton_Option1.Size = new System.Drawing.Size(480, 36);
			this.ipRadioButton_Option1.TabIndex = 4;
			this.ipRadioButton_Option1.TabStop = true;
			this.ipRadioButton_Option1.Text = "Option 1";
			this.ipRadioButton_Option1.UseVisualStyleBackColor = true;
			this.ipRadioButton_Option1.Click += new System.EventHandler(this.ipRadioButton_Option1_Click);
			// 
			// Dlg2RadioButtons2
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.groupBox_Options);
			this.Controls.Add(this.ipLabel_Explanation);
			this.Name = "Dlg2RadioButtons2";
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
			this.Controls.SetChildIndex(this.groupBox_Options, 0);
			this.groupBox_Options.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion

		private Priveren.InstallUI.IPLabel ipLabel_Explanation;
		private System.Windows.Forms.GroupBox groupBox_Options;
		private Priveren.InstallUI.IPLabel ipLabel_Option1Description;
		private IPRadioButton ipRadioButton_Option2;
		private IPRadioButton ipRadioButton_Option1;
	}
}
