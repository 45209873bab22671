/*
 * Shows a finishing wizard page with two read-only rich text boxes, filled from the two public
 * string fields when InitDialogInstance runs, so callers set those fields first. The explanation
 * may be raw RTF, text with simple b, i and link tags converted to RTF, or plain text. The body
 * may only be raw RTF or plain text. An empty string hides its box, and clicking a link in the
 * explanation starts its text as a process.
 */
using System;
using System.Diagnostics;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public class DlgFinish3 : Dlg_Template
	{
		public string m_strExplanation;
		public string m_strBody;

		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.RichTextBox richTextBox_Body;
		private System.Windows.Forms.RichTextBox richTextBox_Explanation;

		public DlgFinish3()
		{
			InitializeComponent();

			m_strExplanation = "";
			m_strBody = "";
		}

        #region -- private ConvertTagsToRtf() 

        /// <summary>
        /// Turns tag markup into an RTF document, letting the surrounding spaces absorb into each
        /// control word's delimiter; e.g. "a &lt;b&gt;x&lt;/b&gt;" becomes "{\rtf1\ansi a \b x \b0
        /// }".
        /// </summary>
        private string ConvertTagsToRtf(string strPlainTextWithTags)
        {
			string strRtf = strPlainTextWithTags;

			// Backslashes and braces are RTF control characters, so literal ones in the input are
			// escaped first (backslashes before braces), before the link tags below add real braces.
			strRtf = strRtf.Replace("\\", "\\\\");
			strRtf = strRtf.Replace("{", "\\{");
			strRtf = strRtf.Replace("}", "\\}");

			// "\r\n" must be replaced before "\n", or the "\r" would be left in the text.
			strRtf = strRtf.Replace("\r\n", " \\par ");
			strRtf = strRtf.Replace("\n", " \\par ");

			// Patterns with spaces go first so spaces next to a tag are consumed rather than
			// doubled.
			strRtf = strRtf.Replace(" <b> ", " \\b ");
			strRtf = strRtf.Replace(" <b>", " \\b ");
			strRtf = strRtf.Replace("<b> ", " \\b ");
			strRtf = strRtf.Replace("<b>", " \\b ");

			strRtf = strRtf.Replace(" </b> ", " \\b0 ");
			strRtf = strRtf.Replace(" </b>", " \\b0 ");
			strRtf = strRtf.Replace("</b> ", " \\b0 ");
			strRtf = strRtf.Replace("</b>", " \\b0 ");

			strRtf = strRtf.Replace(" <i> ", " \\i ");
			strRtf = strRtf.Replace(" <i>", " \\i ");
			strRtf = strRtf.Replace("<i> ", " \\i ");
			strRtf = strRtf.Replace("<i>", " \\i ");

			strRtf = strRtf.Replace(" </i> ", " \\i0 ");
			strRtf = strRtf.Replace(" </i>", " \\i0 ");
			strRtf = strRtf.Replace("</i> ", " \\i0 ");
			strRtf = strRtf.Replace("</i>", " \\i0 ");

			// Each link restarts a color table and opens a HYPERLINK field; the text up to </link>
			// becomes both the field instruction and the shown result, and "}}" closes the field and its group.
			strRtf = Regex.Replace(strRtf, "<link>(.*?)</link>", "<link>$1}{\\fldrslt $1</link>");
			strRtf = strRtf.Replace("<link>", "{\\colortbl ;\\red0\\green0\\blue238;}{\\field{\\*\\fldinst HYPERLINK ");
			strRtf = strRtf.Replace("</link>", "}}");

			// A tag at the very start leaves a leading space, which is dropped here.
			strRtf = strRtf.TrimStart(' ');
			strRtf = "{\\rtf1\\ansi " + strRtf + "}";

			return strRtf;

        }//ConvertTagsToRtf()

		#endregion 


		/// <summary>
		/// Always returns 0; the base template is initialised before the text boxes are filled.
		/// </summary>
		public int InitDialogInstance()
		{
			int nRetValue = 0;

			InitTemplateDialogInstance();


			if (String.IsNullOrEmpty(m_strExplanation)) 
			{
				richTextBox_Explanation.Visible = false;	
			}
			else if (m_strExplanation.StartsWith("{\\rtf"))
			{
				richTextBox_Explanation.Rtf = m_strExplanation;			
			}
			else if (m_strExplanation.Contains("<b>") ||
					 m_strExplanation.Contains("<i>") ||
					 m_strExplanation.Contains("<link>"))
			{
				richTextBox_Explanation.Rtf = ConvertTagsToRtf(m_strExplanation);
			}
			else
			{
				richTextBox_Explanation.Text = m_strExplanation;
			}


			if (String.IsNullOrEmpty(m_strBody))
            {
				richTextBox_Body.Visible = false;
				return nRetValue;
            }

			// The body gets no tag conversion, so tags in it appear literally.
			if (m_strBody.StartsWith("{\\rtf"))
			{
				richTextBox_Body.Rtf = m_strBody;
				return nRetValue;
			}

			richTextBox_Body.Text = m_strBody;

			return nRetValue;
		}

		/// <summary>
		/// Any exception from Process.Start is swallowed, so a bad link leaves the dialog open.
		/// </summary>
		private void richTextBox_Explanation_LinkClicked(object sender, LinkClickedEventArgs e)
		{
			try
			{
				System.Diagnostics.Process.Start(e.LinkText);
			}
			catch
			{
			}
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
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DlgFinish3));
			this.richTextBox_Body = new System.Windows.Forms.RichTextBox();
			this.richTextBox_Explanation = new System.Windows.Forms.RichTextBox();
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
			// richTextBox_Body
			// 
			this.richTextBox_Body.BackColor = System.Drawing.Color.FromArgb(247, 248, 249);
			this.richTextBox_Body.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.richTextBox_Body, "richTextBox_Body");
			this.richTextBox_Body.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.richTextBox_Body.Name = "richTextBox_Body";
			this.richTextBox_Body.ReadOnly = true;
			// 
			// richTextBox_Explanation
			// 
			this.richTextBox_Explanation.BackColor = System.Drawing.Color.White;
			this.richTextBox_Explanation.BorderStyle = System.Windows.Forms.BorderStyle.None;
			resources.ApplyResources(this.richTextBox_Explanation, "richTextBox_Explanation");
			this.richTextBox_Explanation.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
			this.richTextBox_Explanation.Name = "richTextBox_Explanation";
			this.richTextBox_Explanation.ReadOnly = true;
			this.richTextBox_Explanation.LinkClicked += new System.Windows.Forms.LinkClickedEventHandler(this.richTextBox_Explanation_LinkClicked);
			// 
			// DlgFinish3
			// 
			resources.ApplyResources(this, "$this");
			this.Controls.Add(this.richTextBox_Explanation);
			this.Controls.Add(this.richTextBox_Body);
			this.Name = "DlgFinish3";
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.richTextBox_Body, 0);
			this.Controls.SetChildIndex(this.richTextBox_Explanation, 0);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

	}
}
