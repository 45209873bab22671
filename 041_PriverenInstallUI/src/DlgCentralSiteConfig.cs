/*
 * Collects a port, a username and a password with its confirmation in one step of a wizard-style
 * installer dialog. The caller sets the public m_str fields, then calls InitDialogInstance to push
 * them into the labels and text boxes before the dialog is shown. When the form closes, the edited
 * port, username and password are copied back into the same fields for the caller to read. The
 * Next handler runs the base handler first, then may cancel the close when a check fails.
 */
using System;
using System.Drawing;
using Microsoft.Win32;

namespace Priveren.InstallUI
{
    public class DlgCentralSiteConfig : Dlg_Template
    {
        #region Constructor
        public DlgCentralSiteConfig()
        {
            InitializeComponent();
            // Every caption and value starts empty so that InitDialogInstance can read .Length on
            // each of them without a null check.
            m_strExplanation = "";
            m_strExplanation2 = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strTextbox3Caption = "";
            m_strTextbox4Caption = "";
            m_strPort = "";
            m_strUser = "";
            m_strPassword = "";

            m_strMismatchMsgBoxTitle = DEFAULT_MSGBOX_TITLE;
            m_strMismatchErrMsg = DEFAULT_MISMATCH_ERR_MSG;
        }
        #endregion

        /// <summary>
        /// Always returns 0. Call it after setting the public fields and before showing the dialog,
        /// or the controls keep their designer text.
        /// </summary>
        public int InitDialogInstance()
        {
            int iReturn = 0;

            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_Explanation2.Text = m_strExplanation2;
            // An empty caption keeps the designer text, for example "TCP Port:", rather than
            // blanking the label.
            if (m_strTextbox1Caption.Length > 0) label_PortCaption.Text = m_strTextbox1Caption;
            if (m_strTextbox2Caption.Length > 0) label_UserCaption.Text = m_strTextbox2Caption;
            if (m_strTextbox3Caption.Length > 0) label_PasswordCaption.Text = m_strTextbox3Caption;
            if (m_strTextbox4Caption.Length > 0) label_ConfirmCaption.Text = m_strTextbox4Caption;

            textBox_Port.Text = m_strPort;
            textBox_User.Text = m_strUser;
            textBox_Password.Text = m_strPassword;
            // The confirm box is prefilled with the same password, so a supplied password passes
            // the match check unless the user edits one of the two boxes.
            textBox_Confirm.Text = m_strPassword;

            // Restores the defaults if the caller cleared either mismatch string after
            // construction.
            if (m_strMismatchMsgBoxTitle.Length == 0)
                m_strMismatchMsgBoxTitle = DEFAULT_MSGBOX_TITLE;
            if (m_strMismatchErrMsg.Length == 0)
                m_strMismatchErrMsg = DEFAULT_MISMATCH_ERR_MSG;

            return iReturn;
        }

        #region Event Handlers
        /// <summary>
        /// Runs on every close, whatever the DialogResult, so the fields always hold the last text
        /// shown.
        /// </summary>
        private void DlgCentralSiteConfig_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            m_strPort = textBox_Port.Text;
            m_strUser = textBox_User.Text;
            m_strPassword = textBox_Password.Text;
        }
        
        /// <summary>
        /// The checks run from the bottom field up, so the last Focus call wins and the topmost
        /// empty box gets focus. For example, with the port filled and the user and password empty,
        /// focus ends on the user box.
        /// </summary>
        private void DlgCentralSiteConfig_Shown(object sender, EventArgs e)
        {
            if (textBox_Confirm.Text.Length == 0)
                textBox_Confirm.Focus();
            if (textBox_Password.Text.Length == 0)
                textBox_Password.Focus();
            if (textBox_User.Text.Length == 0)
                textBox_User.Focus();
            if (textBox_Port.Text.Length == 0)
                textBox_Port.Focus();
        }

