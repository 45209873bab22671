/*
 * Asks for a user name and password, with a checkbox that disables both boxes when ticked. The
 * caller sets the public fields, calls InitDialogInstance and shows the form. FormClosing then
 * copies the checkbox state and both texts back into m_bUseWinAuth, m_strUser and m_strPassword.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgUserPasswordCheckbox : Dlg_Template
    {
        public string m_strExplanation;
        public string m_strTextbox1Caption;
        public string m_strTextbox2Caption;
        /// <summary>
        /// Kept as text and parsed in InitDialogInstance; a value that does not parse, or is 0 or
        /// less, leaves the designer's limit of 512.
        /// </summary>
        public string m_strTextbox1MaxLength;
        public bool m_bTextbox1ReadOnly;

        public string m_strCheckboxCaption;
        public bool m_bUseWinAuth;

        public string m_strUser;
        public string m_strPassword;

        public DlgUserPasswordCheckbox()
        {
            this.InitializeComponent();

            m_strExplanation = "";
            m_strTextbox1Caption = "";
            m_strTextbox1MaxLength = "";
            m_strTextbox2Caption = "";
            m_bTextbox1ReadOnly = false;

            m_strCheckboxCaption = "";
            m_bUseWinAuth = false;

            m_strUser = "";
            m_strPassword = "";
        }

        public int InitDialogInstance()
        {
            int nResult = 0;

            InitTemplateDialogInstance();

            this.linkLabel_Explanation.Text = m_strExplanation;

            // Empty captions leave the designer's "User:" and "Password:" text in place.
            if (m_strTextbox1Caption.Length > 0)
                label_UserCaption.Text = m_strTextbox1Caption;

            if (m_strTextbox2Caption.Length > 0)
                label_PasswordCaption.Text = m_strTextbox2Caption;

            if (m_strCheckboxCaption.Length > 0)
            {
                checkbox_UseWinAuth.Text = m_strCheckboxCaption;
            }
            else
            {
                // With no caption, the checkbox keeps its designer text but cannot be toggled.
                checkbox_UseWinAuth.Enabled = false;
            }

            // Setting Checked in code does not raise Click, so this step leaves the text boxes
            // enabled even when the box starts ticked.
            if (m_bUseWinAuth)
                checkbox_UseWinAuth.Checked = true;
            else
                checkbox_UseWinAuth.Checked = false;

            textBox_User.Text = m_strUser;

            if (!string.IsNullOrEmpty(m_strTextbox1MaxLength))
            {
                try
                {
                    int nMaxLength = System.Convert.ToInt32(m_strTextbox1MaxLength);

                    if (nMaxLength > 0)
                        textBox_User.MaxLength = nMaxLength;
                }
                catch
                {
                    //Eat the exception
                }
            }

            textBox_Password.Text = m_strPassword;

            if (m_bTextbox1ReadOnly)
                textBox_User.ReadOnly = true;

            return nResult;
        }

        private void DlgUserPassword_FormClosing(object sender, FormClosingEventArgs e)
        {
            m_bUseWinAuth = checkbox_UseWinAuth.Checked;
            m_strUser = textBox_User.Text;
            m_strPassword = textBox_Password.Text;
        }

        private void DlgUserPassword_Shown(object sender, EventArgs e)
        {
            // Focus is set to the user box last, so when both boxes are empty the cursor ends up
            // in the user box.
            if (textBox_Password.Text.Length == 0)
                this.textBox_Password.Focus();
            if (textBox_User.Text.Length == 0)
                this.textBox_User.Focus();
        }

        private void checkbox_UseWinAuth_Click(object sender, EventArgs e)
        {
            if (checkbox_UseWinAuth.Checked)
            {
                m_bUseWinAuth = true;
                textBox_User.Enabled = false;
                textBox_Password.Enabled = false;
            }
            else
            {
                m_bUseWinAuth = false;
                textBox_User.Enabled = true;
                textBox_Password.Enabled = true;
            }
        }
    }
}
