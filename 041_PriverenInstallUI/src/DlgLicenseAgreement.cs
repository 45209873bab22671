using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;
using System.Drawing.Printing;

namespace Priveren.InstallUI
{
	/// <summary>
	/// Licence page. The caller sets the public m_ fields, then calls InitDialogInstance;
	/// m_bOption1 and m_bOption2 carry the checkbox states back afterwards.
	/// </summary>
	public class DlgLicenseAgreement : Priveren.InstallUI.Dlg_Template
	{
		private string strEULAText;
		private PrintDocument pdPrintDoc;
		private string strStringToPrint;

		public string m_strExplanation;
		public string m_strEULAFile;
		public string m_strPrintButtonCaption;
		public string m_strOption1Caption;
		public string m_strOption2Caption;
		public string m_strHyperlink1Caption;
		public bool m_bOption1;
		public bool m_bOption2;

		public bool m_bRequireOption1ToContinue;
		public bool m_bRequireOption2ToContinue;

		private System.ComponentModel.IContainer components = null;
		private IPLabel label_Explanation;
		private System.Windows.Forms.RichTextBox richTextBox_EULA;
		private System.Windows.Forms.Button button_Print;
		private IPCheckBox checkBox_Option1;
		private IPCheckBox checkBox_Option2;
		private IPLabel linkLabel_Option2Link;

		public DlgLicenseAgreement()
		{
			InitializeComponent();

			//InstallScript variables
			m_strExplanation = "";
			m_strEULAFile = "";
			m_strPrintButtonCaption = "";
			m_strOption1Caption = "";
			m_strOption2Caption = "";
			m_strHyperlink1Caption = "";
			m_bOption1 = false;
			m_bOption2 = false;

			//initialize default values
			m_bRequireOption1ToContinue = false;
			m_bRequireOption2ToContinue = false;
		}

		/// <summary>
		/// Never throws: on any read failure the returned text is an error message, which is then
		/// shown and printed like licence text. The reader is not closed if ReadToEnd throws.
		/// </summary>
		private string ReadEULA(string strFile)
		{
			string strEULA = "";

			try
			{
				//try to read the file
				StreamReader objStreamReader = new StreamReader(strFile, true);
				strEULA = objStreamReader.ReadToEnd();
				objStreamReader.Close();
			}
			catch (Exception ex)
			{
				//if there is a problem, return an error message instead
				strEULA = "Error occurred while attempting to read the file: " + ex.ToString();
			}

			return strEULA;
		}

		public int InitDialogInstance()
		{
			int itResult = 0;

			//standard API call, must include this line 
			InitTemplateDialogInstance();

			//initialize strings
			label_Explanation.Text = m_strExplanation;

			//only display the EULA if there are not currently issues with the path
			if ((!string.IsNullOrEmpty(m_strEULAFile)) && (File.Exists(m_strEULAFile)))
			{
				//now actually load the file
				strEULAText = ReadEULA(m_strEULAFile);

				//try to open the file as RTF. If that fails, just use it as text
				try
				{
					// Setting Rtf throws on input that is not valid RTF, so plain text files fall
					// through to the catch and are shown as text.
					richTextBox_EULA.Rtf = strEULAText;
				}
				catch
				{
					//failed, clear out the RTF
					richTextBox_EULA.Rtf = "";

					//just use the text instead
					richTextBox_EULA.Text = strEULAText;
				}
			}

			//establish the print document
			pdPrintDoc = new PrintDocument();

			//add an event to handle the printing of the document
			pdPrintDoc.PrintPage += new PrintPageEventHandler(this.pdPrintDoc_PrintPage);

			//assign the text of the Print EULA button
			if (m_strPrintButtonCaption.Length > 0)
			{
				button_Print.Text = m_strPrintButtonCaption;
			}

			//set if the options are visible at all and initialize their text, values, and states
			if (m_strOption1Caption.Length == 0)
			{
				checkBox_Option1.Visible = false;
			}
			else
			{
				checkBox_Option1.Text = m_strOption1Caption;

				// Only a required option touches button_Next here, and option 2 runs after option
				// 1, so with both required and option 1 unchecked but option 2 checked, Next ends
				// up enabled until a checkbox is clicked.
				if (m_bOption1 == true)
				{
					checkBox_Option1.Checked = true;

					if (m_bRequireOption1ToContinue == true)
					{
						button_Next.Enabled = true;
					}
				}
				else
				{
					checkBox_Option1.Checked = false;

					if (m_bRequireOption1ToContinue == true)
					{
						button_Next.Enabled = false;
					}
				}
			}

			// The caption fields must not be null: Length is read without a check, unlike
			// m_strEULAFile.
			if (m_strOption2Caption.Length == 0)
			{
				checkBox_Option2.Visible = false;
			}
			else
			{
				checkBox_Option2.Text = m_strOption2Caption;

				if (m_bOption2 == true)
				{
					checkBox_Option2.Checked = true;

					if (m_bRequireOption2ToContinue == true)
					{
						button_Next.Enabled = true;
					}
				}
				else
				{
					checkBox_Option2.Checked = false;

					if (m_bRequireOption2ToContinue == true)
					{
						button_Next.Enabled = false;
					}
				}
			}

			//set the hyperlink
			linkLabel_Option2Link.Text = m_strHyperlink1Caption;
			if (m_strHyperlink1Caption.Length == 0)
			{
				linkLabel_Option2Link.Visible = false;
			}


			return itResult;
		}

