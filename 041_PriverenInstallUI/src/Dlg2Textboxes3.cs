/*
 * A wizard page that shows an explanation and two captioned text boxes. The caller fills the
 * public string fields, then calls InitDialogInstance to copy them into the controls. Edited text
 * is written back into m_strEdit1 and m_strEdit2 when the form closes, and on Shown the first
 * empty box gets focus.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public partial class Dlg2Textboxes3 : Dlg_Template
	{
		// caller sets these
		public string		m_strExplanation;
		public string		m_strTextbox1Caption;
		public string		m_strTextbox2Caption;
		public string		m_strTextbox1MaxLength;
		public string		m_strTextbox2MaxLength;
		public string		m_strEdit1;
		public string		m_strEdit2;

		public Dlg2Textboxes3()
		{
			InitializeComponent();

			// init defaults
			m_strExplanation			=	"";
			m_strTextbox1Caption		=	"";
			m_strTextbox2Caption		=	"";
			m_strTextbox1MaxLength		=	"";
			m_strTextbox2MaxLength		=	"";
			m_strEdit1					=	"";
			m_strEdit2					=	"";
		}

		/// <summary>
		/// Always returns 0. It must run after the caller sets the fields and before the form is
		/// shown, because Shown picks the focused box from the text copied here.
		/// </summary>
		public int InitDialogInstance()
		{
			int		iRetVal				=	0;

			InitTemplateDialogInstance();
			label_Explanation.Text			=	m_strExplanation;
			label_Textbox1Caption.Text		=	m_strTextbox1Caption;
			label_Textbox2Caption.Text		=	m_strTextbox2Caption;
			// A limit is applied only if the string parses to an int above zero. For example, "40"
			// sets MaxLength to 40, while "0", "-5" or "abc" leave the designer default because
			// the parse exception is swallowed.
			if(!String.IsNullOrEmpty(m_strTextbox1MaxLength))
			{
				try
				{
					int	iMaxLength				=	Convert.ToInt32(m_strTextbox1MaxLength);
					if(iMaxLength > 0)
					{
						textBox_Edit1.MaxLength	=	iMaxLength;
					}
				}
				catch
				{
				}
			}
			if(!String.IsNullOrEmpty(m_strTextbox2MaxLength))
			{
				try
				{
					int	iMaxLength				=	Convert.ToInt32(m_strTextbox2MaxLength);
					if(iMaxLength > 0)
					{
						textBox_Edit2.MaxLength	=	iMaxLength;
					}
				}
				catch
				{
				}
			}
			textBox_Edit1.Text				=	m_strEdit1;
			textBox_Edit2.Text				=	m_strEdit2;

			return iRetVal;
		}

		private void Dlg2Textboxes_FormClosing(object sender, FormClosingEventArgs e)
		{
			// on close, even on cancel, save first and second textbox content
			m_strEdit1						=	textBox_Edit1.Text;
			m_strEdit2						=	textBox_Edit2.Text;
		}

		private void Dlg2Textboxes_Shown(object sender, EventArgs e)
		{
			if(textBox_Edit2.Text.Length == 0)
			{
				textBox_Edit2.Focus();
			}
			if(textBox_Edit1.Text.Length == 0)	// last call to focus will remain. make sure the first textbox has the focus if it is empty
			{
				textBox_Edit1.Focus();
			}
		}
	}
}
