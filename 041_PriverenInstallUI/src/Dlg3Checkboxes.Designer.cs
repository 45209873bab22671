namespace Priveren.InstallUI {
	partial class Dlg3Checkboxes {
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
            // ipLabel_Explanation
            // 
            this.ipLabel_Explanation.AllowWebBrowserDrop = false;
            this.ipLabel_Explanation.CSSClass = "font11 colormain";
            this.ipLabel_Explanation.CSSDivClass = "";
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 113);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.MinimumSize = new System.Drawing.Size(20, 20);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 80);
            this.ipLabel_Explanation.TabIndex = 32;
            this.ipLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // Dlg3Checkboxes
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Name = "Dlg3Checkboxes";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

		}

		#endregion
        private Priveren.InstallUI.IPLabel ipLabel_Explanation;
	}
}
