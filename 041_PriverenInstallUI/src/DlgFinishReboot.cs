using System;

namespace Priveren.InstallUI
{
    public partial class DlgFinishReboot : Dlg_Template
    {
        public enum SelectedOption
        {
            Option1 = 0,
            Option2 = 1,
        }

        #region Member Variables

        // the following variable is set by calling program (InstallDlg.NET) before the dialog is shown
        public string m_strHeading2;            // heading below header area
        public string m_strExplanation;         // summary info still explanation
        public string m_strOption1Caption;      // Option1 text
        public string m_strOption2Caption;      // Option2 text
        public string m_strFooter;              // message under radio buttons

        // the following are used for write-back to calling program (InstallDlg.NET) so that it can determine the state of the dialog when it closes
        public SelectedOption m_eSelectedOption;

        #endregion                                                               

        /// <summary>
        /// Confirmation on closing is turned off for this page. m_eSelectedOption keeps its default
        /// value of Option1 unless the caller sets it before InitDialogInstance.
        /// </summary>
        public DlgFinishReboot()
        {
            InitializeComponent();            
            m_bConfirmDlgClosing = false;
            this.m_strHeading2 = "";
            this.m_strExplanation = "";
            this.m_strOption1Caption = "";
            this.m_strOption2Caption = "";
            this.m_strFooter = "";
        }


        // this function is called by InstallDlg.NET to prepare the dialog for display
        public int InitDialogInstance()
        {
            int iRet = 0;           // return value

            // initialize dialog
            InitTemplateDialogInstance();

            // update dynamic text elements
            this.label_Heading2.Text = this.m_strHeading2;
            this.label_Explanation.Text = this.m_strExplanation;
            this.radioButton_Option1.Text = this.m_strOption1Caption;
            // The radio checks are set from m_eSelectedOption, so a value the caller set
            // beforehand is shown as the preselected choice.
            if (m_eSelectedOption == SelectedOption.Option1)
            {
                this.radioButton_Option1.Checked = true;
            }
            else
            {
                this.radioButton_Option1.Checked = false;
            }            
            this.radioButton_Option2.Text = this.m_strOption2Caption;
            if (m_eSelectedOption == SelectedOption.Option2)
            {
                this.radioButton_Option2.Checked = true;
            }
            else
            {
                this.radioButton_Option2.Checked = false;
            }
            this.label_Footer.Text = this.m_strFooter;

            return iRet;
        }


        /// <summary>
        /// m_eSelectedOption is the value the caller reads after the dialog closes. It changes only
        /// on a click, and the other button is cleared by hand here.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
            radioButton_Option2.Checked = false;
        }


        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
            radioButton_Option1.Checked = false;
        }        
    }
}
