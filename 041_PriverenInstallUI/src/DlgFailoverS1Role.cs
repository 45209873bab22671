/*
 * Shows an installer page with two role choices, each with a caption and a description, plus a
 * graphic that follows the current choice. The caller fills the public string fields and
 * m_eSelectedOption, then calls InitDialogInstance, which runs the template setup and copies them
 * into the controls. Clicking either radio button writes the choice back to m_eSelectedOption and
 * swaps the graphic, so that field holds the user's selection.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public class DlgFailoverS1Role : Dlg_Template
	{
		public enum SelectedOption
		{
			Option1 = 0, 
			Option2
		}

		public string m_strExplanation;

		public string m_strOption1Caption;

		public string m_strOption1Description;

		public string m_strOption2Caption;

		public string m_strOption2Description;

		/// <summary>
		/// As an unset enum field it starts at 0, which is Option1, so the first option is
		/// preselected unless the caller changes it.
		/// </summary>
		public DlgFailoverS1Role.SelectedOption m_eSelectedOption;

		private System.ComponentModel.IContainer components;

		private IPLabel label_Explanation;

		private System.Windows.Forms.PictureBox pictureBox_S1RoleGraphic;

		private IPRadioButton radioButton_Option1;

		private IPRadioButton radioButton_Option2;

		private IPLabel label_Option1Description;

		private IPLabel label_Option2Description;

		/// <summary>
		/// The empty strings keep the Length checks in InitDialogInstance from failing on null. The
		/// explanation and descriptions are assigned as they are, so leaving them empty blanks the
		/// designer placeholder text.
		/// </summary>
		public DlgFailoverS1Role()
		{
			this.InitializeComponent();
			this.m_strExplanation = "";
			this.m_strOption1Description = "";
			this.m_strOption2Description = "";
			this.m_strOption1Caption = "";
			this.m_strOption2Caption = "";
		}

		public int InitDialogInstance()
		{
			// Nothing changes result, so the method always returns 0.
			int result = 0;
			base.InitTemplateDialogInstance();
			this.label_Explanation.Text = this.m_strExplanation;
			// Option captions start empty in the constructor; an empty caption keeps the designer
			// text.
			if (this.m_strOption1Caption.Length > 0)
			{
				this.radioButton_Option1.Text = this.m_strOption1Caption;
			}
			// Only the checked option sets the graphic. A value outside the enum leaves both
			// buttons unchecked and the picture as the designer set it.
			if (this.m_eSelectedOption == DlgFailoverS1Role.SelectedOption.Option1)
			{
				this.radioButton_Option1.Checked = true;
				this.pictureBox_S1RoleGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.FailoverScenario1Primary;
			}
			else
			{
				this.radioButton_Option1.Checked = false;
			}
			this.label_Option1Description.Text = this.m_strOption1Description;
			if (this.m_strOption2Caption.Length > 0)
			{
				this.radioButton_Option2.Text = this.m_strOption2Caption;
			}
			if (this.m_eSelectedOption == DlgFailoverS1Role.SelectedOption.Option2)
			{
				this.radioButton_Option2.Checked = true;
				this.pictureBox_S1RoleGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.FailoverScenario1Secondary;
			}
			else
			{
				this.radioButton_Option2.Checked = false;
			}
			this.label_Option2Description.Text = this.m_strOption2Description;
			return result;
		}

		private void radioButton_Option1_Click(object sender, EventArgs e)
		{
			this.m_eSelectedOption = DlgFailoverS1Role.SelectedOption.Option1;
			// Besides recording the choice, the handler clears the other button and shows the
			// matching graphic, the same pairing InitDialogInstance applies.
			this.radioButton_Option2.Checked = false;
			this.pictureBox_S1RoleGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.FailoverScenario1Primary;
		}

		private void radioButton_Option2_Click(object sender, EventArgs e)
		{
			this.m_eSelectedOption = DlgFailoverS1Role.SelectedOption.Option2;
			this.radioButton_Option1.Checked = false;
			this.pictureBox_S1RoleGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.FailoverScenario1Secondary;
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.label_Explanation = new IPLabel();
			this.pictureBox_S1RoleGraphic = new System.Windows.Forms.PictureBox();
			this.radioButton_Option1 = new IPRadioButton();
			this.radioButton_Option2 = new IPRadioButton();
			this.label_Option1Description = new IPLabel();
			this.label_Option2Description = new IPLabel();
			((System.ComponentModel.ISupportInitialize)this.pictureBox_S1RoleGraphic).BeginInit();
			this.SuspendLayout();
			this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
			this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
			this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
			this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
			this.button_Next.FlatAppearance.BorderSize = 0;
			this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
			this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.Size = new System.Drawing.Size(513, 50);
			this.label_Explanation.TabIndex = 17;
			this.label_Explanation.Text = "Explanation";
			this.pictureBox_S1RoleGraphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.FailoverScenario1Primary;
			this.pictureBox_S1RoleGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
			this.pictureBox_S1RoleGraphic.Location = new System.Drawing.Point(300, 360);
			this.pictureBox_S1RoleGraphic.Name = "pictureBox_S1RoleGraphic";
			this.pictureBox_S1RoleGraphic.Size = new System.Drawing.Size(364, 119);
			this.pictureBox_S1RoleGraphic.TabIndex = 18;
			this.pictureBox_S1RoleGraphic.TabStop = false;
			this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPUseCustom = false;
			this.radioButton_Option1.Location = new System.Drawing.Point(225, 165);
			this.radioButton_Option1.Name = "radioButton_Option1";
			this.radioButton_Option1.Size = new System.Drawing.Size(513, 20);
			this.radioButton_Option1.TabIndex = 4;
			this.radioButton_Option1.TabStop = true;
			this.radioButton_Option1.Text = "Primary";
			this.radioButton_Option1.UseVisualStyleBackColor = true;
			this.radioButton_Option1.Click += new EventHandler(this.radioButton_Option1_Click);
			this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13f, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPUseCustom = false;
			this.radioButton_Option2.Location = new System.Drawing.Point(225, 265);
			this.radioButton_Option2.Name = "radioButton_Option2";
			this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
			this.radioButton_Option2.TabIndex = 5;
			this.radioButton_Option2.TabStop = true;
			this.radioButton_Option2.Text = "Secondary";
			this.radioButton_Option2.UseVisualStyleBackColor = true;
			this.radioButton_Option2.Click += new EventHandler(this.radioButton_Option2_Click);
			this.label_Option1Description.CSSClass = "font12 colormain";
			this.label_Option1Description.Location = new System.Drawing.Point(240, 195);
			this.label_Option1Description.Name = "label_Option1Description";
			this.label_Option1Description.Size = new System.Drawing.Size(498, 50);
			this.label_Option1Description.TabIndex = 21;
			this.label_Option1Description.Text = "Option 1 description";
			this.label_Option2Description.CSSClass = "font12 colormain";
			this.label_Option2Description.Location = new System.Drawing.Point(246, 295);
			this.label_Option2Description.Name = "label_Option2Description";
			this.label_Option2Description.Size = new System.Drawing.Size(498, 50);
			this.label_Option2Description.TabIndex = 22;
			this.label_Option2Description.Text = "Option 2 description";
			base.ClientSize = new System.Drawing.Size(758, 560);
			base.Controls.Add(this.label_Option2Description);
			base.Controls.Add(this.label_Option1Description);
			base.Controls.Add(this.radioButton_Option2);
			base.Controls.Add(this.radioButton_Option1);
			base.Controls.Add(this.pictureBox_S1RoleGraphic);
			base.Controls.Add(this.label_Explanation);
			base.Name = "DlgFailoverS1Role";
			base.Controls.SetChildIndex(this.button_Back, 0);
			base.Controls.SetChildIndex(this.button_Next, 0);
			base.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			base.Controls.SetChildIndex(this.label_Explanation, 0);
			base.Controls.SetChildIndex(this.pictureBox_S1RoleGraphic, 0);
			base.Controls.SetChildIndex(this.radioButton_Option1, 0);
			base.Controls.SetChildIndex(this.radioButton_Option2, 0);
			base.Controls.SetChildIndex(this.label_Option1Description, 0);
			base.Controls.SetChildIndex(this.label_Option2Description, 0);
			((System.ComponentModel.ISupportInitialize)this.pictureBox_S1RoleGraphic).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
