/*
 * Drives an installer wizard page that offers a choice between two options; the second takes a
 * file path picked with a browse dialog plus a masked second text entry. The caller fills the
 * public string and flag fields, then calls InitDialogInstance. That method copies the fields onto
 * the controls, hides whatever has no caption and checks the starting radio button. While the page
 * is shown, the radio click handlers keep m_eSelectedOption and the enabled state of the option-2
 * inputs in step. On closing, both text boxes are copied back into m_strOption2Selection and
 * m_strOption2Selection2 for the caller to read.
 */
using System;
using System.Windows.Forms;
using System.IO;
namespace Priveren.InstallUI
{
    public partial class DlgCertificate3 : Dlg_Template
    {
        /// <summary>
        /// Inputs the caller sets before InitDialogInstance; the constructor makes each one empty
        /// so the Length checks there work on fields left unset.
        /// </summary>
        public String m_strExplanation;
        public String m_strOptionsHeading;
        public String m_strOption1Caption;
        public String m_strOption1MaxLength;
        public String m_strOption1Description;
        public String m_strOption2Caption;
        /// <summary>
        /// Parsed in InitDialogInstance as a positive character limit for the path box; anything
        /// else keeps the designer's limit of 1023.
        /// </summary>
        public String m_strOption2MaxLength;
        /// <summary>
        /// Seeds the path box and receives its text back when the form closes;
        /// m_strOption2Selection2 does the same for the masked box.
        /// </summary>
        public String m_strOption2Selection;
        public String m_strOption2ButtonCaption;
        public String m_strOption2FileFilter;
        public String m_strOption2Selection2;
        public String m_strOption2Textbox2Caption;

        /// <summary>
        /// When true and option 2 has a caption, the path box, masked box and browse button are
        /// hidden and disabled together; m_bHideOption2Textbox2 hides only the masked box.
        /// </summary>
        public bool m_bHideOption2Textbox;


        public bool m_bHideOption2Textbox2;

        /// <summary>
        /// Both input and output: the preferred starting option going in, and the user's last radio
        /// choice coming out. InitDialogInstance may change it when the preferred option has no
        /// caption.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        public enum SelectedOption { Option1, Option2 };

        public DlgCertificate3()
        {
            InitializeComponent();
            m_strExplanation = "";
            m_strOptionsHeading = "";

            this.radioButton_Option1.Visible = true;
            this.radioButton_Option1.Enabled = true;
            m_strOption1Caption = "";
            m_strOption1Description = "";
            m_strOption1MaxLength = "";

            this.radioButton_Option2.Visible = true;
            this.radioButton_Option2.Enabled = true;
            m_strOption2Caption = "";
            m_strOption2MaxLength = "";
            m_strOption2Selection = "";
            m_strOption2ButtonCaption = "";
            m_strOption2FileFilter = "";
            m_bHideOption2Textbox = false;

            m_strOption2Selection2 = "";
            m_strOption2Textbox2Caption = "";
            m_bHideOption2Textbox2 = false;

            m_eSelectedOption = SelectedOption.Option1;
        }

