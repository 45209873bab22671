/*
 * Shows an installer page with up to three certificate choices (a new self-signed name, an item
 * picked from a list, or a file chosen by browsing) and passes the user's choice back through
 * public string fields. The caller fills those fields, then calls InitDialogInstance, which parses
 * the list items, validates that at least one choice can be offered, hides or disables the unused
 * choices and checks the starting radio button. The radio click handlers keep m_eSelectedOption in
 * step with the enabled inputs. When the form closes, DlgCertificate_FormClosing copies the text
 * boxes, and the list's ID when option 2 is the choice, back into the fields.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using System.IO;

namespace Priveren.InstallUI
{
    public partial class DlgCertificate : Dlg_Template
    {
        /// <summary>
        /// Numeric values run 0 to 2 in the same order as the three radio buttons.
        /// </summary>
        public enum SelectedOption : int
        {
            Option1 = 0,
            Option2 = 1,
            Option3 = 2
        }

        //
        // Do not modify these property names. They correspond to property names used in InstShield mapping.txt.
        //
        public string m_strExplanation;

        public string m_strOptionsHeading;
        
        public string m_strOption1Caption;
        /// <summary>
        /// Kept as text and parsed in InitDialogInstance; empty, non-numeric or non-positive values
        /// leave the designer's limit of 1023.
        /// </summary>
        public string m_strOption1MaxLength;
        public string m_strOption1Description;
        /// <summary>
        /// Holds the initial text for the option 1 box and, after closing, the text the user left
        /// there.
        /// </summary>
        public string m_strOption1Selection;
        public string m_strOption1TextboxCaption;
        
        public string m_strOption2Caption;
        public string m_strOption2ButtonCaption;

        public string m_strOption3Caption;
        public string m_strOption3MaxLength;
        public string m_strOption3Description;
        public string m_strOption3Selection;
        public string m_strOption3ButtonCaption;
        public string m_strOption3FileFilter;

        /// <summary>
        /// When true and option 1 has a caption, its text box and description are hidden but the
        /// radio button stays.
        /// </summary>
        public bool m_bHideOption1Textbox;
        public bool m_bHideOption3Textbox;

        /// <summary>
        /// Raw item list, e.g. "a=x|b=y" is split on '|' into "a=x" and "b=y"; each piece is handed
        /// to CListBoxItem with the '=' separator.
        /// </summary>
        public string m_strOption2Items;
        /// <summary>
        /// On input, the ID to preselect; on close, overwritten with the chosen item's ID only when
        /// option 2 is the choice.
        /// </summary>
        public string m_strOption2SelectedItem;
        public char cComboBoxItemsSeparator = '|';
        public char cComboBoxItemDetailsSeparator = '=';

        /// <summary>
        /// Filled from m_strOption2Items by InitComboBoxItemLists and bound as the combo box's data
        /// source; it is not cleared anywhere shown.
        /// </summary>
        private List<CListBoxItem> listOption2Items;

        //
        // End InstShield mappings.
        //
        public SelectedOption m_eSelectedOption;

        public DlgCertificate()
        {
            InitializeComponent();

            // Property members corresponding to InstShield mappings.
            m_strExplanation = "";
            m_strOptionsHeading = "";
            radioButton_Option1.Visible = true;
            radioButton_Option1.Enabled = true;
            m_strOption1Caption = "";
            m_strOption1MaxLength = "";
            m_strOption1Description = "";
            m_strOption1Selection = "";
            m_strOption1TextboxCaption = "";
            m_bHideOption1Textbox = false;
            
            radioButton_Option2.Visible = true;
            radioButton_Option2.Enabled = true;
            m_strOption2Caption = "";
            m_strOption2Items = "";
            m_strOption2SelectedItem = "";
            m_strOption2ButtonCaption = "";
            listOption2Items = new List<CListBoxItem>();
            // Binding members are set now so the combo box knows which CListBoxItem members to use
            // when DataSource is assigned later.
            comboBox_Option2.ValueMember = CListBoxItem.GetIDMember();
            comboBox_Option2.DisplayMember = CListBoxItem.GetDisplayMember();
            
            radioButton_Option3.Visible = true;
            radioButton_Option3.Enabled = true;
            m_strOption3Caption = "";
            m_strOption3MaxLength = "";
            m_strOption3Description = "";
            m_strOption3Selection = "";
            m_strOption3ButtonCaption = "";
            m_strOption3FileFilter = "";
            m_bHideOption3Textbox = false;
            //
            // End of InstShield mappings.
            //

            m_eSelectedOption = SelectedOption.Option1;
        }

        /// <summary>
        /// Turns m_strOption2Items into CListBoxItem entries; must run before the checks in
        /// InitDialogInstance, which count the resulting list.
        /// </summary>
        private void InitComboBoxItemLists()
        {
            // Null or empty input leaves the list as it is, which later disables option 2.
            if (!String.IsNullOrEmpty(m_strOption2Items))
            {
                // Any exception from splitting or from the CListBoxItem constructor is swallowed;
                // entries added before the failure are kept.
                try
                {
                    // RemoveEmptyEntries drops blanks, so "a||b|" yields two entries, not four.
                    string[] arrayItems = m_strOption2Items.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
                    foreach (string item in arrayItems)
                    {                      
                        listOption2Items.Add(new CListBoxItem(item, cComboBoxItemDetailsSeparator));
                    }
                }
                catch
                {
                }
            }
        }

        /// <summary>
        /// Returns the item whose ID equals strID, or the first item when none match; null only for
        /// a null or empty list.
        /// </summary>
        private CListBoxItem FindItemByID(List<CListBoxItem> listItems, string strID)
        {
            if (listItems == null)
                return null;
            if (listItems.Count == 0)
                return null;
            CListBoxItem it = null;
            // The loop does not stop at a match, so if several items share the ID the last one
            // wins.
            foreach (CListBoxItem item in listItems)
            {
                if (item.ID == strID)
                    it = item;
            }
            if (it == null)
                it = listItems[0];
            return it;
        }

        // the dialog run wrapper will call this before displaying it
        public int InitDialogInstance()
        {
            // Stays 0, so 0 is the success result; the early exits return 1 and 2.
            int iRetVal = 0;

            InitComboBoxItemLists();

            // With no caption at all no radio button could be shown; error text is appended to the
            // template's message and 1 is returned.
            if (m_strOption1Caption.Length == 0 && m_strOption2Caption.Length == 0 && m_strOption3Caption.Length == 0)
            {
                m_strErrorMsg += "Error: at least one radio button caption must be provided.";
                return 1;
            }
            // Option 2 counts only if it has items, so a dialog with just an option 2 caption and
            // an empty list returns 2.
            if (m_strOption1Caption.Length == 0 && m_strOption3Caption.Length == 0 && listOption2Items.Count == 0)
            {
                m_strErrorMsg += "Error: not enough data to enable at least one option.";
                return 2;
            }

            // Called only after both checks pass, so a failed validation leaves the template part
            // uninitialised.
            InitTemplateDialogInstance();

            linkLabel_Explanation.Text = m_strExplanation;
            if (m_strExplanation.Length == 0)
                linkLabel_Explanation.Visible = false;
            
            label_OptionsHeading.Text = m_strOptionsHeading;
            
            label_Option1TextboxCaption.Text = m_strOption1TextboxCaption;
            // For example "64" sets MaxLength to 64, while "0", "-5" or "abc" keep 1023; the
            // FormatException from text is caught.
            if (m_strOption1MaxLength.Length > 0)
            {
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strOption1MaxLength);
                    if (iMaxLength > 0)
                        textBox_Option1.MaxLength = iMaxLength;
                }
                catch
                {
                    //nop
                }
            }
            textBox_Option1.Text = m_strOption1Selection;
            label_Option1Description.Text = m_strOption1Description;

            // Without a caption the whole option 1 group is hidden and a preselected option 1 is
            // moved to option 2, which later steps may move again.
            if (m_strOption1Caption.Length > 0)
            {
                radioButton_Option1.Text = m_strOption1Caption;
                if (m_bHideOption1Textbox)
                {
                    textBox_Option1.Visible = false;
                    textBox_Option1.Enabled = false;
                    label_Option1Description.Visible = false;
                }
            }
            else
            {
                radioButton_Option1.Visible = false;
                radioButton_Option1.Enabled = false;

                label_Option1TextboxCaption.Visible = false;
                textBox_Option1.Visible = false;
                textBox_Option1.Enabled = false;
                label_Option1Description.Visible = false;
                if (m_eSelectedOption == SelectedOption.Option1)
                    m_eSelectedOption = SelectedOption.Option2;
            }

            if (m_strOption2ButtonCaption.Length > 0)
            {
                button_Option2.Text = m_strOption2ButtonCaption;
            }

            // Option 2 is usable only with list items; the selection falls back to the first item
            // when no ID was supplied or none matches.
            if (listOption2Items.Count > 0)
            {
                comboBox_Option2.DataSource = listOption2Items;
                if (String.IsNullOrEmpty(m_strOption2SelectedItem))
                    comboBox_Option2.SelectedItem = listOption2Items[0];
                else
                    comboBox_Option2.SelectedItem = FindItemByID(listOption2Items, m_strOption2SelectedItem);
            }
            else
            {
                radioButton_Option2.Enabled = false;
                comboBox_Option2.Enabled = false;
                button_Option2.Enabled = false;

                // Option 3's Enabled flag here still has its constructor value, because its
                // caption is examined further down.
                if (m_eSelectedOption == SelectedOption.Option2)
                {
                    if (radioButton_Option1.Enabled == true)
                        m_eSelectedOption = SelectedOption.Option1;
                    else if (radioButton_Option3.Enabled == true)
                        m_eSelectedOption = SelectedOption.Option3;
                    else
                    {
                        // Re-enabled when no other option can take the selection, so the checked
                        // button is not a disabled one.
                        radioButton_Option2.Enabled = true;
                        comboBox_Option2.Enabled = true;
                        button_Option2.Enabled = true;
                    }
                }
            }
            // An empty option 2 caption hides the whole group even if items were loaded; the
            // selection is not moved here.
            if (m_strOption2Caption.Length > 0)
            {
                radioButton_Option2.Text = m_strOption2Caption;
            }
            else
            {
                radioButton_Option2.Visible = false;
                radioButton_Option2.Enabled = false;

                comboBox_Option2.Visible = false;
                comboBox_Option2.Enabled = false;

                button_Option2.Visible = false;
                button_Option2.Enabled = false;
            }

            // Same parsing as option 1: only a positive integer replaces the default limit.
            if (m_strOption3MaxLength.Length > 0)
            {
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strOption3MaxLength);
                    if (iMaxLength > 0)
                        textBox_Option3.MaxLength = iMaxLength;
                }
                catch
                {
                    //nop
                }
            }
            textBox_Option3.Text = m_strOption3Selection;

            if (m_strOption3ButtonCaption.Length > 0)
            {
                button_Option3.Text = m_strOption3ButtonCaption;
            }

            label_Option3Description.Text = m_strOption3Description;

            // Hiding option 3's text box also hides its browse button and description, leaving
            // only the radio button.
            if (m_strOption3Caption.Length > 0)
            {
                radioButton_Option3.Text = m_strOption3Caption;
                if (m_bHideOption3Textbox)
                {
                    textBox_Option3.Visible = false;
                    textBox_Option3.Enabled = false;
                    button_Option3.Visible = false;
                    button_Option3.Enabled = false;
                    label_Option3Description.Visible = false;
                }
            }
            else
            {
                radioButton_Option3.Visible = false;
                radioButton_Option3.Enabled = false;

                textBox_Option3.Visible = false;
                textBox_Option3.Enabled = false;

                button_Option3.Visible = false;
                button_Option3.Enabled = false;

                label_Option3Description.Visible = false;

                // Moves a preselected option 3 to option 1 or 2 if either is enabled; otherwise
                // the value is left as option 3.
                if (m_eSelectedOption == SelectedOption.Option3)
                {
                    if (radioButton_Option1.Enabled == true)
                        m_eSelectedOption = SelectedOption.Option1;
                    else if (radioButton_Option2.Enabled == true)
                        m_eSelectedOption = SelectedOption.Option2;
                }
            }

            // Each branch checks one radio button and enables only that option's inputs; an option
            // preselected but disabled falls through to the final branch.
            if (m_eSelectedOption == SelectedOption.Option1 && radioButton_Option1.Enabled)
            {
                radioButton_Option1.Checked = true;
                radioButton_Option2.Checked = false;
                radioButton_Option3.Checked = false;

                textBox_Option1.Enabled = true;

                comboBox_Option2.Enabled = false;
                button_Option2.Enabled = false;

                textBox_Option3.Enabled = false;
                button_Option3.Enabled = false;
            }
            else if (m_eSelectedOption == SelectedOption.Option2 && radioButton_Option2.Enabled)
            {
                radioButton_Option1.Checked = false;
                radioButton_Option2.Checked = true;
                radioButton_Option3.Checked = false;

                textBox_Option1.Enabled = false;

                comboBox_Option2.Enabled = true;
                button_Option2.Enabled = true;

                textBox_Option3.Enabled = false;
                button_Option3.Enabled = false;
            }
            else
            {
                // option 3
                radioButton_Option1.Checked = false;
                radioButton_Option2.Checked = false;
                radioButton_Option3.Checked = true;

                textBox_Option1.Enabled = false;

                comboBox_Option2.Enabled = false;
                button_Option2.Enabled = false;

                textBox_Option3.Enabled = true;
                button_Option3.Enabled = true;
            }
            // Reaching here always returns 0.
            return iRetVal;
        }

        // This function runs just as Windows closes the window so you are guaranteed to be able to read your
        // custom user interface controls.
        private void DlgCertificate_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Do not change these member variables to callback InstallUtility properties that correspond to InstShield mapping.
            m_strOption1Selection = textBox_Option1.Text;
            // The combo's choice is stored only when option 2 is selected; otherwise the field
            // keeps the value the caller supplied.
            if(m_eSelectedOption == SelectedOption.Option2)
            {                
                CListBoxItem selectedComboItem = null;
                try
                {
                    // A failed cast or a null selection both store an empty ID.
                    selectedComboItem = (CListBoxItem)(comboBox_Option2.SelectedItem);
                }
                catch
                { 
                    selectedComboItem = null; 
                }
                if(selectedComboItem == null)
                    m_strOption2SelectedItem = "";
                else                
                    m_strOption2SelectedItem = selectedComboItem.ID;
            }
            // Both text boxes are copied whatever option is chosen, so the caller must read
            // m_eSelectedOption to know which one applies.
            m_strOption3Selection = textBox_Option3.Text;
        }

        /// <summary>
        /// The three click handlers set m_eSelectedOption, which FormClosing reads, and enable only
        /// the clicked option's inputs.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
            textBox_Option1.Enabled = true;
            comboBox_Option2.Enabled = false;
            button_Option2.Enabled = false;
            textBox_Option3.Enabled = false;
            button_Option3.Enabled = false;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
            textBox_Option1.Enabled = false;
            comboBox_Option2.Enabled = true;
            button_Option2.Enabled = true;
            textBox_Option3.Enabled = false;
            button_Option3.Enabled = false;
        }

        private void radioButton_Option3_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option3;
            textBox_Option1.Enabled = false;
            comboBox_Option2.Enabled = false;
            button_Option2.Enabled = false;
            textBox_Option3.Enabled = true;
            button_Option3.Enabled = true;
        }

        /// <summary>
        /// Looks up the chosen item by its ID through InstallUI.CertificateExists and shows the
        /// returned caption text; a missing item, empty ID or any other result than 1 shows a
        /// generic failure.
        /// </summary>
        private void button_Option2_Click(object sender, EventArgs e)
        {
            CListBoxItem selectedItem = null;
            try
            {
                selectedItem = (CListBoxItem)(comboBox_Option2.SelectedItem);
                if (selectedItem == null)
                {
                    MessageBox.Show("Failed to fetch certificate details.");
                    return;
                }
                if(String.IsNullOrEmpty(selectedItem.ID))
                {
                    MessageBox.Show("Failed to fetch certificate details.");
                    return;
                }
                InstallUI instUI = new InstallUI();
                String strMessageBoxCaption = "";
                String strMessageBoxText = "";
                // The item's ID and fixed values are passed; strMessageBoxCaption and
                // strMessageBoxText are filled by reference, and only strMessageBoxCaption is
                // displayed.
                if (1 != instUI.CertificateExists("", "", 1L, "", selectedItem.ID, 2L, ref strMessageBoxCaption, ref strMessageBoxText))
                {
                    MessageBox.Show("Failed to fetch certificate details.");
                    return;
                }
                MessageBox.Show(strMessageBoxCaption);
            }
            catch(Exception ex)
            {                
                // Any exception, including a failed cast of the selection, is shown with its full
                // text.
                MessageBox.Show("Failed to fetch certificate details:\r\n" + ex.ToString());
            }
        }

        /// <summary>
        /// Lets the user pick one file and writes its full name into the option 3 box only when the
        /// dialog returns OK.
        /// </summary>
        private void button_Option3_Click(object sender, EventArgs e)
        {     
            try
            {
                OpenFileDialog fileDialog = new OpenFileDialog();
                if (textBox_Option3.Text.Length > 0)
                    fileDialog.InitialDirectory = Path.GetFullPath(textBox_Option3.Text);
                fileDialog.RestoreDirectory = true;

                // An empty filter string falls back to showing all files.
                if(m_strOption3FileFilter.Length == 0)
                    fileDialog.Filter = "All files (*.*)|*.*";
                else
                    fileDialog.Filter = m_strOption3FileFilter;
                // FilterIndex is 1-based, so this preselects the first filter pair.
                fileDialog.FilterIndex = 1;
                fileDialog.Multiselect = false;

                DialogResult result = fileDialog.ShowDialog();
                if (result != DialogResult.OK)
                    return;

                textBox_Option3.Text = fileDialog.FileName;
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to show browse dialog:\n" + ex.ToString(),
                        "Installation Error",
                        MessageBoxButtons.OK);
            }
        }
    }
}
