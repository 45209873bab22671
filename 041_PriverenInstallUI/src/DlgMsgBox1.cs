/*
 * Shows a fixed-size message dialog with up to three text blocks, an OK button and a Cancel link.
 * The caller fills the public string fields, then calls InitDialogInstance before showing the form
 * so the values reach the controls; fields changed after that call do not change what is shown. OK
 * closes with DialogResult.OK through the button's designer setting, and Cancel closes with
 * DialogResult.Cancel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgMsgBox1 : Form
    {
        private enum HyperlinkType { Unknown, Email, URL };

        public string m_strDlgInstanceID;

        public string m_strErrorMsg;
        public string m_strWindowTitle;
        public string m_strOKButtonCaption;
        public string m_strCancelButtonCaption;
        public string m_strText1;
        public string m_strText2;
        public string m_strText3;
        
        public DlgMsgBox1()
        {
            InitializeComponent();

            m_strDlgInstanceID = "";

            m_strWindowTitle = "";
            m_strOKButtonCaption = "";
            m_strCancelButtonCaption = "";
            m_strText1 = "";
            m_strText2 = "";
            m_strText3 = "";
        }
        
        public int InitDialogInstance()
        {
            int nRetVal = 0;
            
            label_DlgID.Text = m_strDlgInstanceID;
            // Shrinking the label to 0x0 hides it on screen, while its Text still holds the
            // instance ID for automation to read.
            label_DlgID.Size = new Size(0, 0);
            
            if (!String.IsNullOrEmpty(m_strWindowTitle))
            {
                this.Text = m_strWindowTitle;
            }

            if (!String.IsNullOrEmpty(m_strOKButtonCaption))
            {
                button_OK.Text = m_strOKButtonCaption;
            }

            if (!String.IsNullOrEmpty(m_strCancelButtonCaption))
            {
                linkLabel_Cancel.Text = m_strCancelButtonCaption;
            }

            // Unlike the title and captions, these are assigned even when empty, so an empty field
            // clears the designer placeholder text.
            label_Text1.Text = m_strText1;
            linkLabel_Text2.Text = m_strText2;
            linkLabel_Text3.Text = m_strText3;
            
            return nRetVal;
        }

        private void DlgMsgBox1_Shown(object sender, EventArgs e)
        {
           
        }

        private void DlgMsgBox1_FormClosing(object sender, FormClosingEventArgs e)
        {
           
        }

        private void button_OK_Click(object sender, EventArgs e)
        {
            
        }

        private void linkLabel_Cancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void linkLabel_Cancel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            
        }

    }
}
