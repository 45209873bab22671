/*
 * Collects two username and password pairs on a wizard page built on Dlg_Template, with each
 * password typed twice. The caller sets the public caption, flag and value fields, then calls
 * InitDialogInstance to push them into the controls, and the Shown handler moves focus to the
 * first empty field. When Next is pressed, both password pairs are compared, and a mismatch keeps
 * the dialog open. On closing, the entered usernames and passwords are written back into the same
 * fields, so calling InitDialogInstance again on the same instance restores them.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgUserPasswordConfirmX2 : Dlg_Template
    {
        #region Constants ---------
        
        private const string DEFAULT_MSGBOX_TITLE   = "Installation Error";
        private const string DEFAULT_MISMATCH_ERR_MSG   = "Password and confirmation do not match.";

        #endregion ---------Constants

        #region Dialog Variables --------------------

        public string m_strExplanation;
        public string m_strUsername1Caption;
        public string m_strPassword1Caption;
        public string m_strConfirm1Caption;
        public string m_strUsername2Caption;
        public string m_strPassword2Caption;
        public string m_strConfirm2Caption;
        public bool m_bDisableUsername1;
        public bool m_bDisablePassword1;
        public bool m_bDisableUsername2;
        public bool m_bDisablePassword2;
        public bool m_bUsername1ReadOnly;
        public bool m_bUsername2ReadOnly;

        public string m_strUsername1;
        public string m_strPassword1;
        public string m_strUsername2;
        public string m_strPassword2;
        
        #endregion ---------Dialog Variables

        #region Dialog Init/Update/Uninit --------------------

        /// <summary>
        /// All strings start empty rather than null because InitDialogInstance reads their Length,
        /// which would throw on null.
        /// </summary>
        public DlgUserPasswordConfirmX2()
        {
            InitializeComponent();

            m_strExplanation = "";
            m_strUsername1Caption = "";
            m_strPassword1Caption = "";
            m_strConfirm1Caption = "";
            m_strUsername2Caption = "";
            m_strPassword2Caption = "";
            m_strConfirm2Caption = "";
            m_bDisableUsername1 = false;
            m_bDisablePassword1 = false;
            m_bDisableUsername2 = false;
            m_bDisablePassword2 = false;
            m_bUsername1ReadOnly = false;
            m_bUsername2ReadOnly = false;

            m_strUsername1 = "";
            m_strPassword1 = "";
            m_strUsername2 = "";
            m_strPassword2 = "";
        }

        public int InitDialogInstance()
        {
            int nRetVal = 0;

            InitTemplateDialogInstance();

            ipLabel_Explanation.Text = m_strExplanation;
            // A caption is replaced only when non-empty, so an empty field keeps the label's
            // existing text.
            if (m_strUsername1Caption.Length > 0) { ipLabel_Username1Caption.Text = m_strUsername1Caption; }
            if (m_strPassword1Caption.Length > 0) { ipLabel_Password1Caption.Text = m_strPassword1Caption; }
            if (m_strConfirm1Caption.Length > 0) { ipLabel_Confirm1Caption.Text = m_strConfirm1Caption; }
            if (m_strUsername2Caption.Length > 0) { ipLabel_Username2Caption.Text = m_strUsername2Caption; }
            if (m_strPassword2Caption.Length > 0) { ipLabel_Password2Caption.Text = m_strPassword2Caption; }
            if (m_strConfirm2Caption.Length > 0) { ipLabel_Confirm2Caption.Text = m_strConfirm2Caption; }

            ipTextBox_Username1.Text = m_strUsername1;
            ipTextBox_Password1.Text = m_strPassword1;
            // Each confirm box is prefilled with the same stored password, so values supplied by
            // the caller or saved at closing pass the match check without retyping.
            ipTextBox_Confirm1.Text = m_strPassword1;
            ipTextBox_Username2.Text = m_strUsername2;
            ipTextBox_Password2.Text = m_strPassword2;
            ipTextBox_Confirm2.Text = m_strPassword2;

            // These flags only ever disable or lock a box and nothing here re-enables one, so on a
            // reused instance a box stays disabled once a true flag has been applied. Disabling a
            // password also disables its confirm box.
            if (m_bDisableUsername1) { ipTextBox_Username1.Enabled = false; }
            if (m_bDisablePassword1) { ipTextBox_Password1.Enabled = false; ipTextBox_Confirm1.Enabled = false; }
            if (m_bDisableUsername2) { ipTextBox_Username2.Enabled = false; }
            if (m_bDisablePassword2) { ipTextBox_Password2.Enabled = false; ipTextBox_Confirm2.Enabled = false; }
            if (m_bUsername1ReadOnly) { ipTextBox_Username1.ReadOnly = true; }
            if (m_bUsername2ReadOnly) { ipTextBox_Username2.ReadOnly = true; }

            return nRetVal;
        }

        private void DlgUserPasswordConfirmX2_Shown(object sender, EventArgs e)
        {
            // Each matching Focus call overrides the one before it, so the field checked last
            // wins: Username1 beats Password1, which beats Confirm1, and so on down to Confirm2.
            // For example, with Password1 and Confirm2 empty, Confirm2 gets focus first and
            // Password1 then takes it. Only the username checks test ReadOnly and Enabled, because
            // a read-only text box can still take focus.
            if (ipTextBox_Confirm2.Text.Length == 0) { ipTextBox_Confirm2.Focus(); }
            if (ipTextBox_Password2.Text.Length == 0) { ipTextBox_Password2.Focus(); }
            if (ipTextBox_Username2.Text.Length == 0 && !ipTextBox_Username2.ReadOnly && ipTextBox_Username2.Enabled) { ipTextBox_Username2.Focus(); }

            if (ipTextBox_Confirm1.Text.Length == 0) { ipTextBox_Confirm1.Focus(); }
            if (ipTextBox_Password1.Text.Length == 0) { ipTextBox_Password1.Focus(); }
            // As required by IP-4445, Preferrably, focus should land on username1 only if it is enabled and not readonly.
            if (ipTextBox_Username1.Text.Length == 0 && !ipTextBox_Username1.ReadOnly && ipTextBox_Username1.Enabled) { ipTextBox_Username1.Focus(); }
        }

        private void DlgUserPasswordConfirmX2_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Save off the values so we can put them back in when we show again
            m_strUsername1 = ipTextBox_Username1.Text;
            // Confirm boxes are not saved, because the next InitDialogInstance refills them from
            // the password.
            m_strPassword1 = ipTextBox_Password1.Text;
            m_strUsername2 = ipTextBox_Username2.Text;
            m_strPassword2 = ipTextBox_Password2.Text;
        }

        protected override void button_Next_Click(object sender, EventArgs e)
        {
            base.button_Next_Click(sender, e);

            //   first check that the Administrator passwords match
            //
            if (string.Compare(ipTextBox_Password1.Text, ipTextBox_Confirm1.Text) != 0)
            {
                MessageBox.Show(this, m_strMsg_PasswordsDontMatch, m_strMsgBoxTitle_PasswordsDontMatch, MessageBoxButtons.OK);
                // DialogResult.None cancels the close and leaves the page open with the entered
                // values for correction. The second pair is not checked until the first pair
                // matches.
                this.DialogResult = DialogResult.None;
                return;
            }

            //   next check that the Runtime passwords match
            //
            if (string.Compare(ipTextBox_Password2.Text, ipTextBox_Confirm2.Text) != 0)
            {
                MessageBox.Show(this, m_strMsg_PasswordsDontMatch, m_strMsgBoxTitle_PasswordsDontMatch, MessageBoxButtons.OK);
                this.DialogResult = DialogResult.None;
                return;
            }
        }
        #endregion ---------Dialog Init/Update/Uninit

        /// <summary>
        /// Rewrites each WM_SETFOCUS message (7) as WM_KILLFOCUS (8) before the base RichTextBox
        /// handles it, so the control never processes gaining focus while its text stays displayed.
        /// </summary>
        private class ViewOnlyRichTextBox : RichTextBox
        {
            private const int WM_SETFOCUS = 7;
            private const int WM_KILLFOCUS = 8;

            protected override void WndProc(ref Message m)
            {
                if (m.Msg == WM_SETFOCUS)
                {
                    m.Msg = WM_KILLFOCUS;
                }
                base.WndProc(ref m);
            }

            public ViewOnlyRichTextBox()
            {
            }
        }

    }

}
