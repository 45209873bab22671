/*
 * Shows a page with an explanation, a captioned group and two radio options, and records the
 * user's pick in m_eSelectedOption. A caller sets the public strings and the preset choice, then
 * calls InitDialogInstance to copy them into the controls, and the click handlers update the field
 * afterwards.
 */
using System;
using System.Windows.Forms;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI {
	public partial class Dlg2RadioButtons2 : Dlg_Template {
		#region Constants
		public enum SelectedOption {
			Option1,
			Option2
		};
		#endregion

        #region Public Variables and Properties
        public string m_strExplanation;
        public string m_strGroupboxCaption;
        public string m_strOption1Caption;
        public string m_strOption1Description;
        public string m_strOption2Caption;
		public SelectedOption m_eSelectedOption;
        #endregion

        #region Constructor
        public Dlg2RadioButtons2() {
            InitializeComponent();

            // init vars
            m_strExplanation = "";
            m_strGroupboxCaption = "";
            m_strOption1Caption = "";
            m_strOption1Description = "";
            m_strOption2Caption = "";
            // Option1 is preselected unless the caller changes this before InitDialogInstance.
            m_eSelectedOption = SelectedOption.Option1;
        }
        #endregion

        #region Public Methods
        public int InitDialogInstance() {
            // initialize any dialog vars
            // -- return error code (0=success)
            int errCode = 0;

			// initialize dialog controls
			// -- strings
			InitTemplateDialogInstance();

			ipLabel_Explanation.Text = m_strExplanation;
			groupBox_Options.Text = m_strGroupboxCaption;
			// An empty caption keeps the button's designer text instead of blanking it.
			if (m_strOption1Caption.Length > 0) {
				ipRadioButton_Option1.Text = m_strOption1Caption;
			}
			if (m_eSelectedOption == SelectedOption.Option1) {
				ipRadioButton_Option1.Checked = true;
			} else {
				ipRadioButton_Option1.Checked = false;
			}
			// A single space is set first so an empty description still gives the label non-empty
			// text.
			ipLabel_Option1Description.Text = " ";
			if (m_strOption1Description.Length > 0) {
				ipLabel_Option1Description.Text = m_strOption1Description;
			}
            if (m_strOption2Caption.Length > 0) {
                ipRadioButton_Option2.Text = m_strOption2Caption;
            }
            // Both buttons' Checked values come from the same field, so exactly one starts
            // checked.
            if (m_eSelectedOption == SelectedOption.Option2) {
                ipRadioButton_Option2.Checked = true;
            } else {
                ipRadioButton_Option2.Checked = false;
            }

            return (errCode);
        }
        #endregion

        #region Public Events

        /// <summary>
        /// Only the field changes here; the buttons' checked states are left to the controls.
        /// </summary>
        private void ipRadioButton_Option1_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option1;
        }

        private void ipRadioButton_Option2_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option2;
        }
        #endregion
    }
}
