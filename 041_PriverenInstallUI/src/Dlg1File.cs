/*
 * Collects a file path on an installer page. The caller fills the public strings and calls
 * InitDialogInstance, which copies them into the label, textbox and Browse button. The user then
 * types a path or picks one through an OpenFileDialog. On FormClosing the textbox text is written
 * back to m_strFile, which is where the caller reads the result after the dialog closes.
 */
using System;
using System.Windows.Forms;
using System.IO;


namespace Priveren.InstallUI
{
    public partial class Dlg1File : Dlg_Template
    {
        public string m_strExplanation;
        public string m_strTextboxCaption;
        /// <summary>
        /// Held as text and parsed in InitDialogInstance; text that isn't a number, zero or a
        /// negative value leaves the textbox's default limit.
        /// </summary>
        public string m_strTextboxMaxLength;
        public string m_strBrowseButtonCaption;
        public string m_strFileBrowseFilter;
        public string m_strFile;

        public Dlg1File()
        {
            InitializeComponent();
            m_strExplanation = "";
            m_strTextboxCaption = "";
            m_strTextboxMaxLength = "";
            m_strBrowseButtonCaption = "";
            m_strFileBrowseFilter = "";
            // Clears the designer placeholder "File 1" so it can't leak through as a path.
            textBox_File.Text = "";
            m_strFile = "";
        }

        public int InitDialogInstance()
        {
            int iRetVal = 0;

            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_TextboxCaption.Text = m_strTextboxCaption;

            // Set the textbox max length
            if (!string.IsNullOrEmpty(m_strTextboxMaxLength))
            {
                // Convert.ToInt32 throws on text such as "abc" or "99999999999"; the empty catch
                // keeps the default limit instead of failing the page.
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strTextboxMaxLength);
                    if (iMaxLength > 0)
                    {
                        textBox_File.MaxLength = iMaxLength;
                    }
                }
                catch
                {
                }
            }
            // FormClosing writes the edited text back to m_strFile, so calling InitDialogInstance
            // again shows the last entry.
            textBox_File.Text = m_strFile;

            // Set the button caption
            if (m_strBrowseButtonCaption.Length > 0)
            {
                // An empty caption keeps the designer text "Browse...".
                button_Browse.Text = m_strBrowseButtonCaption;
            }

            return iRetVal;
        }

        private void button_Browse_Click(object sender, EventArgs e)
        {
            try
            {
                OpenFileDialog dlgOpenFile = new OpenFileDialog();

                // Set the initial directory if appropriate
                if (textBox_File.Text.Length > 0)
                {
                    // GetFullPath resolves relative text against the current directory; if it
                    // throws on an unusable path, the catch below shows an error box and the
                    // textbox is left as it was.
                    dlgOpenFile.InitialDirectory = Path.GetFullPath(textBox_File.Text);
                }

                // Restores the process's current directory after the dialog closes, so relative
                // paths resolved elsewhere are not affected by where the user browsed.
                dlgOpenFile.RestoreDirectory = true;
                
                // Set the filter
                if (m_strFileBrowseFilter.Length == 0)
                {
                    // Filters are "description|pattern" pairs, and FilterIndex below is 1-based,
                    // so 1 selects the first pair.
                    dlgOpenFile.Filter = "All files (*.*)|*.*";
                }
                else
                {
                    dlgOpenFile.Filter = m_strFileBrowseFilter;
                }

                dlgOpenFile.FilterIndex = 1;
                dlgOpenFile.Multiselect = false;

                if (dlgOpenFile.ShowDialog() == DialogResult.OK)
                {
                    // On Cancel the textbox keeps its previous text.
                    textBox_File.Text = dlgOpenFile.FileName;
                }

            }
            catch (System.Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to show browse dialog:\n" + ex.ToString(), "Installation Error", MessageBoxButtons.OK);
            }
        }

        private void Dlg1File_FormClosing(object sender, FormClosingEventArgs e)
        {
            // This is the only place the result is stored, and FormClosing runs whatever way the
            // form is closed.
            m_strFile = textBox_File.Text;
		}

        private void Dlg1File_Shown(object sender, EventArgs e)
        {
            // With a path already filled in, focus stays at its default.
            if (textBox_File.Text.Length == 0)
            {
                textBox_File.Focus();
            }
        }
    }
}
