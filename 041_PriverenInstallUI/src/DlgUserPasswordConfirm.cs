using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	/// <summary>
	/// User, Password and Confirm Password
	/// </summary>
	public partial class DlgUserPasswordConfirm : Dlg_Template
	{
		/// <summary>
		/// Fallback title and message for a password mismatch; button_Next_Click shows
		/// m_strMsg_PasswordsDontMatch and m_strMsgBoxTitle_PasswordsDontMatch instead.
		/// </summary>
		private const string DEFAULT_MSGBOX_TITLE			= "Installation Error";
		private const string DEFAULT_MISMATCH_ERR_MSG		= "Password and confirmation do not match.";

		//
		// Data fields & part of the component
		public string			m_strExplanation;
		/// <summary>
		/// Caption overrides; an empty string keeps the caption from the designer, such as "User:".
		/// </summary>
		public string			m_strTextbox1Caption;
		public string			m_strTextbox2Caption;
		public string			m_strTextbox3Caption;
        public string			m_strFootnote;
        public bool				m_bTextbox1ReadOnly;
		/// <summary>
		/// Input before InitDialogInstance and output after the form closes; m_strPassword fills
		/// both password boxes.
		/// </summary>
		public string			m_strUser;
		public string			m_strPassword;

        // Methods
        public DlgUserPasswordConfirm() : base()
		{
			InitializeComponent();

			//
			// Variables default values
			m_strExplanation = "";
			m_strTextbox1Caption = "";
			m_strTextbox2Caption = "";
			m_strTextbox3Caption = "";
			m_bTextbox1ReadOnly = false;
			m_strUser = "";
			m_strPassword = "";
            m_strFootnote = "";
        }

        //
        // Purpose:		Fills the footnote panel with a label holding m_strFootnote
        //
        // Parameters:	none
        //
        // Returns:		nothing
        private void SetFootnoteText()
        {
            // Clear first so a repeated call never stacks a second footnote label.
            panel_Footnote.Controls.Clear();
            if (String.IsNullOrEmpty(m_strFootnote))
            {
                return;
            }
            const int xPadding = 0;
            Priveren.InstallUI.IPLabel footnoteLabel = new IPLabel();
            footnoteLabel.Text = m_strFootnote;
            footnoteLabel.CSSClass = "font11 colormain";
            footnoteLabel.Name = "HTMLTextBox_Option1Description";
            // An empty size is fine since Dock fill sizes the label to the panel.
            footnoteLabel.Size = new System.Drawing.Size();
            footnoteLabel.Margin = new Padding(xPadding, 0, xPadding, 0);
            footnoteLabel.Dock = DockStyle.Fill;
            footnoteLabel.TabStop = false;
            footnoteLabel.ScrollBarsEnabled = false;
            panel_Footnote.Controls.Add(footnoteLabel);
        }

        //
        // Purpose:		Calls the (non-constructor) instance initializer
        //
        // Parameters:	nothing
        //
        // Returns:		zero if everything went OK
        //				nonzero to indicate an error
        public int InitDialogInstance()
		{
			int result = 0;

			// The template init runs before the fields are copied into the controls.
			InitTemplateDialogInstance();

			//
			// Stuff associated with data & display fields

			label_Explanation.Text = m_strExplanation;		// Not much to do here
			// Callers must keep these strings non-null; a null caption throws here.
			if(m_strTextbox1Caption.Length > 0)
			{
				label_UserCaption.Text = m_strTextbox1Caption;
			}
			if(m_strTextbox2Caption.Length > 0)
			{
				label_PasswordCaption.Text = m_strTextbox2Caption;
			}
			if(m_strTextbox3Caption.Length > 0)
			{
				label_ConfirmCaption.Text = m_strTextbox3Caption;
			}
			textBox_User.Text = m_strUser;
			textBox_Password.Text = m_strPassword;
			// Both boxes get the stored password, so a prefilled password already matches its
			// confirmation.
			textBox_Confirm.Text = m_strPassword;

			if(m_bTextbox1ReadOnly)
			{
				textBox_User.ReadOnly = true;
			}

            SetFootnoteText();

            return result;
		}// InitDialogInstance

        //
		// Purpose:		Stores the entered user and password when the form closes
		//
		// Arguments:	stuff
		//
		// Returns:		N/A
		private void DlgUserPasswordConfirm_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
		{
			// This runs on every close, Back and Cancel included, so the fields always hold what
			// was last typed.
			m_strUser = textBox_User.Text;
			m_strPassword = textBox_Password.Text;
		}// DlgUserPasswordConfirm_FormClosing


		//
		// Purpose:		Sets the initial focus when the dialog is shown
		//
		// Arguments:	stuff
		//
		// Returns:		N/A
		private void DlgUserPasswordConfirm_Shown(object sender, System.EventArgs e)
		{
			//
			// Set focus to the first available text box
			if(textBox_Confirm.Text.Length == 0)
			{
				// Focus calls run from the last box to the first, so the earliest empty box is the
				// one left with focus.
				textBox_Confirm.Focus();
			}
			if(textBox_Password.Text.Length == 0)
			{
				textBox_Password.Focus();
			}
			// A read-only user box never takes focus, even when it is empty.
			if( (textBox_User.Text.Length == 0) && (! textBox_User.ReadOnly) )
			{
				textBox_User.Focus();
			}
		}// DlgUserPasswordConfirm_Shown


		protected override void button_Next_Click(object sender, System.EventArgs e)
		{
			// The base handler runs first; the check below can still cancel its result.
			base.button_Next_Click(sender, e);	// Take care of inherited stuff

			// Validate data before moving on
			//
			// Check whether Password and Confirm match
			//
			if(String.Compare(textBox_Password.Text, textBox_Confirm.Text) != 0)
			{
				System.Windows.Forms.MessageBox.Show(this, m_strMsg_PasswordsDontMatch, m_strMsgBoxTitle_PasswordsDontMatch, System.Windows.Forms.MessageBoxButtons.OK);
				// DialogResult None keeps the form open so the user can fix the passwords.
				DialogResult = System.Windows.Forms.DialogResult.None;
				return;
			}
		}// button_Next_Click



		/// <summary>
		/// Turning WM_SETFOCUS into WM_KILLFOCUS means this box never holds focus and shows no
		/// caret.
		/// </summary>
		private class ViewOnlyRichTextBox : System.Windows.Forms.RichTextBox
		{
			private const int WM_SETFOCUS = 7;
			private const int WM_KILLFOCUS = 8;
			protected override void WndProc(ref System.Windows.Forms.Message m)
			{
				if(m.Msg == WM_SETFOCUS)
				{
					m.Msg = WM_KILLFOCUS;
				}
				base.WndProc (ref m);
			}
		}// ViewOnlyRichTextBox class
    }
}
