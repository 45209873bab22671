/*
 * Collects a password typed twice, or lets the user pick a default-password option in its place.
 * The caller fills the public fields, calls InitDialogInstance to push them into the controls,
 * then shows the form. When the form closes, the textbox and radio state are copied back into
 * m_strPassword and m_bOption1. Choosing option 1 clears and disables both textboxes, and option 2
 * re-enables them. The Next handler rejects a non-ASCII password or two entries that differ.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgPasswordConfirm : Dlg_Template
    {
        // Since this dialog may be used for more than one password, allow caption and explanation setting in the invocation script ...
        public string m_strExplanation;        // Scripted text displayed when the dialog is invoked
        public string m_strTextbox1Caption; // Caption of label matching Textbox1.
        public string m_strTextbox2Caption; // Caption of label matching Textbox2.

        public string m_strOption1Caption;      // Caption for the first option label
        public string m_strOption1Description;  // Description of option1.
        public string m_strOption2Caption;      // Caption for the second option label
        /// <summary>
        /// Read back on every close, including a cancel. It is empty when option 1 was chosen,
        /// because that choice clears the textboxes.
        /// </summary>
        public string m_strPassword;            // Input/Output: Shared password
        public bool m_bOption1;                 // Input/Output: Whether use option1.
        /// <summary>
        /// Swaps each focus-gain message for a focus-loss one, so the box can show text without
        /// ever holding the caret.
        /// </summary>
        private class ViewOnlyRichTextBox : RichTextBox
        {
            private const int WM_SETFOCUS = 7;
            private const int WM_KILLFOCUS = 8;
            protected override void WndProc(ref Message m)
            {
                //block "wm_setfocus" & replace it with "wm_killfocus"
                if (m.Msg == WM_SETFOCUS)
                    m.Msg = WM_KILLFOCUS;

                base.WndProc(ref m);
            }
        }

        /// <summary>
        /// An empty caption here keeps the designer's label text, because InitDialogInstance only
        /// overrides non-empty captions.
        /// </summary>
        public DlgPasswordConfirm()
        {
            InitializeComponent();

            m_strExplanation = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strOption1Caption = "Use default password";
            m_strOption1Description = "";
            m_strOption2Caption = "Use custom password";
            m_strPassword = "";
        }
        /// <summary>
        /// Add a label to show option 1's description text.
        /// </summary>
        private void SetOption1DescriptionText()
        {
            // Clearing first means repeated calls replace the label instead of stacking a second
            // one, and an empty description leaves the panel blank.
            panel_Option1Description.Controls.Clear();
            if (string.IsNullOrEmpty(m_strOption1Description))
                return;
            IPLabel label = new IPLabel();
            label.Name = "HTMLTextBox_Option1Description";
            label.CSSClass = "font12 colormain";
            label.Size = panel_Option1Description.Size;
            label.Margin = new Padding(0, 0, 0, 0);
            label.Dock = DockStyle.Fill;
            label.TabStop = false;
            label.Text = m_strOption1Description;
            panel_Option1Description.Controls.Add(label);
        }
        /// <summary>
        /// Must run after the public fields are set and before the form is shown. It always returns
        /// 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iResult = 0;

            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            if (m_strTextbox1Caption.Length > 0)
                label_PasswordCaption.Text = m_strTextbox1Caption;
            if (m_strTextbox2Caption.Length > 0)
                label_ConfirmCaption.Text = m_strTextbox2Caption;

            // Both boxes get the same value, so a password supplied by the caller passes the match
            // check unchanged.
            textBox_Password.Text = m_strPassword;
            textBox_Confirm.Text = m_strPassword;

            // An empty option 1 caption hides all option controls and forces custom-password mode
            // with the textboxes enabled. It returns before the description and the option 2
            // caption are applied.
            if (m_strOption1Caption.Length == 0)
            {
                radioButton_Option2.Checked = true;
                radioButton_Option1.Checked = false;
                m_bOption1 = false;
                radioButton_Option1.Visible = false;
                panel_Option1Description.Visible = false;
                radioButton_Option2.Visible = false;
                return iResult;
            }
            radioButton_Option1.Text = m_strOption1Caption;
            // Mirrors radioButton_Option1_Click, so a preset option 1 starts with empty, disabled
            // textboxes.
            if (m_bOption1)
            {
                radioButton_Option1.Checked = true;
                radioButton_Option2.Checked = false;
                textBox_Password.Text = "";
                textBox_Confirm.Text = "";
                textBox_Password.Enabled = false;
                textBox_Confirm.Enabled = false;
            }
            else
            {
                radioButton_Option2.Checked = true;
                radioButton_Option1.Checked = false;
            }
            SetOption1DescriptionText();
            radioButton_Option2.Text = m_strOption2Caption;


            return iResult;
        }

        private void DlgPasswordConfirm_FormClosing(object sender, FormClosingEventArgs e)
        {
            m_strPassword = textBox_Password.Text;
            m_bOption1 = radioButton_Option1.Checked;
        }

        private void DlgPasswordConfirm_Shown(object sender, EventArgs e)
        {
            // The password box gets focus last, so it wins when both boxes are empty. The confirm
            // box keeps focus only when the password box already has text.
            if (textBox_Confirm.Text.Length == 0 && !radioButton_Option1.Checked)
            {
                textBox_Confirm.Focus();
            }
            if (textBox_Password.Text.Length == 0 && !radioButton_Option1.Checked)
            {
                textBox_Password.Focus();
            }
        }

        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            textBox_Password.Text = "";
            textBox_Confirm.Text = "";
            textBox_Password.Enabled = false;
            textBox_Confirm.Enabled = false;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            textBox_Password.Enabled = true;
            textBox_Confirm.Enabled = true;
        }

        protected override void button_Next_Click(object sender, EventArgs e)
        {
            base.button_Next_Click(sender, e);

            // The ASCII test runs only when a non-ASCII message is configured, and it passes only
            // when the helper returns exactly 1. Because it comes first, a pair that is both
            // non-ASCII and mismatched reports only the non-ASCII error.
            if (!String.IsNullOrEmpty(m_strMsg_PasswordNonASCII) && (1 != Priveren.InstallUI.InstallUI.IUCS_StringIsASCII(textBox_Password.Text)))
            {   // Password contains some non-ASCII character.
                MessageBox.Show(this, m_strMsg_PasswordNonASCII,
                    m_strMsgBoxTitle_PasswordNonASCII, MessageBoxButtons.OK);
                // Setting DialogResult back to None after the base handler keeps the modal form
                // open so the user can correct the input.
                DialogResult = DialogResult.None;
            }
            else if (String.Compare(textBox_Password.Text, textBox_Confirm.Text) != 0)
            {   // Confirm password is not the same as password.
                MessageBox.Show(this, m_strMsg_PasswordsDontMatch,
                    m_strMsgBoxTitle_PasswordsDontMatch, MessageBoxButtons.OK);
                DialogResult = DialogResult.None;
            }
        }
    }
}