        /// <summary>
        /// The checks run in order: username, then password, then match. Only the first failure is
        /// shown. Setting DialogResult to None keeps the modal dialog open after the base handler
        /// runs.
        /// </summary>
        protected override void button_Next_Click(object sender, System.EventArgs e)
        {
            base.button_Next_Click(sender, e);

            // Username must be plain ASCII
            if (!string.IsNullOrEmpty(m_strMsg_UsernameNonASCII) && InstallUI.IUCS_StringIsASCII(textBox_User.Text) != 1)
            {
                System.Windows.Forms.MessageBox.Show(this,
                    m_strMsg_UsernameNonASCII, m_strMsgBoxTitle_UsernameNonASCII,
                    System.Windows.Forms.MessageBoxButtons.OK);
                this.DialogResult = System.Windows.Forms.DialogResult.None;
                return;
            }

            // Password must be plain ASCII
            if (!string.IsNullOrEmpty(m_strMsg_PasswordNonASCII) && InstallUI.IUCS_StringIsASCII(textBox_Password.Text) != 1)
            {
                System.Windows.Forms.MessageBox.Show(this,
                    m_strMsg_PasswordNonASCII, m_strMsgBoxTitle_PasswordNonASCII,
                    System.Windows.Forms.MessageBoxButtons.OK);
                this.DialogResult = System.Windows.Forms.DialogResult.None;
                return;
            }

            // Password and password confirmation must match
            if ((string.Compare(textBox_Password.Text, textBox_Confirm.Text)) != 0)
            {
                System.Windows.Forms.MessageBox.Show(this,
                    m_strMismatchErrMsg, m_strMismatchMsgBoxTitle,
                    System.Windows.Forms.MessageBoxButtons.OK);
                this.DialogResult = System.Windows.Forms.DialogResult.None;
                return;
            }
        }
        #endregion

        private const string DEFAULT_MSGBOX_TITLE = "Installation Error";
        private const string DEFAULT_MISMATCH_ERR_MSG = "Password and confirmation do not match.";

        #region Windows Forms Designer

