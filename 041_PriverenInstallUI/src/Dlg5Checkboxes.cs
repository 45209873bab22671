/*
 * Shows an explanation text and up to five checkboxes on one installer wizard page, each checkbox
 * with a comment label under it. Callers fill the public caption, comment, initial-state and
 * disable fields, then call InitDialogInstance to copy them onto the controls. An option whose
 * caption is empty is hidden together with its comment, and its state is forced to false. While
 * the page is shown, each checkbox's Click handler writes the box's state back to its m_bOptionN
 * field, so those fields hold the user's choices.
 */
using Priveren.InstallUI;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public class Dlg5Checkboxes : Dlg_Template
	{
		public string  m_strExplanation;
		/// <summary>
		/// Captions for the five checkboxes; an empty caption hides that option and its comment.
		/// </summary>
		public string  m_strOption1Caption;
		public string  m_strOption2Caption;
		public string  m_strOption3Caption;
		public string  m_strOption4Caption;
		public string  m_strOption5Caption;
		/// <summary>
		/// Text for the label under each checkbox, applied only when that option's caption is
		/// non-empty.
		/// </summary>
		public string  m_strOption1Comment;
		public string  m_strOption2Comment;
		public string  m_strOption3Comment;
		public string  m_strOption4Comment;
		public string  m_strOption5Comment;

		/// <summary>
		/// Initial checked state on input and the user's choice afterwards; reset to false when the
		/// option is hidden.
		/// </summary>
		public bool    m_bOption1;
		public bool    m_bOption2;
		public bool    m_bOption3;
		public bool    m_bOption4;
		public bool    m_bOption5;

		/// <summary>
		/// When true, the option is still shown but its checkbox is disabled, so the user cannot
		/// change its value.
		/// </summary>
		public bool    m_bDisableOption1;
		public bool    m_bDisableOption2;
		public bool    m_bDisableOption3;
		public bool    m_bDisableOption4;
		public bool    m_bDisableOption5;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.Container components = null;
		private IPLabel label_Explanation;
		private IPCheckBox checkBox_Option1;
		private IPCheckBox checkBox_Option2;
		private IPCheckBox checkBox_Option3;
		private IPCheckBox checkBox_Option4;
		private IPCheckBox checkBox_Option5;
		private IPLabel label_Option1Comment;
		private IPLabel label_Option2Comment;
		private IPLabel label_Option3Comment;
		private IPLabel label_Option4Comment;
		private IPLabel label_Option5Comment;

		/// <summary>
		/// Captions start empty, so all five options stay hidden unless their captions are set
		/// before InitDialogInstance runs; m_bOptionN keep their default false.
		/// </summary>
		public Dlg5Checkboxes()
		{
			InitializeComponent();

			m_strExplanation = "";
			m_strOption1Caption = "";
			m_strOption2Caption = "";
			m_strOption3Caption = "";
			m_strOption4Caption = "";
			m_strOption5Caption = "";

			m_bDisableOption1 = false;
			m_bDisableOption2 = false;
			m_bDisableOption3 = false;
			m_bDisableOption4 = false;
			m_bDisableOption5 = false;

			m_strOption1Comment = "";
			m_strOption2Comment = "";
			m_strOption3Comment = "";
			m_strOption4Comment = "";
			m_strOption5Comment = "";
		}

		#region public methods

		/// <summary>
		/// Call after the public fields are set and before the page is shown; the shown code always
		/// returns 0.
		/// </summary>
		public int InitDialogInstance()
		{
			int iRC = 0;

			InitTemplateDialogInstance();

			label_Explanation.Text = m_strExplanation;

			if ( m_strOption1Caption.Length == 0 ) {
				checkBox_Option1.Visible = false;
				checkBox_Option1.Checked = false;
				m_bOption1 = false;

				label_Option1Comment.Visible = false;
			}
			else {
				checkBox_Option1.Text = m_strOption1Caption;
				if ( m_bOption1 )
					checkBox_Option1.Checked = true;
				else
					checkBox_Option1.Checked = false;

				// This only ever sets Enabled to false; a box disabled by an earlier call stays
				// disabled even if the flag is later cleared.
				if ( m_bDisableOption1 )
					checkBox_Option1.Enabled = false;

				label_Option1Comment.Text = m_strOption1Comment;
			}

			if ( m_strOption2Caption.Length == 0 ) {
				checkBox_Option2.Visible = false;
				checkBox_Option2.Checked = false;
				m_bOption2 = false;

				label_Option2Comment.Visible = false;
			}
			else {
				checkBox_Option2.Text = m_strOption2Caption;
				if ( m_bOption2 )
					checkBox_Option2.Checked = true;
				else
					checkBox_Option2.Checked = false;

				if ( m_bDisableOption2 )
					checkBox_Option2.Enabled = false;

				label_Option2Comment.Text = m_strOption2Comment;
			}

			if ( m_strOption3Caption.Length == 0 ) {
				checkBox_Option3.Visible = false;
				checkBox_Option3.Checked = false;
				m_bOption3 = false;

				label_Option3Comment.Visible = false;
			}
			else {
				checkBox_Option3.Text = m_strOption3Caption;
				if ( m_bOption3 )
					checkBox_Option3.Checked = true;
				else
					checkBox_Option3.Checked = false;

				if ( m_bDisableOption3 )
					checkBox_Option3.Enabled = false;

				label_Option3Comment.Text = m_strOption3Comment;
			}

			if ( m_strOption4Caption.Length == 0 ) {
				checkBox_Option4.Visible = false;
				checkBox_Option4.Checked = false;
				m_bOption4 = false;

				label_Option4Comment.Visible = false;
			}
			else {
				checkBox_Option4.Text = m_strOption4Caption;
				if ( m_bOption4 )
					checkBox_Option4.Checked = true;
				else
					checkBox_Option4.Checked = false;

				if ( m_bDisableOption4 )
					checkBox_Option4.Enabled = false;

				label_Option4Comment.Text = m_strOption4Comment;
			}

			if ( m_strOption5Caption.Length == 0 )
			{
				checkBox_Option5.Visible = false;
				checkBox_Option5.Checked = false;
				m_bOption5 = false;

				label_Option5Comment.Visible = false;
			}
			else
			{
				checkBox_Option5.Text = m_strOption5Caption;
				if ( m_bOption5 )
					checkBox_Option5.Checked = true;
				else
					checkBox_Option5.Checked = false;

				if ( m_bDisableOption5 )
					checkBox_Option5.Enabled = false;

				label_Option5Comment.Text = m_strOption5Comment;
			}

			return iRC;
		}
		#endregion public methods

		#region UI handling
		/// <summary>
		/// Reads Checked after the click has toggled it, so m_bOption1 mirrors the box's new state;
		/// options 2 to 5 follow the same pattern.
		/// </summary>
		private void checkBox_Option1_Click(object sender, EventArgs e)
		{
			if ( checkBox_Option1.Checked )
				m_bOption1 = true;
			else
				m_bOption1 = false;
		}

		private void checkBox_Option2_Click(object sender, EventArgs e)
		{
			if ( checkBox_Option2.Checked )
				m_bOption2 = true;
			else
				m_bOption2 = false;
		}

		private void checkBox_Option3_Click(object sender, EventArgs e)
		{
			if ( checkBox_Option3.Checked )
				m_bOption3 = true;
			else
				m_bOption3 = false;
		}

		private void checkBox_Option4_Click(object sender, EventArgs e)
		{
			if ( checkBox_Option4.Checked )
				m_bOption4 = true;
			else
				m_bOption4 = false;
		}

		private void checkBox_Option5_Click(object sender, EventArgs e)
		{
			if ( checkBox_Option5.Checked )
				m_bOption5 = true;
			else
				m_bOption5 = false;
		}

		#endregion UI handling

		#region Windows Form Designer generated code
		/// <summary>
		/// Disposes the designer component container only when called with disposing true, then
		/// lets the base class release its own resources.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Rows are 65 pixels apart: checkboxes sit at y 183, 248, 313, 378 and 443, and each
		/// comment label sits 25 pixels lower and 17 pixels further right. SetChildIndex(…, 0)
		/// brings each control to the front in turn, so the last one moved ends up on top.
		/// </summary>
		private void InitializeComponent()
		{
			this.label_Explanation = new IPLabel();
			this.checkBox_Option1 = new IPCheckBox();
			this.checkBox_Option2 = new IPCheckBox();
			this.checkBox_Option3 = new IPCheckBox();
			this.checkBox_Option4 = new IPCheckBox();
			this.checkBox_Option5 = new IPCheckBox();
			this.label_Option1Comment = new IPLabel();
			this.label_Option2Comment = new IPLabel();
			this.label_Option3Comment = new IPLabel();
			this.label_Option4Comment = new IPLabel();
			this.label_Option5Comment = new IPLabel();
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
			// label_Explanation
			// 
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.Size = new System.Drawing.Size(513, 60);
			this.label_Explanation.TabIndex = 28;
			this.label_Explanation.Text = "Explanation";
			// 
			// checkBox_Option1
			// 
			this.checkBox_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.checkBox_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_Option1.IPUseCustom = false;
			this.checkBox_Option1.Location = new System.Drawing.Point(225, 183);
			this.checkBox_Option1.Name = "checkBox_Option1";
			this.checkBox_Option1.Size = new System.Drawing.Size(500, 20);
			this.checkBox_Option1.TabIndex = 4;
			this.checkBox_Option1.Text = "Option 1";
			this.checkBox_Option1.UseVisualStyleBackColor = true;
			this.checkBox_Option1.Click += new System.EventHandler(this.checkBox_Option1_Click);
			// 
			// checkBox_Option2
			// 
			this.checkBox_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_Option2.IPUseCustom = false;
			this.checkBox_Option2.Location = new System.Drawing.Point(225, 248);
			this.checkBox_Option2.Name = "checkBox_Option2";
			this.checkBox_Option2.Size = new System.Drawing.Size(500, 20);
			this.checkBox_Option2.TabIndex = 5;
			this.checkBox_Option2.Text = "Option 2";
			this.checkBox_Option2.UseVisualStyleBackColor = true;
			this.checkBox_Option2.Click += new System.EventHandler(this.checkBox_Option2_Click);
			// 
			// checkBox_Option3
			// 
			this.checkBox_Option3.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_Option3.IPUseCustom = false;
			this.checkBox_Option3.Location = new System.Drawing.Point(225, 313);
			this.checkBox_Option3.Name = "checkBox_Option3";
			this.checkBox_Option3.Size = new System.Drawing.Size(500, 20);
			this.checkBox_Option3.TabIndex = 6;
			this.checkBox_Option3.Text = "Option 3";
			this.checkBox_Option3.UseVisualStyleBackColor = true;
			this.checkBox_Option3.Click += new System.EventHandler(this.checkBox_Option3_Click);
			// 
			// checkBox_Option4
			// 
			this.checkBox_Option4.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option4.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_Option4.IPUseCustom = false;
			this.checkBox_Option4.Location = new System.Drawing.Point(225, 378);
			this.checkBox_Option4.Name = "checkBox_Option4";
			this.checkBox_Option4.Size = new System.Drawing.Size(500, 20);
			this.checkBox_Option4.TabIndex = 7;
			this.checkBox_Option4.Text = "Option 4";
			this.checkBox_Option4.UseVisualStyleBackColor = true;
			this.checkBox_Option4.Click += new System.EventHandler(this.checkBox_Option4_Click);
			// 
			// checkBox_Option5
			// 
			this.checkBox_Option5.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option5.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
			this.checkBox_Option5.IPUseCustom = false;
			this.checkBox_Option5.Location = new System.Drawing.Point(225, 443);
			this.checkBox_Option5.Name = "checkBox_Option5";
			this.checkBox_Option5.Size = new System.Drawing.Size(500, 20);
			this.checkBox_Option5.TabIndex = 8;
			this.checkBox_Option5.Text = "Option 5";
			this.checkBox_Option5.UseVisualStyleBackColor = true;
			this.checkBox_Option5.Click += new System.EventHandler(this.checkBox_Option5_Click);
			// 
			// label_Option1Comment
			// 
			this.label_Option1Comment.CSSClass = "font12 colormain";
			this.label_Option1Comment.Location = new System.Drawing.Point(242, 208);
			this.label_Option1Comment.Name = "label_Option1Comment";
			this.label_Option1Comment.Size = new System.Drawing.Size(483, 30);
			this.label_Option1Comment.TabIndex = 34;
			this.label_Option1Comment.Text = "Option 1 Comment";
			// 
			// label_Option2Comment
			// 
			this.label_Option2Comment.CSSClass = "font12 colormain";
			this.label_Option2Comment.Location = new System.Drawing.Point(242, 273);
			this.label_Option2Comment.Name = "label_Option2Comment";
			this.label_Option2Comment.Size = new System.Drawing.Size(483, 30);
			this.label_Option2Comment.TabIndex = 35;
			this.label_Option2Comment.Text = "Option 2 Comment";
			// 
			// label_Option3Comment
			// 
			this.label_Option3Comment.CSSClass = "font12 colormain";
			this.label_Option3Comment.Location = new System.Drawing.Point(242, 338);
			this.label_Option3Comment.Name = "label_Option3Comment";
			this.label_Option3Comment.Size = new System.Drawing.Size(483, 30);
			this.label_Option3Comment.TabIndex = 36;
			this.label_Option3Comment.Text = "Option 3 Comment";
			// 
			// label_Option4Comment
			// 
			this.label_Option4Comment.CSSClass = "font12 colormain";
			this.label_Option4Comment.Location = new System.Drawing.Point(242, 403);
			this.label_Option4Comment.Name = "label_Option4Comment";
			this.label_Option4Comment.Size = new System.Drawing.Size(483, 30);
			this.label_Option4Comment.TabIndex = 37;
			this.label_Option4Comment.Text = "Option 4 Comment";
			// 
			// label_Option5Comment
			// 
			this.label_Option5Comment.CSSClass = "font12 colormain";
			this.label_Option5Comment.Location = new System.Drawing.Point(242, 468);
			this.label_Option5Comment.Name = "label_Option5Comment";
			this.label_Option5Comment.Size = new System.Drawing.Size(483, 30);
			this.label_Option5Comment.TabIndex = 38;
			this.label_Option5Comment.Text = "Option 5 Comment";
			// 
			// Dlg5Checkboxes
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.label_Option5Comment);
			this.Controls.Add(this.label_Option4Comment);
			this.Controls.Add(this.label_Option3Comment);
			this.Controls.Add(this.label_Option2Comment);
			this.Controls.Add(this.label_Option1Comment);
			this.Controls.Add(this.checkBox_Option5);
			this.Controls.Add(this.checkBox_Option4);
			this.Controls.Add(this.checkBox_Option3);
			this.Controls.Add(this.checkBox_Option2);
			this.Controls.Add(this.checkBox_Option1);
			this.Controls.Add(this.label_Explanation);
			this.Name = "Dlg5Checkboxes";
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.checkBox_Option1, 0);
			this.Controls.SetChildIndex(this.checkBox_Option2, 0);
			this.Controls.SetChildIndex(this.checkBox_Option3, 0);
			this.Controls.SetChildIndex(this.checkBox_Option4, 0);
			this.Controls.SetChildIndex(this.checkBox_Option5, 0);
			this.Controls.SetChildIndex(this.label_Option1Comment, 0);
			this.Controls.SetChildIndex(this.label_Option2Comment, 0);
			this.Controls.SetChildIndex(this.label_Option3Comment, 0);
			this.Controls.SetChildIndex(this.label_Option4Comment, 0);
			this.Controls.SetChildIndex(this.label_Option5Comment, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion
	}
}
