using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    /// <summary>
    /// This dialog shows a welcome text with optional links and an optional
    /// check box.
    /// </summary>
    public partial class DlgWelcome : Dlg_Template
    {
        // Data fields & part of the component
        public string m_strHeading2;
        public string m_strExplanation;
        /// <summary>
        /// An empty caption hides its link.
        /// </summary>
        public string m_strHyperlink1Caption;
        public string m_strHyperlink2Caption;
        /// <summary>
        /// An empty caption hides both the check box and its comment.
        /// </summary>
        public string m_strOption1Caption;
        public string m_strOption1Description;
        /// <summary>
        /// Not reset by the constructor, so it starts false until the caller sets it.
        /// </summary>
        public bool m_bOption1;

        // Methods
        public DlgWelcome()
            : base()
        {
            InitializeComponent();

            //
            // Variables default values
            m_strHeading2 = "";
            m_strExplanation = "";
            m_strHyperlink1Caption = "";
            m_strHyperlink2Caption = "";
            m_strOption1Caption = "";
            m_strOption1Description = "";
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
            InitTemplateDialogInstance();

            // Stuff associated with data & display fields

            label_Heading2.Text = m_strHeading2;
            label_Explanation.Text = m_strExplanation;
            linkLabel_Link1.Text = m_strHyperlink1Caption;
            // Text is set before the check, so a hidden link still carries the empty caption.
            if (m_strHyperlink1Caption.Length == 0)
            {
                linkLabel_Link1.Visible = false;
            }
            linkLabel_Link2.Text = m_strHyperlink2Caption;
            if (m_strHyperlink2Caption.Length == 0)
            {
                linkLabel_Link2.Visible = false;
            }
            // Callers must keep these strings non-null; a null caption throws on Length.
            if (m_strOption1Caption.Length == 0)
            {
                checkBox_Option1.Visible = false;
                label_Option1Comment.Visible = false;
            }
            else
            {
                checkBox_Option1.Text = m_strOption1Caption;
                if (m_bOption1)
                {
                    checkBox_Option1.Checked = true;
                }
                else
                {
                    checkBox_Option1.Checked = false;
                }
                label_Option1Comment.Text = m_strOption1Description;
            }
            return result;
        }// InitDialogInstance

        //
        // Purpose:		Toggle the data value
        //
        // Parameters:	stuff
        //
        // Returns:		n/a
        private void checkBox_Option1_Click(object sender, System.EventArgs e)
        {
            // Click fires after the check state has changed, so Checked is already the new value.
            if (checkBox_Option1.Checked)
            {
                m_bOption1 = true;
            }
            else
            {
                m_bOption1 = false;
            }
        }// checkBox_Option1_Click

    }
}
