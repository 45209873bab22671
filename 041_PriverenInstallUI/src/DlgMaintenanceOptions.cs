/*
 * Shows a maintenance screen with two mutually exclusive choices on top of the shared dialog
 * template. The caller fills the public caption and description strings and m_eSelectedOption,
 * then calls InitDialogInstance, which copies them into the labels and radio buttons. The click
 * handlers write the user's pick back into m_eSelectedOption, where the caller reads it after the
 * dialog closes.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

namespace Priveren.InstallUI
{
	public class DlgMaintenanceOptions : Priveren.InstallUI.Dlg_Template
	{
		public string m_strHeading2;
		public string m_strExplanation;
		public string m_strOption1Caption;
		public string m_strOption1Description;
		public string m_strOption2Caption;
		public string m_strOption2Description;
		/// <summary>
		/// The constructor never sets this field, so it starts as Option1, the enum's zero value,
		/// unless the caller assigns it.
		/// </summary>
		public SelectedOption m_eSelectedOption;

		private System.ComponentModel.IContainer components = null;
		private IPLabel label_Heading2;
		private IPRadioButton radioButton_Option1;
		private IPRadioButton radioButton_Option2;
		private IPLabel label_Explanation;
		private System.Windows.Forms.PictureBox pictureBox_Option1Graphic;
		private System.Windows.Forms.PictureBox pictureBox_Option2Graphic;
		private IPLabel label_Option1Description;
		private IPLabel label_Option2Description;

		public DlgMaintenanceOptions()
		{
			InitializeComponent();

			//InstallScript variables
			m_strHeading2 = "";
			m_strExplanation = "";
			m_strOption1Caption = "";
			m_strOption1Description = "";
			m_strOption2Caption = "";
			m_strOption2Description = "";
		}

		public int InitDialogInstance()
		{
			int itResult = 0;

			//standard API call, must include this line 
			InitTemplateDialogInstance();

			label_Heading2.Text = m_strHeading2;
			label_Explanation.Text = m_strExplanation;

			radioButton_Option1.Text = m_strOption1Caption;
			// For either defined enum value, exactly one button ends up checked and the other is
			// explicitly cleared.
			if (m_eSelectedOption == SelectedOption.Option1)
			{
				radioButton_Option1.Checked = true;
			}
			else
			{
				radioButton_Option1.Checked = false;
			}
			label_Option1Description.Text = m_strOption1Description;

			radioButton_Option2.Text = m_strOption2Caption;
			if (m_eSelectedOption == SelectedOption.Option2)
			{
				radioButton_Option2.Checked = true;
			}
			else
			{
				radioButton_Option2.Checked = false;
			}
			label_Option2Description.Text = m_strOption2Description;

			return itResult;
		}

		public enum SelectedOption
		{
			Option1,
			Option2
		}

		/// <summary>
		/// Each click handler records the choice and clears the other button, so the stored value
		/// and the display stay in step.
		/// </summary>
		private void radioButton_Option1_Click(object sender, EventArgs e)
		{
			m_eSelectedOption = SelectedOption.Option1;
			radioButton_Option2.Checked = false;
		}

		private void radioButton_Option2_Click(object sender, EventArgs e)
		{
			m_eSelectedOption = SelectedOption.Option2;
			radioButton_Option1.Checked = false;
		}

		private void DlgMaintenanceOptions_Load(object sender, EventArgs e)
		{
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Each SetChildIndex(…, 0) call moves its control to the front of the z-order, so the last
		/// control listed ends up topmost.
		/// </summary>
		private void InitializeComponent()
		{
			this.label_Heading2 = new IPLabel();
			this.radioButton_Option1 = new IPRadioButton();
			this.radioButton_Option2 = new IPRadioButton();
			this.label_Explanation = new IPLabel();
			this.pictureBox_Option1Graphic = new System.Windows.Forms.PictureBox();
			this.pictureBox_Option2Graphic = new System.Windows.Forms.PictureBox();
			this.label_Option1Description = new IPLabel();
			this.label_Option2Description = new IPLabel();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option1Graphic)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option2Graphic)).BeginInit();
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
			// label_Heading2
			// 
			this.label_Heading2.AllowWebBrowserDrop = false;
			this.label_Heading2.CSSClass = "font12 colormain bold";
			this.label_Heading2.CSSDivClass = "";
			this.label_Heading2.Location = new System.Drawing.Point(225, 113);
			this.label_Heading2.Margin = new System.Windows.Forms.Padding(0);
			this.label_Heading2.Name = "label_Heading2";
			this.label_Heading2.ScriptErrorsSuppressed = true;
			this.label_Heading2.ScrollBarsEnabled = false;
			this.label_Heading2.Size = new System.Drawing.Size(513, 45);
			this.label_Heading2.TabIndex = 8;
			this.label_Heading2.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// radioButton_Option1
			// 
			this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPUseCustom = false;
			this.radioButton_Option1.Location = new System.Drawing.Point(225, 251);
			this.radioButton_Option1.Name = "radioButton_Option1";
			this.radioButton_Option1.Size = new System.Drawing.Size(500, 35);
			this.radioButton_Option1.TabIndex = 9;
			this.radioButton_Option1.TabStop = true;
			this.radioButton_Option1.Text = "Option 1";
			this.radioButton_Option1.UseVisualStyleBackColor = true;
			this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
			// 
			// radioButton_Option2
			// 
			this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPUseCustom = false;
			this.radioButton_Option2.Location = new System.Drawing.Point(225, 366);
			this.radioButton_Option2.Name = "radioButton_Option2";
			this.radioButton_Option2.Size = new System.Drawing.Size(500, 35);
			this.radioButton_Option2.TabIndex = 10;
			this.radioButton_Option2.TabStop = true;
			this.radioButton_Option2.Text = "Option 2";
			this.radioButton_Option2.UseVisualStyleBackColor = true;
			this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
			// 
			// label_Explanation
			// 
			this.label_Explanation.AllowWebBrowserDrop = false;
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.CSSDivClass = "";
			this.label_Explanation.Location = new System.Drawing.Point(225, 163);
			this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.ScriptErrorsSuppressed = true;
			this.label_Explanation.ScrollBarsEnabled = false;
			this.label_Explanation.Size = new System.Drawing.Size(513, 80);
			this.label_Explanation.TabIndex = 11;
			this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// pictureBox_Option1Graphic
			// 
			this.pictureBox_Option1Graphic.BackgroundImage = Properties.Resources.I_Repair_48px;
			this.pictureBox_Option1Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.pictureBox_Option1Graphic.Location = new System.Drawing.Point(240, 290);
			this.pictureBox_Option1Graphic.Name = "pictureBox_Option1Graphic";
			this.pictureBox_Option1Graphic.Size = new System.Drawing.Size(48, 48);
			this.pictureBox_Option1Graphic.TabIndex = 12;
			this.pictureBox_Option1Graphic.TabStop = false;
			// 
			// pictureBox_Option2Graphic
			// 
			this.pictureBox_Option2Graphic.BackgroundImage = Properties.Resources.I_Uninstall_48px;
			this.pictureBox_Option2Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.pictureBox_Option2Graphic.Location = new System.Drawing.Point(240, 405);
			this.pictureBox_Option2Graphic.Name = "pictureBox_Option2Graphic";
			this.pictureBox_Option2Graphic.Size = new System.Drawing.Size(48, 48);
			this.pictureBox_Option2Graphic.TabIndex = 13;
			this.pictureBox_Option2Graphic.TabStop = false;
			// 
			// label_Option1Description
			// 
			this.label_Option1Description.AllowWebBrowserDrop = false;
			this.label_Option1Description.CSSClass = "font12 colormain";
			this.label_Option1Description.CSSDivClass = "";
			this.label_Option1Description.Location = new System.Drawing.Point(298, 283);
			this.label_Option1Description.Margin = new System.Windows.Forms.Padding(0);
			this.label_Option1Description.Name = "label_Option1Description";
			this.label_Option1Description.ScriptErrorsSuppressed = true;
			this.label_Option1Description.ScrollBarsEnabled = false;
			this.label_Option1Description.Size = new System.Drawing.Size(420, 48);
			this.label_Option1Description.TabIndex = 14;
			this.label_Option1Description.VerticalTextAlign = IPLabel.TextAlign.center;
			// 
			// label_Option2Description
			// 
			this.label_Option2Description.AllowWebBrowserDrop = false;
			this.label_Option2Description.CSSClass = "font12 colormain";
			this.label_Option2Description.CSSDivClass = "";
			this.label_Option2Description.Location = new System.Drawing.Point(298, 398);
			this.label_Option2Description.Margin = new System.Windows.Forms.Padding(0);
			this.label_Option2Description.Name = "label_Option2Description";
			this.label_Option2Description.ScriptErrorsSuppressed = true;
			this.label_Option2Description.ScrollBarsEnabled = false;
			this.label_Option2Description.Size = new System.Drawing.Size(420, 48);
			this.label_Option2Description.TabIndex = 15;
			this.label_Option2Description.VerticalTextAlign = IPLabel.TextAlign.center;
			// 
			// DlgMaintenanceOptions
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.label_Option2Description);
			this.Controls.Add(this.label_Option1Description);
			this.Controls.Add(this.pictureBox_Option2Graphic);
			this.Controls.Add(this.pictureBox_Option1Graphic);
			this.Controls.Add(this.label_Explanation);
			this.Controls.Add(this.radioButton_Option2);
			this.Controls.Add(this.radioButton_Option1);
			this.Controls.Add(this.label_Heading2);
			this.Name = "DlgMaintenanceOptions";
			this.Load += new System.EventHandler(this.DlgMaintenanceOptions_Load);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Heading2, 0);
			this.Controls.SetChildIndex(this.radioButton_Option1, 0);
			this.Controls.SetChildIndex(this.radioButton_Option2, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.pictureBox_Option1Graphic, 0);
			this.Controls.SetChildIndex(this.pictureBox_Option2Graphic, 0);
			this.Controls.SetChildIndex(this.label_Option1Description, 0);
			this.Controls.SetChildIndex(this.label_Option2Description, 0);
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option1Graphic)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option2Graphic)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
