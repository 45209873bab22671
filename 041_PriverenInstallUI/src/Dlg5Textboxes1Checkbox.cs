/*
 * Shows an installer dialog page with an explanation, five captioned text boxes and one optional
 * check box, and exchanges values with the caller through public fields. The caller fills the
 * m_str and m_b fields, then calls InitDialogInstance to push them into the controls. FormClosing
 * copies the check box state and the five texts back into the same fields, so the caller reads the
 * results there after the form closes. The check box gates the fourth and fifth text boxes: they
 * are enabled only while it is checked, both at setup and after each click.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public partial class Dlg5Textboxes1Checkbox : Dlg_Template
	{
		public string m_strExplanation;
		public string m_strTextbox1Caption;
		public string m_strTextbox2Caption;
		public string m_strTextbox3Caption;
		public string m_strTextbox4Caption;
		public string m_strTextbox5Caption;
		public string m_strCheckbox1Caption;
		public bool m_bOption1;
		public bool m_bDisableOption1;
		public string m_strTextbox1MaxLength;
		public string m_strTextbox2MaxLength;
		public string m_strTextbox3MaxLength;
		public string m_strTextbox4MaxLength;
		public string m_strTextbox5MaxLength;
		public string m_strEdit1;
		public string m_strEdit2;
		public string m_strEdit3;
		public string m_strEdit4;
		public string m_strEdit5;

        public Dlg5Textboxes1Checkbox()
		{
			InitializeComponent();
			m_strExplanation = "";
			m_strTextbox1Caption = "";
			m_strTextbox2Caption = "";
			m_strTextbox3Caption = "";
			m_strTextbox4Caption = "";
			m_strTextbox5Caption = "";
			m_strCheckbox1Caption = "";
			m_bOption1 = false;
			m_bDisableOption1 = false;
			m_strTextbox1MaxLength = "";
			m_strTextbox2MaxLength = "";
			m_strTextbox3MaxLength = "";
			m_strTextbox4MaxLength = "";
			m_strTextbox5MaxLength = "";
			m_strEdit1 = "";
			m_strEdit2 = "";
			m_strEdit3 = "";
			m_strEdit4 = "";
			m_strEdit5 = "";
		}

        /// <summary>
        /// Must run after the fields are set and before the form is shown, because Shown picks the
        /// focus from the enabled states and texts set here. It always returns 0.
        /// </summary>
        public int InitDialogInstance()
		{
			int nResult = 0;
			InitTemplateDialogInstance();		//initializes the dialog's variables
			ipLabel_Explanation.Text = m_strExplanation;

			// An empty caption hides the check box and forces the option off, which also leaves
			// the fourth and fifth boxes disabled below; m_bDisableOption1 then has no effect.
			if (m_strCheckbox1Caption.Length == 0)
			{
				ipCheckBox1.Text = "";
				ipCheckBox1.Visible = false;
                ipCheckBox1.Checked = false;
                m_bOption1 = false;
			}
			else
			{
				ipCheckBox1.Text = m_strCheckbox1Caption;
				ipCheckBox1.Checked = m_bOption1;
				ipCheckBox1.Enabled = !m_bDisableOption1;
			}
			ipLabel_Textbox1Caption.Text = m_strTextbox1Caption;
			ipLabel_Textbox2Caption.Text = m_strTextbox2Caption;
			ipLabel_Textbox3Caption.Text = m_strTextbox3Caption;
			ipLabel_Textbox4Caption.Text = m_strTextbox4Caption;
			ipLabel_Textbox5Caption.Text = m_strTextbox5Caption;

			// A limit applies only if it parses to a positive integer: "40" sets MaxLength to 40,
			// "0" is skipped, and "abc" throws a FormatException that is swallowed, so the box
			// keeps its default limit.
			if (!string.IsNullOrEmpty(m_strTextbox1MaxLength))
			{
				try
				{
					int maxLength = Convert.ToInt32(m_strTextbox1MaxLength);
					if (maxLength > 0)
					{
						ipTextBox_Edit1.MaxLength = maxLength;
					}
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strTextbox2MaxLength))
			{
				try
				{
					int maxLength = Convert.ToInt32(m_strTextbox2MaxLength);
					if (maxLength > 0)
					{
						ipTextBox_Edit2.MaxLength = maxLength;
					}
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strTextbox3MaxLength))
			{
				try
				{
					int maxLength = Convert.ToInt32(m_strTextbox3MaxLength);
					if (maxLength > 0)
					{
						ipTextBox_Edit3.MaxLength = maxLength;
					}
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strTextbox4MaxLength))
			{
				try
				{
					int maxLength = Convert.ToInt32(m_strTextbox4MaxLength);
					if (maxLength > 0)
					{
						ipTextBox_Edit4.MaxLength = maxLength;
					}
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strTextbox5MaxLength))
			{
				try
				{
					int maxLength = Convert.ToInt32(m_strTextbox5MaxLength);
					if (maxLength > 0)
					{
						ipTextBox_Edit5.MaxLength = maxLength;
					}
				}
				catch
				{
				}
			}

			ipTextBox_Edit1.Text = m_strEdit1;
			ipTextBox_Edit2.Text = m_strEdit2;
			ipTextBox_Edit3.Text = m_strEdit3;
			ipTextBox_Edit4.Text = m_strEdit4;
			ipTextBox_Edit5.Text = m_strEdit5;

			// Matches the state that ipCheckBox1_Click would give, so the fourth and fifth boxes
			// agree with the check box before any click.
			if (!ipCheckBox1.Checked)
			{
				ipTextBox_Edit4.Enabled = false;
				ipTextBox_Edit5.Enabled = false;
			}

			return (nResult);
		}

		private void Dlg5Textboxes1Checkbox_Shown(object sender, EventArgs e)
		{
			// The checks run from the last box to the first so that the final Focus call wins.
			// Focus lands on the topmost enabled empty box, for example Edit2 if Edit1 is filled
			// and Edit2 is empty. If no enabled box is empty, focus is left unchanged.
			if (ipTextBox_Edit5.Enabled == true && ipTextBox_Edit5.Text.Length == 0)
			{
				ipTextBox_Edit5.Focus();
			}
			if (ipTextBox_Edit4.Enabled == true && ipTextBox_Edit4.Text.Length == 0)
			{
				ipTextBox_Edit4.Focus();
			}
			if (ipTextBox_Edit3.Enabled == true && ipTextBox_Edit3.Text.Length == 0)
			{
				ipTextBox_Edit3.Focus();
			}
			if (ipTextBox_Edit2.Enabled == true && ipTextBox_Edit2.Text.Length == 0)
			{
				ipTextBox_Edit2.Focus();
			}
			if (ipTextBox_Edit1.Enabled == true && ipTextBox_Edit1.Text.Length == 0)
			{
				ipTextBox_Edit1.Focus();
			}
		}

		/// <summary>
		/// Runs on every close, however the form is closed, so the fields always take the on-screen
		/// values, including text left in disabled boxes.
		/// </summary>
		private void Dlg5Textboxes1Checkbox_FormClosing(object sender, FormClosingEventArgs e)
		{
			m_bOption1 = ipCheckBox1.Checked;
			m_strEdit1 = ipTextBox_Edit1.Text;
			m_strEdit2 = ipTextBox_Edit2.Text;
			m_strEdit3 = ipTextBox_Edit3.Text;
			m_strEdit4 = ipTextBox_Edit4.Text;
			m_strEdit5 = ipTextBox_Edit5.Text;
		}

		private void ipCheckBox1_Click(object sender, EventArgs e)
		{
			if (ipCheckBox1.Checked == true)
			{
				ipTextBox_Edit4.Enabled = true;
				ipTextBox_Edit5.Enabled = true;
			}
			else
			{
				ipTextBox_Edit4.Enabled = false;
				ipTextBox_Edit5.Enabled = false;
			}
		}
	}
}
