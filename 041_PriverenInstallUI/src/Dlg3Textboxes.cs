using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    /// <summary>
    /// 3 textboxes with caption.
    /// </summary>
    public partial class Dlg3Textboxes : Dlg_Template
    {
        // This will override the text in Explanation
        public string m_strExplanation;
        /// <summary>
        /// Caption texts are copied to the labels by InitDialogInstance; captions left empty show
        /// as blank labels.
        /// </summary>
        public string m_strTextbox1Caption;
        public string m_strTextbox2Caption;
        public string m_strTextbox3Caption;
        /// <summary>
        /// Kept as text; InitDialogInstance applies a limit only when it parses as an integer above
        /// zero, so "abc", "0" or "-5" leave the textbox's default MaxLength.
        /// </summary>
        public string m_strTextbox1MaxLength;
        public string m_strTextbox2MaxLength;
        public string m_strTextbox3MaxLength;
        /// <summary>
        /// Seeds the textbox before display and receives the user's text on FormClosing, so after
        /// the dialog closes this holds the entered value.
        /// </summary>
        public string m_strEdit1;
        public string m_strEdit2;
        public string m_strEdit3;

        // constructor
        public Dlg3Textboxes()
        {
            InitializeComponent();
            // initialize class variables
            m_strExplanation = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strTextbox3Caption = "";
            m_strTextbox1MaxLength = "";
            m_strTextbox2MaxLength = "";
            m_strTextbox3MaxLength = "";
            m_strEdit1 = "";
            m_strEdit2 = "";
            m_strEdit3 = "";
        }

        /// <summary>
        /// This function is called when the dlg is displayed.
        /// </summary>
        /// <returns></returns>
        public int InitDialogInstance()
        {
            int iRet = 0;

            // Initialize local data for next and back, and dlg title bar
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_Textbox1Caption.Text = m_strTextbox1Caption;
            label_Textbox2Caption.Text = m_strTextbox2Caption;
            label_Textbox3Caption.Text = m_strTextbox3Caption;

            // Set maxlength for all textboxes if exists and is a number
            if (!String.IsNullOrEmpty(m_strTextbox1MaxLength))
            {
                // A non-numeric or out-of-range value makes Convert.ToInt32 throw; the empty catch
                // keeps the default length instead of failing the dialog.
                try
                {
                    int iLength = Convert.ToInt32(m_strTextbox1MaxLength);
                    if (iLength > 0)
                    {
                        // TextBox will automatically truncates user input at certain length if we add the following:
                        textBox_Edit1.MaxLength = iLength;
                    }
                }
                catch
                {
                }
            }

            if (!String.IsNullOrEmpty(m_strTextbox2MaxLength))
            {
                try
                {
                    int iLength = Convert.ToInt32(m_strTextbox2MaxLength);
                    if (iLength > 0)
                    {
                        textBox_Edit2.MaxLength = iLength;
                    }
                }
                catch
                {
                }
            }

            if (!String.IsNullOrEmpty(m_strTextbox3MaxLength))
            {
                try
                {
                    int iLength = Convert.ToInt32(m_strTextbox3MaxLength);
                    if (iLength > 0)
                    {
                        textBox_Edit3.MaxLength = iLength;
                    }
                }
                catch
                {
                }
            }

            // Text is assigned after MaxLength, so a preset value longer than the limit is still
            // shown in full; the limit only constrains typing.
            textBox_Edit1.Text = m_strEdit1;
            textBox_Edit2.Text = m_strEdit2;
            textBox_Edit3.Text = m_strEdit3;

            return iRet;
        }

        // set focus on textbox
        private void Dlg3Textboxes_Shown(object sender, EventArgs e)
        {
            // Checked from the last box to the first so the final Focus call wins: focus lands on
            // the first empty textbox, e.g. box 2 when box 1 is filled and boxes 2 and 3 are
            // empty. If all are filled, focus is left unchanged.
            if (textBox_Edit3.Text.Length == 0)
            {
                textBox_Edit3.Focus();
            }
            if (textBox_Edit2.Text.Length == 0)
            {
                textBox_Edit2.Focus();
            }
            if (textBox_Edit1.Text.Length == 0)
            {
                textBox_Edit1.Focus();
            }
        }
        /// <summary>
        /// This event is called when dialog is being closed. Retrieve user input from textbox.
        /// </summary>
        private void Dlg3Textboxes_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Read on FormClosing, so the fields are updated however the dialog closes, including
            // cancel.
            m_strEdit1 = textBox_Edit1.Text;
            m_strEdit2 = textBox_Edit2.Text;
            m_strEdit3 = textBox_Edit3.Text;
        }

    }
}
