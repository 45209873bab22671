/*
 * Shows a wizard page with two radio options, where only the second option enables two text boxes,
 * the second of them masked with '*'. The caller fills the public m_str* fields and
 * m_eSelectedOption, then calls InitDialogInstance, which copies them onto the controls. An empty
 * option caption hides that option and forces the other one. The click handlers keep
 * m_eSelectedOption and the text boxes' Enabled state in step. On FormClosing the box contents are
 * written back into m_strTextbox1 and m_strTextbox2 only when Option2 is selected.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public class Dlg2RadioButtons2Textboxes : Dlg_Template
	{
		public string m_strExplanation;
		public string m_strTextbox1Caption;
		public string m_strTextbox2Caption;
		public string m_strOption1Caption;
		public string m_strOption1Description;
		public string m_strOption2Caption;
		public string m_strTextbox1;
		public string m_strTextbox2;
		/// <summary>
		/// Which radio button is checked, read by InitDialogInstance and kept current by the two
		/// click handlers.
		/// </summary>
		public SelectedOption m_eSelectedOption;

		private System.ComponentModel.IContainer components;
		private IPLabel label_Explanation;
		private IPLabel label_Textbox1;
		private IPLabel label_Textbox2;
		private IPTextBox textBox1;
		private IPTextBox textBox2;
		private IPRadioButton radioButton_Option1;
		private IPRadioButton radioButton_Option2;
		private System.Windows.Forms.Panel panel_Option1Description;

		public enum SelectedOption 
		{
			Option1,
			Option2
		};

		/// <summary>
		/// A RichTextBox that rewrites each focus-gain message into a focus-loss message, so the
		/// base control handles gaining focus as losing it.
		/// </summary>
		private class ViewOnlyRichTextBox : RichTextBox
		{
			private const int WM_SETFOCUS = 0x7;
			private const int WM_KILLFOCUS = 0x8;

			protected override void WndProc(ref Message m)
			{
				if (m.Msg == WM_SETFOCUS)
				{
					m.Msg = WM_KILLFOCUS;
				}
				base.WndProc(ref m);
			}
		}

		private const string DEFAULT_MSGBOX_TITLE = "Installation Error";
		private const string DEFAULT_MISMATCH_ERR_MSG = "Password and confirmation do not match.";

		public Dlg2RadioButtons2Textboxes()
		{
			InitializeComponent();
			
			m_strExplanation = "";
			m_strTextbox1Caption = "";
			m_strTextbox2Caption = "";
			m_strOption1Caption = "Option1Caption";
			m_strOption1Description = "";
			m_strOption2Caption = "Option2Caption";
			m_strTextbox1 = "";
			m_strTextbox2 = "";
			m_eSelectedOption = SelectedOption.Option1;
		}

		private void SetOption1DescriptionText()
		{
			// Clearing first means a repeated call replaces the previous description label instead
			// of adding a second one.
			panel_Option1Description.Controls.Clear();

			// With no description the panel is left empty.
			if (String.IsNullOrEmpty(m_strOption1Description))
			{
				return;
			}

			IPLabel label_Option1Description = new IPLabel();
			label_Option1Description.Name = "HTMLTextBox_Option1Description";
			label_Option1Description.CSSClass = "font11 colormain";
			label_Option1Description.Size = panel_Option1Description.Size;
			label_Option1Description.Margin = new Padding(0,0,0,0);
			label_Option1Description.Dock = DockStyle.Fill;
			label_Option1Description.TabStop = false;
			label_Option1Description.Text = m_strOption1Description;

			panel_Option1Description.Controls.Add(label_Option1Description);
		}


		public int InitDialogInstance()
		{
			int nRetValue = 0;

			// The template part of the dialog is set up before this dialog's own fields are
			// applied.
			InitTemplateDialogInstance();

			label_Explanation.Text = m_strExplanation;

			// The caption strings must be non-null, because Length is read without a null check.
			if( m_strTextbox1Caption.Length > 0 )
				label_Textbox1.Text = m_strTextbox1Caption;

			if( m_strTextbox2Caption.Length > 0 )
				label_Textbox2.Text = m_strTextbox2Caption;


			// If both option captions are empty, this branch sets Option2 and the next one sets it
			// back to Option1, so Option1 wins.
			if (m_strOption1Caption.Length > 0)
			{
				radioButton_Option1.Text = m_strOption1Caption;
			}
			else
			{
				radioButton_Option1.Visible = false;
				panel_Option1Description.Visible = false;
				m_eSelectedOption = SelectedOption.Option2;
			}

			if (m_strOption2Caption.Length > 0)
			{
				radioButton_Option2.Text = m_strOption2Caption;
			}
			else
			{
				radioButton_Option2.Visible = false;
				textBox1.Visible = false;
				textBox2.Visible = false;
				label_Textbox1.Visible = false;
				label_Textbox2.Visible = false;
				m_eSelectedOption = SelectedOption.Option1;
			}

			textBox1.Text = m_strTextbox1;
			textBox2.Text = m_strTextbox2;


			// The text boxes start enabled from the designer, so they only need disabling here for
			// Option1.
			if (m_eSelectedOption == SelectedOption.Option1)
			{
				radioButton_Option1.Checked = true;
				textBox1.Enabled = false;
				textBox2.Enabled = false;
			}

			if (m_eSelectedOption == SelectedOption.Option2)
			{
                radioButton_Option2.Checked = true;
			}

			SetOption1DescriptionText();

			return nRetValue;

		}//InitDialogInstance()


		private void Dlg2RadioButtons2Textboxes_FormClosing(object sender, FormClosingEventArgs e)
		{
			// With Option1 selected the caller's original m_strTextbox values are kept, whatever
			// is typed into the disabled boxes.
			if (m_eSelectedOption == SelectedOption.Option2)
			{
			    m_strTextbox1 = textBox1.Text;
			    m_strTextbox2 = textBox2.Text;
			}

		}

		private void radioButton_Option1_Click(object sender, EventArgs e)
		{
			m_eSelectedOption = SelectedOption.Option1;
			textBox1.Enabled = false;
			textBox2.Enabled = false;

		}

		private void radioButton_Option2_Click(object sender, EventArgs e)
		{
			m_eSelectedOption = SelectedOption.Option2;
			textBox1.Enabled = true;
			textBox2.Enabled = true;
		}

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
			this.label_Textbox1 = new IPLabel();
			this.label_Textbox2 = new IPLabel();
			this.textBox1 = new IPTextBox();
			this.textBox2 = new IPTextBox();
			this.radioButton_Option1 = new IPRadioButton();
			this.radioButton_Option2 = new IPRadioButton();
			this.panel_Option1Description = new System.Windows.Forms.Panel();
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
			this.label_Explanation.Size = new System.Drawing.Size(513, 110);
			this.label_Explanation.TabIndex = 28;
			this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// label_Textbox1
			// 
			this.label_Textbox1.AllowWebBrowserDrop = false;
			this.label_Textbox1.CSSClass = "font12 colormain";
			this.label_Textbox1.CSSDivClass = "";
			this.label_Textbox1.Location = new System.Drawing.Point(240, 353);
			this.label_Textbox1.Margin = new System.Windows.Forms.Padding(0);
			this.label_Textbox1.Name = "label_Textbox1";
			this.label_Textbox1.ScriptErrorsSuppressed = true;
			this.label_Textbox1.ScrollBarsEnabled = false;
			this.label_Textbox1.Size = new System.Drawing.Size(340, 15);
			this.label_Textbox1.TabIndex = 29;
			this.label_Textbox1.VerticalTextAlign = IPLabel.TextAlign.bottom;
			// 
			// label_Textbox2
			// 
			this.label_Textbox2.AllowWebBrowserDrop = false;
			this.label_Textbox2.CSSClass = "font12 colormain";
			this.label_Textbox2.CSSDivClass = "";
			this.label_Textbox2.Location = new System.Drawing.Point(240, 413);
			this.label_Textbox2.Margin = new System.Windows.Forms.Padding(0);
			this.label_Textbox2.Name = "label_Textbox2";
			this.label_Textbox2.ScriptErrorsSuppressed = true;
			this.label_Textbox2.ScrollBarsEnabled = false;
			this.label_Textbox2.Size = new System.Drawing.Size(340, 15);
			this.label_Textbox2.TabIndex = 30;
			this.label_Textbox2.VerticalTextAlign = IPLabel.TextAlign.top;
			// 
			// textBox1
			// 
			this.textBox1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.textBox1.IPUseCustom = false;
			this.textBox1.Location = new System.Drawing.Point(240, 370);
			this.textBox1.MaxLength = 512;
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(340, 21);
			this.textBox1.TabIndex = 4;
			// 
			// textBox2
			// 
			this.textBox2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.textBox2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.textBox2.IPUseCustom = false;
			this.textBox2.Location = new System.Drawing.Point(240, 430);
			this.textBox2.MaxLength = 512;
			this.textBox2.Name = "textBox2";
			this.textBox2.PasswordChar = '*';
			this.textBox2.Size = new System.Drawing.Size(340, 21);
			this.textBox2.TabIndex = 5;
			// 
			// radioButton_Option1
			// 
			this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option1.IPUseCustom = false;
			this.radioButton_Option1.Location = new System.Drawing.Point(225, 228);
			this.radioButton_Option1.Name = "radioButton_Option1";
			this.radioButton_Option1.Size = new System.Drawing.Size(513, 40);
			this.radioButton_Option1.TabIndex = 35;
			this.radioButton_Option1.TabStop = true;
			this.radioButton_Option1.Text = "Option 1";
			this.radioButton_Option1.UseVisualStyleBackColor = true;
			this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
			// 
			// radioButton_Option2
			// 
			this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
			this.radioButton_Option2.IPUseCustom = false;
			this.radioButton_Option2.Location = new System.Drawing.Point(225, 310);
			this.radioButton_Option2.Name = "radioButton_Option2";
			this.radioButton_Option2.Size = new System.Drawing.Size(500, 40);
			this.radioButton_Option2.TabIndex = 36;
			this.radioButton_Option2.TabStop = true;
			this.radioButton_Option2.Text = "Option 2";
			this.radioButton_Option2.UseVisualStyleBackColor = true;
			this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
			// 
			// panel_Option1Description
			// 
			this.panel_Option1Description.Location = new System.Drawing.Point(240, 270);
			this.panel_Option1Description.Name = "panel_Option1Description";
			this.panel_Option1Description.Size = new System.Drawing.Size(483, 30);
			this.panel_Option1Description.TabIndex = 37;
			// 
			// Dlg2RadioButtons2Textboxes
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.panel_Option1Description);
			this.Controls.Add(this.radioButton_Option2);
			this.Controls.Add(this.radioButton_Option1);
			this.Controls.Add(this.textBox2);
			this.Controls.Add(this.textBox1);
			this.Controls.Add(this.label_Textbox2);
			this.Controls.Add(this.label_Textbox1);
			this.Controls.Add(this.label_Explanation);
			this.Name = "Dlg2RadioButtons2Textboxes";
			this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg2RadioButtons2Textboxes_FormClosing);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.label_Textbox1, 0);
			this.Controls.SetChildIndex(this.label_Textbox2, 0);
			this.Controls.SetChildIndex(this.textBox1, 0);
			this.Controls.SetChildIndex(this.textBox2, 0);
			this.Controls.SetChildIndex(this.radioButton_Option1, 0);
			this.Controls.SetChildIndex(this.radioButton_Option2, 0);
			this.Controls.SetChildIndex(this.panel_Option1Description, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

	}
}
