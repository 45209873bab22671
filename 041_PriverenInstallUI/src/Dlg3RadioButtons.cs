/*
 * Shows up to three mutually exclusive choices on a wizard page built on Dlg_Template. The caller
 * fills the public fields, then calls InitDialogInstance to copy them into the controls. Clicks on
 * the radio buttons write back into m_eSelectedOption, which the caller reads afterwards.
 */
using System;

namespace Priveren.InstallUI
{
    public partial class Dlg3RadioButtons : Dlg_Template
    {
        public enum SelectedOption
        {
            Option1,
            Option2,
            Option3
        }

        public string m_strExplanation;
        public string m_strGroupboxCaption;
        public string m_strGroupboxDescription;
        public string m_strOption1Caption;
        public string m_strOption2Caption;
        public string m_strOption3Caption;
        public bool   m_bOption1Disabled;
        public bool   m_bOption2Disabled;
        public bool   m_bOption3Disabled;
        public bool   m_bOption1Hidden;
        public bool   m_bOption2Hidden;
        public bool   m_bOption3Hidden;
        /// <summary>
        /// Not set in the constructor, so it starts as Option1, the enum's zero value, unless the
        /// caller assigns it.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        #region Begin dialog

        public Dlg3RadioButtons()
        {
            InitializeComponent();

            // Empty defaults matter because InitDialogInstance reads each caption's Length, so
            // captions must be non-null when it runs.
            m_strExplanation        = "";
            m_strGroupboxDescription  = "";
            m_strGroupboxCaption       = "";
            m_strOption1Caption     = "";
            m_strOption2Caption     = "";
            m_strOption3Caption     = "";
            m_bOption1Disabled      = false;
            m_bOption2Disabled      = false;
            m_bOption3Disabled      = false;
            m_bOption1Hidden        = false;
            m_bOption2Hidden        = false;
            m_bOption3Hidden        = false;
        }

        /// <summary>
        /// Fields must be set before this call, since it only copies them once. It runs the
        /// template setup first and always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            var retVal = 0;
            InitTemplateDialogInstance();

            // Set the text of controls that need them
            label_Explanation.Text         = m_strExplanation;
            label_GroupBox1Description.Text = m_strGroupboxDescription;
            groupBox_Options.Text         = m_strGroupboxCaption;

            // An empty caption keeps the designer text, e.g. "Option 1".
            if (m_strOption1Caption.Length > 0)
                radioButton_Option1.Text = m_strOption1Caption;
            radioButton_Option1.Checked = false;
            // Disabled wins over hidden, so a button flagged both stays visible but greyed. A
            // disabled or hidden button is never checked. For example, Option2 disabled with
            // m_eSelectedOption = Option2 shows no checked button, yet the field still reads
            // Option2.
            if (m_bOption1Disabled)
                radioButton_Option1.Enabled = false;
            else if (m_bOption1Hidden)
                radioButton_Option1.Visible = false;
            else if (m_eSelectedOption == SelectedOption.Option1)
                radioButton_Option1.Checked = true;

            if (m_strOption2Caption.Length > 0)
                radioButton_Option2.Text = m_strOption2Caption;
            radioButton_Option2.Checked = false;
            if (m_bOption2Disabled)
                radioButton_Option2.Enabled = false;
            else if (m_bOption2Hidden)
                radioButton_Option2.Visible = false;
            else if (m_eSelectedOption == SelectedOption.Option2)
                radioButton_Option2.Checked = true;

            if (m_strOption3Caption.Length > 0)
                radioButton_Option3.Text = m_strOption3Caption;
            radioButton_Option3.Checked = false;
            if (m_bOption3Disabled)
                radioButton_Option3.Enabled = false;
            else if (m_bOption3Hidden)
                radioButton_Option3.Visible = false;
            else if (m_eSelectedOption == SelectedOption.Option3)
                radioButton_Option3.Checked = true;

            return retVal;
        }

        #endregion


        #region Events

        /// <summary>
        /// Only Click updates the choice, so checking a button from code leaves m_eSelectedOption
        /// unchanged.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
        }

        private void radioButton_Option3_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option3;
        }

        #endregion
    }
}
