/*
 * Collects a host name, port, login name and password in a wizard-style dialog. The caller sets
 * the public m_ fields, calls InitDialogInstance to push them into the controls, and then shows
 * the form. FormClosing copies the control values back into the same fields, so the caller reads
 * the results from them after the dialog closes. While the dialog is open, the Localhost checkbox
 * and the port key filter act directly on the controls.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgHostPortAndLogin : Dlg_Template
    {
        /// <summary>
        /// Sets every enable and show option to true and every string to empty, so
        /// InitDialogInstance can read Length on each one without a null check. m_bOption2 is left
        /// at the bool default of false.
        /// </summary>
        public DlgHostPortAndLogin()
        {
            InitializeComponent();
            m_bEnableLocalhostCheckbox = true;
            m_bEnablePortTextbox = true;
            m_ShowLocalhostCheckbox = true;
            m_bShowPortTextbox = true;
            m_bShowLoginGroupbox = true;
            m_strExplanation = "";
            m_strHostnameLabel = "";
            m_strPortLabel = "";
            m_strLocalhostCheckboxCaption = "";
            m_strOption2Caption = "";
            m_strGroupboxTitle = "";
            m_strLoginNameLabel = "";
            m_strPasswordLabel = "";
            m_bLocalhost = false;
            m_strHostname = "";
            m_strPort = "";
            m_strLoginName = "";
            m_strPassword = "";
        }

        public bool m_bEnableLocalhostCheckbox;
        public bool m_ShowLocalhostCheckbox;
        public bool m_bEnablePortTextbox;
        public bool m_bShowPortTextbox;
        public bool m_bShowLoginGroupbox;
        public string m_strExplanation;
        public string m_strHostnameLabel;
        public string m_strPortLabel;
        public string m_strLocalhostCheckboxCaption;
        public string m_strOption2Caption;
        public string m_strGroupboxTitle;
        public string m_strLoginNameLabel;
        public string m_strPasswordLabel;
        public bool m_bLocalhost;
        public bool m_bOption2;
        public string m_strHostname;
        public string m_strPort;
        public string m_strLoginName;
        public string m_strPassword;

        /// <summary>
        /// Must run after the caller sets the m_ fields and before the dialog is shown. An empty
        /// caption leaves the designer text in place. The Option 2 caption is the exception: it is
        /// always assigned, and an empty value also hides that checkbox. Always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int hr = 0;
            InitTemplateDialogInstance();
            label_Explanation.Text = m_strExplanation;
            if (m_strHostnameLabel.Length > 0)
            {
                label_Hostname.Text = m_strHostnameLabel;
            }
            if (m_strPortLabel.Length > 0)
            {
                label_Port.Text = m_strPortLabel;
            }
            if (m_strGroupboxTitle.Length > 0)
            {
                groupBox_UserPassword.Text = m_strGroupboxTitle;
            }
            if (m_strLoginNameLabel.Length > 0)
            {
                label_LoginName.Text = m_strLoginNameLabel;
            }
            if (m_strPasswordLabel.Length > 0)
            {
                label_Password.Text = m_strPasswordLabel;
            }
            if (m_strLocalhostCheckboxCaption.Length > 0)
            {
                checkBox_Localhost.Text = m_strLocalhostCheckboxCaption;
            }
            ipCheckBox_Option2.Text = m_strOption2Caption;
            if (m_strOption2Caption.Length == 0)
            {
                ipCheckBox_Option2.Visible = false;
            }
            textBox_Hostname.Text = m_strHostname;
            textBox_Port.Text = m_strPort;
            textBox_LoginName.Text = m_strLoginName;
            textBox_Password.Text = m_strPassword;
            // Localhost takes priority over any given host name. The text box is cleared and
            // disabled, the same as the checkbox click handler does.
            if (m_bLocalhost == true)
            {
                checkBox_Localhost.Checked = true;
                textBox_Hostname.Text = "";
                textBox_Hostname.Enabled = false;
            }
            else
            {
                checkBox_Localhost.Checked = false;
            }
            ipCheckBox_Option2.Checked = m_bOption2;
            checkBox_Localhost.Enabled = m_bEnableLocalhostCheckbox;
            checkBox_Localhost.Visible = m_ShowLocalhostCheckbox;
            textBox_Port.Enabled = m_bEnablePortTextbox;
            label_Port.Visible = m_bShowPortTextbox;
            textBox_Port.Visible = m_bShowPortTextbox;
            // This only hides the login controls. A true value leaves the visibility set by the
            // designer unchanged.
            if( m_bShowLoginGroupbox == false )
            {
                label_LoginName.Visible = false;
                textBox_LoginName.Visible = false;
                label_Password.Visible = false;
                textBox_Password.Visible = false;
                groupBox_UserPassword.Visible = false;
            }
            return ( hr );
        }

        /// <summary>
        /// Each later Focus call overrides an earlier one, so the last matching check wins. The
        /// effective priority is host name, then port, then login name, then password. For example,
        /// with the host filled in and both port and login empty, login gets focus first and port
        /// then takes it.
        /// </summary>
        private void DlgHostPortAndLogin_Shown(object sender, EventArgs e)
        {
            if ((textBox_Password.Visible == true) && (textBox_Password.Text.Length == 0))
            {
                textBox_Password.Focus();
            }
            if ((textBox_LoginName.Visible == true) && (textBox_LoginName.Text.Length == 0))
            {
                textBox_LoginName.Focus();
            }
            if ((textBox_Port.Visible == true) && (textBox_Port.Enabled == true) && (textBox_Port.Text.Length == 0))
            {
                textBox_Port.Focus();
            }
            if ((textBox_Hostname.Enabled == true) && (textBox_Hostname.Text.Length == 0))
            {
                textBox_Hostname.Focus();
            }
        }

        /// <summary>
        /// Runs on every close, whatever the result, so the fields hold the edited values even
        /// after Cancel. The caller decides from the dialog result whether to use them.
        /// </summary>
        private void DlgHostPortAndLogin_FormClosing(object sender, FormClosingEventArgs e)
        {
            m_strHostname = textBox_Hostname.Text;
            m_bLocalhost = checkBox_Localhost.Checked;
            m_bOption2 = ipCheckBox_Option2.Checked;
            m_strPort = textBox_Port.Text;
            m_strLoginName = textBox_LoginName.Text;
            m_strPassword = textBox_Password.Text;
        }

        /// <summary>
        /// Keeps m_bLocalhost in step with the checkbox immediately. Checking it clears and locks
        /// the host name. Unchecking re-enables the box but does not restore the old text.
        /// </summary>
        private void checkBox_Localhost_Click(object sender, EventArgs e)
        {
            if (checkBox_Localhost.Checked == true)
            {
                m_bLocalhost = true;
                textBox_Hostname.Text = "";
                textBox_Hostname.Enabled = false;
                return;
            }
            else
            {
                m_bLocalhost = false;
                textBox_Hostname.Enabled = true;
            }
        }

        /// <summary>
        /// Swallows every key except digits and backspace (character 8). Together with the
        /// five-character MaxLength, typed input stays a short digit string.
        /// </summary>
        private void textBox_Port_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (!(Char.IsDigit(e.KeyChar)) && (e.KeyChar != 8))
            {
                e.Handled = true;
            }
        }
    }
}
