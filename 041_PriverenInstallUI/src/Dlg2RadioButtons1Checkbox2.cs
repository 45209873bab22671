/*
 * Shows a page with two mutually exclusive options and a checkbox that only applies to the second,
 * and reports the choice through public fields. A caller fills the caption, description and
 * disable fields, may preset m_eSelectedOption and m_bOption3, then calls InitDialogInstance,
 * which copies them into the controls and settles which option starts selected. After that the
 * click handlers keep m_eSelectedOption, m_bOption3, the checkbox's enabled state and the side
 * picture in step as the user switches. For two known m_strDialogInstance values the picture
 * changes with each option; for any other value it stays empty.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI {
    public partial class Dlg2RadioButtons1Checkbox2 : Dlg_Template {
        #region Constants
        /// <summary>
        /// Compared case-insensitively against m_strDialogInstance to pick the bitmap pair shown
        /// beside the options.
        /// </summary>
        private const string DLG_INSTANCE_WUG_FAILOVER_ROLE = "WUGFailoverRole";
        private const string DLG_INSTANCE_WUG_DISTRIBUTED_ROLE = "WUGDistributedRole";
        #endregion

        #region Public Constants
        public enum SelectedOption {
            Option1,
            Option2
        };
        #endregion

        #region Public Variables
        /// <summary>
        /// When true the matching radio button is disabled, and InitDialogInstance may then force
        /// the other option to be selected.
        /// </summary>
        public bool m_bDisableOption1;
        public bool m_bDisableOption2;
        public string m_strDialogInstance;
        public string m_strExplanation;
        public string m_strOption1Caption;
        public string m_strOption2Caption;
        public string m_strOption3Caption;
        public string m_strOption1Description;
        public string m_strOption2Description;
        #endregion

        #region Private Variables
        /// <summary>
        /// Swapped into pictureBox_Graphic1 as the user switches options; both stay null unless
        /// m_strDialogInstance names a known instance.
        /// </summary>
        private Bitmap m_bitmapOption1;
        private Bitmap m_bitmapOption2;
        #endregion

        #region Public Properties
        /// <summary>
        /// The constructor does not set this, so it starts as the enum default Option1 unless the
        /// caller presets it; it holds the user's choice for the caller to read.
        /// </summary>
        public SelectedOption m_eSelectedOption;
        /// <summary>
        /// Only meaningful with Option2; every path that selects Option1 forces it to false.
        /// </summary>
        public bool m_bOption3;
        #endregion

        #region Constructor
        public Dlg2RadioButtons1Checkbox2() {
            // instantiates all the sub-controls
            InitializeComponent();

            // init vars
            m_strExplanation = "";
            m_strOption1Caption = "";
            m_strOption1Description = "";
            m_strOption2Caption = "";
            m_strOption2Description = "";
            m_strOption3Caption = "";
            m_bDisableOption1 = false;
            m_bDisableOption2 = false;

            // init bmps vars
            m_bitmapOption1 = null;
            m_bitmapOption2 = null;
        }
        #endregion

        #region Public Methods

        /// <summary>
        /// Returns 0 on every path; call it after the public fields are set, because it copies them
        /// into the controls once and does not reread them later.
        /// </summary>
        public int InitDialogInstance() {

            // initialize any dialog vars
            // -- return error code (0=success)
            int errCode = 0;

            // initialize dialog controls
            // -- strings
            InitTemplateDialogInstance();

            ipLabel_Explanation.Text = m_strExplanation;
            // An empty explanation hides the label instead of leaving a blank box.
            if (m_strExplanation.Length == 0) { 
                // hide the label
                ipLabel_Explanation.Visible = false;
            }

            // -- answer 1
            ipRadioButton_Option1.Text = m_strOption1Caption;
            ipRadioButton_Option1.Enabled = !m_bDisableOption1;
            ipLabel_Option1Description.Text = m_strOption1Description;


            // -- answer 2
            ipRadioButton_Option2.Text = m_strOption2Caption;
            ipRadioButton_Option2.Enabled = !m_bDisableOption2;
            ipLabel_Option2Description.Text = m_strOption2Description;

            // -- checkbox 
            ipCheckBox_Option3.Text = m_strOption3Caption;
            // With no caption the checkbox is hidden, though its Checked state is still set below.
            if (String.IsNullOrEmpty(ipCheckBox_Option3.Text)) {
                ipCheckBox_Option3.Visible = false;
            }
            ipCheckBox_Option3.Checked = m_bOption3;

            // initialize dialog controls
            // -- radio buttons
            // handle cases that only one option selected
            // we must set the option so we need to handle this here...
            if (ipRadioButton_Option1.Enabled && !ipRadioButton_Option2.Enabled) {
                m_eSelectedOption = SelectedOption.Option1;
            }
            // Example: with Option1 disabled and Option2 enabled, a preset of Option1 becomes
            // Option2; when both or neither are enabled the preset stands.
            if (!ipRadioButton_Option1.Enabled && ipRadioButton_Option2.Enabled) {
                m_eSelectedOption = SelectedOption.Option2;
            }

            // NOW handle the "selected" option case
            if (m_eSelectedOption == SelectedOption.Option1) {
                // Selecting Option1 here does the same checkbox reset as the Option1 click
                // handler.
                ipRadioButton_Option1.Checked = true;
                ipRadioButton_Option2.Checked = false;

                // disable checkbox
                ipCheckBox_Option3.Checked = false;
                ipCheckBox_Option3.Enabled = false;
                m_bOption3 = false;
            } else { 
                // The checkbox keeps its current enabled state and the m_bOption3 value copied
                // above.
                ipRadioButton_Option1.Checked = false;
                ipRadioButton_Option2.Checked = true;
            }

            // load and get temporary image for swapping
            // -if we have been passed a dialog type that has graphics
            if (String.Compare(m_strDialogInstance, DLG_INSTANCE_WUG_FAILOVER_ROLE, true) == 0) {
                // If reading a resource throws, the bitmaps keep their null values and the page
                // shows without a picture.
                try {
                    m_bitmapOption1 = Resources.WUG_Failover_Secondary;
                    m_bitmapOption2 = Resources.WUG_Failover_Primary;
                }
                catch { 
                }
            }
            // Both checks run, but a string can match at most one constant, so at most one pair is
            // loaded.
            if (String.Compare(m_strDialogInstance, DLG_INSTANCE_WUG_DISTRIBUTED_ROLE, true) == 0) {
                try {
                    m_bitmapOption1 = Resources.WUG_Distributed_Central;
                    m_bitmapOption2 = Resources.WUG_Distributed_Remote;
                }
                catch {
                }
            }
            // initial choose
            if (ipRadioButton_Option1.Checked) {
                // Shows the bitmap for whichever button ended up checked; this is null when no
                // instance matched.
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption1;
            } else {
                pictureBox_Graphic1.BackgroundImage = m_bitmapOption2;
            }

            // return err code
            return (errCode);
        }
        #endregion

        #region Public Events

        // Option1
        private void ipRadioButton_Option1_Click(object sender, EventArgs e) {
            // Records the choice and swaps the picture, then unchecks Option2 directly so the two
            // buttons stay exclusive.
            m_eSelectedOption = SelectedOption.Option1;
            pictureBox_Graphic1.BackgroundImage = m_bitmapOption1;
            ipRadioButton_Option2.Checked = false;

            // disable checkbox
            ipCheckBox_Option3.Checked = false;
            // Option3 cannot apply to Option1, so the box is cleared, locked and its stored value
            // reset together.
            ipCheckBox_Option3.Enabled = false;
            m_bOption3 = false;

        }

        // Option2
        private void ipRadioButton_Option2_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option2;
            pictureBox_Graphic1.BackgroundImage = m_bitmapOption2;
            // Re-enabling the box below does not restore an earlier tick, because choosing Option1
            // already cleared it.
            ipRadioButton_Option1.Checked = false;

            // enable checkbox
            ipCheckBox_Option3.Enabled = true;
        }

        // Option3
        private void ipCheckBox_Option3_Click(object sender, EventArgs e) {
            // Copies the new checked state on each click, so m_bOption3 mirrors the box while it
            // is enabled.
            m_bOption3 = ipCheckBox_Option3.Checked;
        }
        #endregion
    }
}