		/// <summary>
		/// Option 1 is checked last so that it takes focus when both required options are
		/// unchecked.
		/// </summary>
		private void DlgLicenseAgreement_Shown(object sender, EventArgs e)
		{
			if (m_bRequireOption2ToContinue == true)
			{
				if (checkBox_Option2.Checked == false)
				{
					checkBox_Option2.Focus();
				}
			}

			if (m_bRequireOption1ToContinue == true)
			{
				if (checkBox_Option1.Checked == false)
				{
					checkBox_Option1.Focus();
				}
			}
		}

		private void checkBox_Option1_Click(object sender, EventArgs e)
		{
			//record the new status of the checkbox in a var that is mailed back to the install code
			if (checkBox_Option1.Checked == true)
			{
				m_bOption1 = true;
			}
			else
			{
				m_bOption1 = false;
			}

			//set if a click is allowed to move them forward
			if ((m_bRequireOption1ToContinue == true) && (checkBox_Option1.Checked == false))
			{
				button_Next.Enabled = false;
			}
			else if ((m_bRequireOption2ToContinue == true) && (checkBox_Option2.Checked == false))
			{
				//Option2 is required to progress and is not checked
				button_Next.Enabled = false;
			}
			else
			{
				button_Next.Enabled = true;
			}

			//move focus on to next button
			if (m_bRequireOption1ToContinue == true)
			{
				if ((checkBox_Option1.Checked == true) && (button_Next.Enabled == true))
				{
					button_Next.Focus();
				}
			}
		}

		private void checkBox_Option2_Click(object sender, EventArgs e)
		{
			//record the new status of the checkbox in a var that is mailed back to the install code
			if (checkBox_Option2.Checked == true)
			{
				m_bOption2 = true;
			}
			else
			{
				m_bOption2 = false;
			}

			//set if a click is allowed to move them forward
			if ((m_bRequireOption1ToContinue == true) && (checkBox_Option1.Checked == false))
			{
				button_Next.Enabled = false;
			}
			else if ((m_bRequireOption2ToContinue == true) && (checkBox_Option2.Checked == false))
			{
				//Option2 is required to progress and is not checked
				button_Next.Enabled = false;
			}
			else
			{
				button_Next.Enabled = true;
			}

			//move focus on to next button
			if (m_bRequireOption2ToContinue == true)
			{
				if ((checkBox_Option2.Checked == true) && (button_Next.Enabled == true))
				{
					button_Next.Focus();
				}
			}
		}

		private void button_Print_Click(object sender, EventArgs e)
		{
			PrintDialog objPrintDialog = new PrintDialog();
			objPrintDialog.Document = pdPrintDoc;

			if (objPrintDialog.ShowDialog() != DialogResult.OK)
			{
				//move along if silly things stop you from wanting to print
				return;
			}

			// Reset on every print so a second print starts from the first page; the PrintPage
			// handler consumes this copy. With no file loaded, an empty document is printed.
			strStringToPrint = (strEULAText != null) ? richTextBox_EULA.Text : "";
			pdPrintDoc.Print();
		}

