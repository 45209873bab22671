using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgWelcome2 : Dlg_Template
    {
        // Data fields & part of the component
        public string m_strHeading2;
        public string m_strExplanation;
        /// <summary>
        /// An empty caption keeps the designer text, such as "Option 1".
        /// </summary>
        public string m_strOption1Caption;
        public string m_strOption1Description;
        public string m_strOption2Caption;
        public string m_strOption2Description;
        /// <summary>
        /// Not set in the constructor, so it starts at Option1, the value 0, and Option1 is
        /// preselected.
        /// </summary>
        public DlgWelcome2.SelectedOption m_eSelectedOption;

        // Methods
        public DlgWelcome2()
            : base()
        {
            InitializeComponent();

            //
            // Variables default values
            m_strHeading2 = "";
            m_strExplanation = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
            m_strOption1Description = "";
            m_strOption2Description = "";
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
            // Initialize result
            int result = 0;

            //
            // First call the template init
            InitTemplateDialogInstance();

            // Stuff associated with data & display fields
            label_Heading2.Text = m_strHeading2;
            label_Explanation.Text = m_strExplanation;
            if (m_strOption1Caption.Length > 0)
            {
                radioButton_Option1.Text = m_strOption1Caption;
            }
            // Exactly one of the two buttons is checked, because the enum has only these two
            // values.
            if(m_eSelectedOption == SelectedOption.Option1)
            {
                radioButton_Option1.Checked = true;
            }
            else
            {
                radioButton_Option1.Checked = false;
            }
            label_Option1Description.Text = m_strOption1Description;
            if (m_strOption2Caption.Length > 0)
            {
                radioButton_Option2.Text = m_strOption2Caption;
            }
            if (m_eSelectedOption == SelectedOption.Option2)
            {
                radioButton_Option2.Checked = true;
            }
            else
            {
                radioButton_Option2.Checked = false;
            }
            label_Option2Description.Text = m_strOption2Description;
            return result;
        }// InitDialogInstance

        //
        // Purpose:		Toggle the two option data values...
        //
        // Parameters:	stuff
        //
        // Returns:		n/a
        private void radioButton_Option1_Click(object sender, System.EventArgs e)
        {
            // Only clicks update the field. Setting Checked from code does not, so
            // InitDialogInstance leaves the field unchanged.
            m_eSelectedOption = SelectedOption.Option1;
        }// radioButton_Option1_Click

        private void radioButton_Option2_Click(object sender, System.EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
        }// radioButton_Option2_Click


        //------------------------------
		// Local data types & constants
		//
        public enum SelectedOption
        {
            /// <summary>
            /// Option1 is 0, which makes it the default of a new instance.
            /// </summary>
            Option1 = 0,
            Option2
        }

    }
}