        public int InitDialogInstance()
        {
            int nStatus = 0;

            // Fails before the base template is initialised, appending to m_strErrorMsg rather
            // than replacing it, so earlier messages are kept.
            if ((m_strOption1Caption.Length == 0) && (m_strOption2Caption.Length == 0))
            {
                m_strErrorMsg += "Error: at least one radio button caption must be provided.";
                return 1; //fail
            }
            //base
            InitTemplateDialogInstance();


            linkLabel_Explanation.Text = m_strExplanation;
            if (m_strExplanation.Length == 0)
            {
                this.linkLabel_Explanation.Visible = false;
            }
            this.label_OptionsHeading.Text = m_strOptionsHeading;

            if (m_strOption1Caption.Length > 0)
            {
                this.radioButton_Option1.Text = m_strOption1Caption;
                this.label_Option1Desc.Text = m_strOption1Description;
            }
            else
            {
                this.radioButton_Option1.Visible = false;
                this.radioButton_Option1.Enabled = false;
                this.label_Option1Desc.Visible = false;
                // With no caption for option 1, a preference for it moves to option 2, which must
                // then have a caption because of the check above.
                if (m_eSelectedOption == SelectedOption.Option1)
                {
                    m_eSelectedOption = SelectedOption.Option2;
                }
            }

            if (m_strOption2MaxLength.Length > 0)
            {
                try
                {
                    // Convert.ToInt32 throws on text such as "abc" and the empty catch swallows
                    // it. "256" sets a limit of 256, while "0" or "-5" are ignored and leave the
                    // limit unchanged.
                    int nTmp = System.Convert.ToInt32(m_strOption2MaxLength);
                    if (nTmp > 0)
                    {
                        textBox_Option2.MaxLength = nTmp;
                    }
                }
                catch
                {
                }
            }
            textBox_Option2.Text = m_strOption2Selection;
            textBox_Option2_pass.Text = m_strOption2Selection2;

            if (m_strOption2ButtonCaption.Length > 0)
            {
                button_Option2.Text = m_strOption2ButtonCaption;
            }

            if (m_strOption2Textbox2Caption.Length > 0)
            {
                Label_Option2_pass_Caption.Text = m_strOption2Textbox2Caption;
            }
            if (m_strOption2Caption.Length > 0)
            {
                this.radioButton_Option2.Text = m_strOption2Caption;

                if (m_bHideOption2Textbox)
                {
                    this.textBox_Option2.Visible = false;
                    this.textBox_Option2.Enabled = false;

                    this.textBox_Option2_pass.Visible = false;
                    this.textBox_Option2_pass.Enabled = false;

                    this.button_Option2.Visible = false;
                    this.button_Option2.Enabled = false;
                }
                if (m_bHideOption2Textbox2)
                {
                    this.textBox_Option2_pass.Visible = false;
                    this.textBox_Option2_pass.Enabled = false;
                }
            }
            else
            {
                this.textBox_Option2.Visible = false;
                this.textBox_Option2.Enabled = false;

                this.textBox_Option2_pass.Visible = false;
                this.textBox_Option2_pass.Enabled = false;
                
                this.button_Option2.Visible = false;
                this.button_Option2.Enabled = false;

                // Falls back to option 1 only when its radio button is enabled; otherwise the
                // preference stays option 2 and the block below decides.
                if ((m_eSelectedOption == SelectedOption.Option2) && (this.radioButton_Option1.Enabled))
                {
                    m_eSelectedOption = SelectedOption.Option1;
                }
            }
            // now select rb
            if ((m_eSelectedOption == SelectedOption.Option1) && (this.radioButton_Option1.Enabled))
            {
                // Setting Checked in code does not raise Click, so each branch enables or disables
                // the option-2 inputs by hand, following the same rule the click handlers use.
                this.radioButton_Option1.Checked = true;
                this.radioButton_Option2.Checked = false;
                this.textBox_Option2.Enabled = false;
                this.button_Option2.Enabled = false;
                textBox_Option2_pass.Enabled = false;
            }
            else if ((m_eSelectedOption == SelectedOption.Option2) && (this.radioButton_Option2.Enabled))
            {
                this.radioButton_Option1.Checked = false;
                this.radioButton_Option2.Checked = true;
                this.button_Option2.Enabled = true;
                this.textBox_Option2.Enabled = true;
                textBox_Option2_pass.Enabled = true;
            }
            else
            {
                // Reached only when the preferred option's radio button is disabled. The page then
                // starts with nothing checked and every option-2 input disabled.
                this.radioButton_Option1.Checked = false;
                this.radioButton_Option2.Checked = false;
                this.button_Option2.Enabled = false;
                this.textBox_Option2.Enabled = false;
                this.textBox_Option2_pass.Enabled = false;
            }

            return nStatus;
        }




        /// <summary>
        /// Runs however the form closes, cancel included, so both selection fields hold the final
        /// box contents whichever option was chosen.
        /// </summary>
        private void DlgCertificate_FormClosing(object sender, FormClosingEventArgs e)
        {
             m_strOption2Selection = this.textBox_Option2.Text;
             m_strOption2Selection2 = this.textBox_Option2_pass.Text;
        }

        /// <summary>
        /// Records the choice and locks the option-2 inputs while option 1 is selected; their text
        /// is kept.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            this.m_eSelectedOption = SelectedOption.Option1;
            this.button_Option2.Enabled = false;
            this.textBox_Option2.Enabled = false;
            this.textBox_Option2_pass.Enabled = false;
            this.button_Option2.Enabled = false;
        }

        /// <summary>
        /// Re-enables the option-2 inputs without touching Visible, so inputs hidden by the hide
        /// flags stay hidden.
        /// </summary>
        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            this.m_eSelectedOption = SelectedOption.Option2;
            this.button_Option2.Enabled = true;
            this.textBox_Option2.Enabled = true;
            this.textBox_Option2_pass.Enabled = true;
        }


        private void button_Option2_Click(object sender, EventArgs e)
        {
            try
            {
                OpenFileDialog openFileDialog_dia = new OpenFileDialog();
                if (this.textBox_Option2.Text.Length > 0)
                {
                    // The full path of the current box text becomes the start location. Text that
                    // is not a valid path makes GetFullPath throw, and the catch below reports it
                    // in a message box.
                    openFileDialog_dia.InitialDirectory = Path.GetFullPath(this.textBox_Option2.Text);
                }
                // Puts the process's current directory back after the dialog closes.
                openFileDialog_dia.RestoreDirectory = true;
                if (m_strOption2FileFilter.Length == 0)
                {
                    openFileDialog_dia.Filter = "All files (*.*)|*.*";
                }
                else
                {
                    openFileDialog_dia.Filter = m_strOption2FileFilter;
                }
                // FilterIndex is 1-based, so this selects the first filter pair.
                openFileDialog_dia.FilterIndex = 1;
                openFileDialog_dia.Multiselect = false;
                // On cancel the path box keeps its old text.
                if (openFileDialog_dia.ShowDialog() != DialogResult.OK)
                {
                    return;
                }
                this.textBox_Option2.Text = openFileDialog_dia.FileName;
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to show browse dialog:\n" + ex.ToString(), "Installation Error", MessageBoxButtons.OK);
            }
        }


    }
}
