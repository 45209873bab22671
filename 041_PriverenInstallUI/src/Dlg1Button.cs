/*
 * Shows a page with one explanation label and one button: the caller sets the two public strings
 * and then calls InitDialogInstance to copy them into the controls. The designer gives the button
 * DialogResult.Yes, so clicking it closes a modally shown form with Yes, and its click handler
 * first clears m_bConfirmDlgClosing.
 */
using System;
using System.Windows.Forms;


namespace Priveren.InstallUI
{
    public partial class Dlg1Button : Dlg_Template
    {
        public string m_strExplanation;
        public string m_strButton1Caption;

        public Dlg1Button()
        {
            InitializeComponent();
            m_strExplanation = "";
            m_strButton1Caption = "";
        }

        /// <summary>
        /// The strings are copied once, so fields changed after this call never reach the controls;
        /// it always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iRetVal = 0;

            InitTemplateDialogInstance();
            
            label_Explanation.Text = m_strExplanation;
            button_Button1.Text = m_strButton1Caption;

            return iRetVal;
        }

        private void Dlg1Button_FormClosing(object sender, FormClosingEventArgs e)
        {
		}

        private void Dlg1Button_Shown(object sender, EventArgs e)
        {
            button_Button1.Focus();
        }

        private void button_Button1_Click(object sender, EventArgs e)
        {
            m_bConfirmDlgClosing = false;
        }
    }
}