        public string m_strExplanation;
        public string m_strExplanation2;
        public string m_strTextbox1Caption;
        public string m_strTextbox2Caption;
        public string m_strTextbox3Caption;
        public string m_strTextbox4Caption;
        public string m_strPort;
        public string m_strUser;
        public string m_strPassword;
        public string m_strMismatchMsgBoxTitle;
        public string m_strMismatchErrMsg;

        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Explanation;
        private IPLabel label_PortCaption;
        private IPTextBox textBox_Port;
        private IPLabel label_Explanation2;
        private IPLabel label_UserCaption;
        private IPLabel label_PasswordCaption;
        private IPLabel label_ConfirmCaption;
        private IPTextBox textBox_User;
        private IPTextBox textBox_Password;
        private IPTextBox textBox_Confirm;
        
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Each SetChildIndex(x, 0) call brings x to the front, so textBox_Confirm ends up on top
        /// of the z-order. The port box has MaxLength 5, which allows five digits, enough for
        /// 65535.
        /// </summary>
        private void InitializeComponent()
        {
            label_Explanation = new IPLabel();
            label_PortCaption = new IPLabel();
            textBox_Port = new IPTextBox();
            label_Explanation2 = new IPLabel();
            label_UserCaption = new IPLabel();
            label_PasswordCaption = new IPLabel();
            label_ConfirmCaption = new IPLabel();
            textBox_User = new IPTextBox();
            textBox_Password = new IPTextBox();
            textBox_Confirm = new IPTextBox();
            SuspendLayout();
            // 
            // button_Back
            // 
            button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
            button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
            button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
            button_Next.FlatAppearance.BorderSize = 0;
            button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);
            button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            label_Explanation.CSSClass = "font12 colormain";
            label_Explanation.Location = new Point(225, 110);
            label_Explanation.Name = "label_Explanation";
            label_Explanation.Size = new Size(513, 110);
            label_Explanation.TabIndex = 28;
            label_Explanation.Text = "Explanation";
            // 
            // label_PortCaption
            // 
            label_PortCaption.CSSClass = "font12 colormain bold";
            label_PortCaption.Location = new Point(225, 233);
            label_PortCaption.Margin = new System.Windows.Forms.Padding(0);
            label_PortCaption.Name = "label_PortCaption";
            label_PortCaption.Size = new Size(130, 17);
            label_PortCaption.TabIndex = 29;
            label_PortCaption.Text = "TCP Port:";
            // 
            // textBox_Port
            // 
            textBox_Port.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Port.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Port.IPUseCustom = false;
            textBox_Port.Location = new Point(360, 233);
            textBox_Port.MaxLength = 5;
            textBox_Port.Name = "textBox_Port";
            textBox_Port.Size = new Size(90, 21);
            textBox_Port.TabIndex = 4;
            // 
            // label_Explanation2
            // 
            label_Explanation2.CSSClass = "font12 colormain";
            label_Explanation2.Location = new Point(225, 293);
            label_Explanation2.Name = "label_Explanation2";
            label_Explanation2.Size = new Size(513, 67);
            label_Explanation2.TabIndex = 31;
            label_Explanation2.Text = "Explanation 2";
            // 
            // label_UserCaption
            // 
            label_UserCaption.CSSClass = "font12 colormain bold right";
            label_UserCaption.Location = new Point(225, 376);
            label_UserCaption.Margin = new System.Windows.Forms.Padding(0);
            label_UserCaption.Name = "label_UserCaption";
            label_UserCaption.Size = new Size(215, 17);
            label_UserCaption.TabIndex = 32;
            label_UserCaption.Text = "Username:";
            // 
            // label_PasswordCaption
            // 
            label_PasswordCaption.CSSClass = "font12 colormain bold right";
            label_PasswordCaption.Location = new Point(225, 428);
            label_PasswordCaption.Margin = new System.Windows.Forms.Padding(0);
            label_PasswordCaption.Name = "label_PasswordCaption";
            label_PasswordCaption.Size = new Size(215, 17);
            label_PasswordCaption.TabIndex = 33;
            label_PasswordCaption.Text = "Password:";
            // 
            // label_ConfirmCaption
            // 
            label_ConfirmCaption.CSSClass = "font12 colormain bold right";
            label_ConfirmCaption.Location = new Point(225, 458);
            label_ConfirmCaption.Margin = new System.Windows.Forms.Padding(0);
            label_ConfirmCaption.Name = "label_ConfirmCaption";
            label_ConfirmCaption.Size = new Size(215, 17);
            label_ConfirmCaption.TabIndex = 34;
            label_ConfirmCaption.Text = "Confirm password:";
            // 
            // textBox_User
            // 
            textBox_User.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_User.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_User.IPUseCustom = false;
            textBox_User.Location = new Point(450, 376);
            textBox_User.MaxLength = 512;
            textBox_User.Name = "textBox_User";
            textBox_User.Size = new Size(255, 21);
            textBox_User.TabIndex = 5;
            // 
            // textBox_Password
            // 
            textBox_Password.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Password.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Password.IPUseCustom = false;
            textBox_Password.Location = new Point(450, 428);
            textBox_Password.MaxLength = 512;
            textBox_Password.Name = "textBox_Password";
            textBox_Password.PasswordChar = '*';
            textBox_Password.Size = new Size(255, 21);
            textBox_Password.TabIndex = 6;
            // 
            // textBox_Confirm
            // 
            textBox_Confirm.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Confirm.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Confirm.IPUseCustom = false;
            textBox_Confirm.Location = new Point(450, 458);
            textBox_Confirm.MaxLength = 512;
            textBox_Confirm.Name = "textBox_Confirm";
            textBox_Confirm.PasswordChar = '*';
            textBox_Confirm.Size = new Size(255, 21);
            textBox_Confirm.TabIndex = 7;
            // 
            // DlgCentralSiteConfig
            // 
            ClientSize = new Size(758, 560);
            Controls.Add(textBox_Confirm);
            Controls.Add(textBox_Password);
            Controls.Add(textBox_User);
            Controls.Add(label_ConfirmCaption);
            Controls.Add(label_PasswordCaption);
            Controls.Add(label_UserCaption);
            Controls.Add(label_Explanation2);
            Controls.Add(textBox_Port);
            Controls.Add(label_PortCaption);
            Controls.Add(label_Explanation);
            Name = "DlgCentralSiteConfig";
            FormClosing += new System.Windows.Forms.FormClosingEventHandler(DlgCentralSiteConfig_FormClosing);
            Shown += new System.EventHandler(DlgCentralSiteConfig_Shown);
            Controls.SetChildIndex(button_Back, 0);
            Controls.SetChildIndex(button_Next, 0);
            Controls.SetChildIndex(linkLabel_Cancel, 0);
            Controls.SetChildIndex(label_Explanation, 0);
            Controls.SetChildIndex(label_PortCaption, 0);
            Controls.SetChildIndex(textBox_Port, 0);
            Controls.SetChildIndex(label_Explanation2, 0);
            Controls.SetChildIndex(label_UserCaption, 0);
            Controls.SetChildIndex(label_PasswordCaption, 0);
            Controls.SetChildIndex(label_ConfirmCaption, 0);
            Controls.SetChildIndex(textBox_User, 0);
            Controls.SetChildIndex(textBox_Password, 0);
            Controls.SetChildIndex(textBox_Confirm, 0);
            ResumeLayout(false);
            PerformLayout();
        }
        #endregion
    }
}
