/*
 * Builds a welcome page from public fields that the caller sets before calling InitDialogInstance:
 * two explanation texts, an optional picture with a caption, a two-way radio choice with
 * descriptions, and an optional link caption. An empty explanation or link caption hides that
 * control, and a picture that is missing or fails to load is hidden. m_eSelectedOption is both
 * input and output: it decides which radio starts checked, the Click handlers overwrite it as the
 * user chooses, and the caller reads it after the dialog closes. Setting m_bOptionsEnabled to
 * false disables both radios, so the preset choice cannot change.
 */
using System;
using System.Windows.Forms;
using System.Drawing;

namespace Priveren.InstallUI
{
    public partial class DlgWelcome4 : Dlg_Template
    {
        public string m_strHeading2;
        public string m_strOptionsHeading;
        /// <summary>
        /// When false, InitDialogInstance disables both radio buttons, so m_eSelectedOption keeps
        /// the value the caller set.
        /// </summary>
        public bool m_bOptionsEnabled = true;

        public string m_strOption1Caption;
        public string m_strOption1Description;
        public string m_strOption2Caption;
        public string m_strOption2Description;
        public string m_strHyperlink1Caption;
        
        public string m_strExplanation;
        public string m_strExplanation2;
        /// <summary>
        /// Loaded with Image.FromFile; an empty path or a load failure hides the picture.
        /// </summary>
        public string m_strGraphic1File;
        public string m_strGraphic1Caption;
        
        // Allow the user of this object to get the options
        public enum SelectedOption
        {
            Option1,
            Option2
        } ;
        /// <summary>
        /// The constructor sets Option1, so exactly one radio is checked by default.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        public DlgWelcome4()
        {
            InitializeComponent();
            m_strHeading2 = "";
            m_strExplanation = "";
            m_strExplanation2 = "";
            m_strGraphic1File = "";
            m_strGraphic1Caption = "";
            m_bOptionsEnabled = true;
            m_strOptionsHeading = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
            m_strOption1Description = "";
            m_strOption2Description = "";
            m_eSelectedOption = SelectedOption.Option1;
            m_strHyperlink1Caption = "";
        }

        public int InitDialogInstance()
        {
            int iRetVal = 0;

            InitTemplateDialogInstance();

            // Explanation - show the control if there's text to display
            label_Explanation.Text = m_strExplanation;
            // Only this label and the link are hidden when empty; Explanation2, the captions, the
            // heading and the descriptions just show blank.
            if (m_strExplanation.Length == 0)
            {
                label_Explanation.Visible = false;
            }
            
            label_Explanation2.Text = m_strExplanation2;

            label_Graphic1Caption.Text = m_strGraphic1Caption;
            
            // Set the picture. If it fails, hide it
            if (m_strGraphic1File.Length == 0)
            {
                label_Graphic1.Visible = false;
            }
            else
            {
                try
                {
                    // Image.FromFile throws for a missing file or an unreadable image format; the
                    // catch hides only the picture, and its caption label stays visible.
                    label_Graphic1.Image = Image.FromFile(m_strGraphic1File);
                }
                catch (System.Exception)
                {
                    label_Graphic1.Visible = false;
                }
            }

            // Options heading
            label_OptionsHeading.Text = m_strOptionsHeading;

            // Option1
            if (m_strOption1Caption.Length > 0)
            {
                // An empty caption keeps the designer text "Option 1".
                radioButton_Option1.Text = m_strOption1Caption;
            }
            // Both radios are set explicitly from the enum: for example, Option2 gives Option1
            // unchecked and Option2 checked.
            if (m_eSelectedOption == SelectedOption.Option1)
            {
                radioButton_Option1.Checked = true;
            }
            else
            {
                radioButton_Option1.Checked = false;
            }
            label_Option1Description.Text = m_strOption1Description;

            // Option2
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

            // Handle enabling of the options based on whether they are allowed or not
            if (m_bOptionsEnabled == false)
            {
                // The radios are disabled but stay visible, and their checked state is kept.
                radioButton_Option1.Enabled = false;
                radioButton_Option2.Enabled = false;
            }

            // Link1 - only show it if there's text to display
            linkLabel_Link1.Text = m_strHyperlink1Caption;
            if (m_strHyperlink1Caption.Length == 0)
            {
                linkLabel_Link1.Visible = false;
            }

            return iRetVal;
        }

        /// <summary>
        /// Setting Checked in code does not raise Click, so only the user's choice overwrites
        /// m_eSelectedOption.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
        }

        /// <summary>
        /// Mirrors the Option1 handler, so m_eSelectedOption always follows the radio the user last
        /// clicked.
        /// </summary>
        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
        	m_eSelectedOption = SelectedOption.Option2;
        }
    }
}