		/// <summary>
		/// Called once per page. Example: 5000 characters of which 1800 fit the margins leaves
		/// 3200, so another page is requested.
		/// </summary>
		private void pdPrintDoc_PrintPage(object sender, PrintPageEventArgs e)
		{
			int charactersOnPage = 0;
			int linesPerPage = 0;

			// Sets the value of charactersOnPage to the number of characters 
			// of stringToPrint that will fit within the bounds of the page.
			e.Graphics.MeasureString(strStringToPrint, richTextBox_EULA.Font, e.MarginBounds.Size, StringFormat.GenericTypographic, out charactersOnPage, out linesPerPage);

			// Draws the string within the bounds of the page
			e.Graphics.DrawString(strStringToPrint, richTextBox_EULA.Font, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic);

			// Remove the portion of the string that has been printed.
			strStringToPrint = strStringToPrint.Substring(charactersOnPage);

			// Check to see if more pages are to be printed.
			e.HasMorePages = (strStringToPrint.Length > 0);
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.label_Explanation = new IPLabel();
			this.richTextBox_EULA = new System.Windows.Forms.RichTextBox();
			this.button_Print = new System.Windows.Forms.Button();
			this.checkBox_Option1 = new IPCheckBox();
			this.checkBox_Option2 = new IPCheckBox();
			this.linkLabel_Option2Link = new IPLabel();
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
			// label_Explanation
			// 
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.Location = new System.Drawing.Point(225, 113);
			this.label_Explanation.Name = "label_Explanation";
			this.label_Explanation.Size = new System.Drawing.Size(408, 43);
			this.label_Explanation.TabIndex = 16;
			this.label_Explanation.Text = "Explanation";
			// 
			// richTextBox_EULA
			// 
			this.richTextBox_EULA.BackColor = System.Drawing.Color.White;
			this.richTextBox_EULA.DetectUrls = false;
			this.richTextBox_EULA.Font = new System.Drawing.Font("Arial", 9F);
			this.richTextBox_EULA.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.richTextBox_EULA.HideSelection = false;
			this.richTextBox_EULA.Location = new System.Drawing.Point(225, 163);
			this.richTextBox_EULA.Name = "richTextBox_EULA";
			this.richTextBox_EULA.ReadOnly = true;
			this.richTextBox_EULA.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.ForcedVertical;
			this.richTextBox_EULA.Size = new System.Drawing.Size(513, 235);
			this.richTextBox_EULA.TabIndex = 4;
			this.richTextBox_EULA.Text = "EULA";
			// 
			// button_Print
			// 
			this.button_Print.BackColor = System.Drawing.Color.White;
			this.button_Print.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
			this.button_Print.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.button_Print.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.button_Print.Location = new System.Drawing.Point(638, 134);
			this.button_Print.Name = "button_Print";
			this.button_Print.Size = new System.Drawing.Size(100, 23);
			this.button_Print.TabIndex = 5;
			this.button_Print.Text = "Print EULA";
			this.button_Print.UseVisualStyleBackColor = false;
			this.button_Print.Click += new System.EventHandler(this.button_Print_Click);
			// 
			// checkBox_Option1
			// 
			this.checkBox_Option1.AutoSize = true;
			this.checkBox_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.checkBox_Option1.IPUseCustom = false;
			this.checkBox_Option1.Location = new System.Drawing.Point(225, 418);
			this.checkBox_Option1.Name = "checkBox_Option1";
			this.checkBox_Option1.Size = new System.Drawing.Size(72, 19);
			this.checkBox_Option1.TabIndex = 6;
			this.checkBox_Option1.Text = "Option 1";
			this.checkBox_Option1.UseVisualStyleBackColor = true;
			this.checkBox_Option1.Click += new System.EventHandler(this.checkBox_Option1_Click);
			// 
			// checkBox_Option2
			// 
			this.checkBox_Option2.AutoSize = true;
			this.checkBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
			this.checkBox_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.checkBox_Option2.IPUseCustom = false;
			this.checkBox_Option2.Location = new System.Drawing.Point(225, 448);
			this.checkBox_Option2.Name = "checkBox_Option2";
			this.checkBox_Option2.Size = new System.Drawing.Size(72, 19);
			this.checkBox_Option2.TabIndex = 7;
			this.checkBox_Option2.Text = "Option 2";
			this.checkBox_Option2.UseVisualStyleBackColor = true;
			this.checkBox_Option2.Click += new System.EventHandler(this.checkBox_Option2_Click);
			// 
			// linkLabel_Option2Link
			// 
			this.linkLabel_Option2Link.CSSClass = "font12 colormain";
			this.linkLabel_Option2Link.Location = new System.Drawing.Point(240, 470);
			this.linkLabel_Option2Link.Margin = new System.Windows.Forms.Padding(0);
			this.linkLabel_Option2Link.Name = "linkLabel_Option2Link";
			this.linkLabel_Option2Link.Size = new System.Drawing.Size(75, 15);
			this.linkLabel_Option2Link.TabIndex = 8;
			this.linkLabel_Option2Link.TabStop = true;
			this.linkLabel_Option2Link.Text = "Option 2 link";
			// 
			// DlgLicenseAgreement
			// 
			this.ClientSize = new System.Drawing.Size(758, 560);
			this.Controls.Add(this.linkLabel_Option2Link);
			this.Controls.Add(this.checkBox_Option2);
			this.Controls.Add(this.checkBox_Option1);
			this.Controls.Add(this.button_Print);
			this.Controls.Add(this.richTextBox_EULA);
			this.Controls.Add(this.label_Explanation);
			this.Name = "DlgLicenseAgreement";
			this.Shown += new System.EventHandler(this.DlgLicenseAgreement_Shown);
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.Controls.SetChildIndex(this.richTextBox_EULA, 0);
			this.Controls.SetChildIndex(this.button_Print, 0);
			this.Controls.SetChildIndex(this.checkBox_Option1, 0);
			this.Controls.SetChildIndex(this.checkBox_Option2, 0);
			this.Controls.SetChildIndex(this.linkLabel_Option2Link, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}
	}
}
