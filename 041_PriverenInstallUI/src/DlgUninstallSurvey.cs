/*
 * Reads an uninstall survey from a UTF-8 XML file and shows it as a heading, an explanation, a
 * two-column grid of reason checkboxes and a free-text comment box. The caller fills the public
 * fields, calls InitDialogInstance and then shows the form. InitDialogInstance parses the XML into
 * private strings and the reason dictionary, then builds the checkbox grid from that dictionary.
 * The checkboxes that start ticked come from m_strSelectedReasonIDs. On closing, the ticked boxes'
 * names are written back to that same field as a comma list, and the comment text to
 * m_strGeneralComment, so one set of fields carries both the input and the result.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using System.Xml;

namespace Priveren.InstallUI
{
    public partial class DlgUninstallSurvey : Dlg_Template
    {
        private const string DEFAULT_MSGBOX_TITLE = "Installation Error";
        private const string DEFAULT_ERR_MSG_NON_LATIN_CHARS = "Please include only Latin characters in the comment.";

        public string m_strSurveyXml;
        /// <summary>
        /// Both an input, which pre-ticks checkboxes, and an output, which FormClosing rebuilds,
        /// for example "2,5," with a trailing comma.
        /// </summary>
        public string m_strSelectedReasonIDs; // Comma Separated List of selected Uninstall Reason IDs

        public string m_strGeneralComment;

        /// <summary>
        /// If the error message is set to empty or null, the comment text is not checked for
        /// non-ASCII characters at all.
        /// </summary>
        public string m_strMsgBoxTitle; //For Non-Latin Char messagebox
        public string m_strErrMsgNonLatinCharsInComment;

        private string strExplanation;
        private string strUninstReasonsCaption;
        private string strGeneralCommentCaption;

        /// <summary>
        /// Arial at 12 pixels, shared by every reason checkbox that SetUninstallReasonsTable
        /// creates.
        /// </summary>
        private System.Drawing.Font fontCheckbox = new System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, (((byte)(0))));

        public DlgUninstallSurvey()
        {
            this.InitializeComponent();
            strExplanation = "";
            strUninstReasonsCaption = "";
            strGeneralCommentCaption = "";

            m_strSelectedReasonIDs = "";
            m_strGeneralComment = "";

            m_strMsgBoxTitle = DEFAULT_MSGBOX_TITLE;
            m_strErrMsgNonLatinCharsInComment = DEFAULT_ERR_MSG_NON_LATIN_CHARS;
        }

        /// <summary>
        /// Matches by exact, case-sensitive string equality against each comma-separated entry. For
        /// example, with "2,5," the entries are "2" and "5", so "5" is true while "55" and " 5" are
        /// false.
        /// </summary>
        private bool IsReasonSelected(string strReasonID)
        {
            if (string.IsNullOrEmpty(strReasonID))
                return false;

            if (string.IsNullOrEmpty(m_strSelectedReasonIDs))
                return false;

            char[] charSeparator = new char[] { ',' };
            // The trailing comma that FormClosing writes would otherwise yield an empty last
            // entry; this also means an empty ID can never match.
            String[] strSplit = m_strSelectedReasonIDs.Split(charSeparator, StringSplitOptions.RemoveEmptyEntries); //RemoveEmptyEntries is to remove trailing ""

            foreach (string s in strSplit)
            {
                if (s == strReasonID)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Maps each visible reason's ID attribute to its text. The key later becomes the
        /// checkbox's Name, which FormClosing reads back.
        /// </summary>
        private Dictionary<string, string> m_dUninstallReasons;

        /// <summary>
        /// Returns false only when the path is missing, the file cannot be read, the file is not
        /// UTF-8, or the XML does not parse; m_strErrorMsg then holds the reason. Every later
        /// element is optional and falls back to an empty string.
        /// </summary>
        private bool ParseInputXml(string strXmlFile)
        {
            XmlDocument doc = null;

            if (string.IsNullOrEmpty(strXmlFile))
            {
                m_strErrorMsg = "Input XML file was not specified.";
                return false;
            }

            string strXmlContent;
            try
            {
                // With byte-order-mark detection on, a file without a mark is read as UTF-8 and
                // passes the check below, while a file with a UTF-16 mark reports another encoding
                // and is rejected.
                StreamReader streamReader = new StreamReader(strXmlFile, true);

                strXmlContent = streamReader.ReadToEnd();

                // CurrentEncoding is settled only once reading has begun, so it is compared after
                // ReadToEnd rather than before.
                if (streamReader.CurrentEncoding.EncodingName != System.Text.UTF8Encoding.UTF8.EncodingName)
                {
                    m_strErrorMsg = "The specified XML file is not in UTF-8 format.";
                    streamReader.Close();
                    return false;
                }

                streamReader.Close();
            }
            catch (Exception ex)
            {
                m_strErrorMsg = "Exception occurred while reading the XML file: " + ex.ToString();
                return false;
            }

            try
            {
                //Ready to parse the XML BLOB
                doc = new XmlDocument();
                // With no resolver, external DTDs and entities named in the file are not fetched
                // while loading.
                doc.XmlResolver = null;

                //Load XML from the file contents
                doc.LoadXml(strXmlContent);

                XmlNamespaceManager nsmgr = new XmlNamespaceManager(doc.NameTable);
            }
            catch (Exception ex)
            {
                m_strErrorMsg = "Exception occurred while parsing XML data: " + ex.ToString();
                return false;
            }

            m_strHeading = "";
            try
            {
                // For an empty list the indexer returns null, so reading InnerText throws, and the
                // catch leaves the field empty.
                XmlNodeList elemList = doc.DocumentElement.SelectNodes("Heading");
                XmlNode xnode = elemList[0];
                if (xnode.InnerText != null)
                    m_strHeading = xnode.InnerText;
            }
            catch
            {
                //Not a mandatory item
            }

            strExplanation = "";
            try
            {
                XmlNodeList elemList = doc.DocumentElement.SelectNodes("Explanation");
                XmlNode xnode = elemList[0];
                if (xnode.InnerText != null)
                    strExplanation = xnode.InnerText;
            }
            catch
            {
                //Not a mandatory item
            }

            strUninstReasonsCaption = "";
            try
            {
                XmlNodeList elemList = doc.DocumentElement.SelectNodes("UninstallReasons/Caption");
                XmlNode xnode = elemList[0];
                if (xnode.InnerText != null)
                    strUninstReasonsCaption = xnode.InnerText;
            }
            catch
            {
                //Not a mandatory item
            }

            // Created before the reason query runs, so SetUninstallReasonsTable finds an empty
            // dictionary rather than null even when no reasons are listed.
            m_dUninstallReasons = new Dictionary<string, string>();

            try
            {
                XmlNodeList elemList;
                elemList = doc.DocumentElement.SelectNodes("UninstallReasons/UninstallReason");

                for (int i = 0; i < elemList.Count; i++)
                {
                    XmlNode xnode = elemList[i];

                    // Each reason needs a hide attribute; if it is absent, the exception reaches
                    // the outer catch and the remaining reasons are not read. The comparison
                    // ignores case, so "TRUE" also hides a reason.
                    if (string.Compare(xnode.Attributes["hide"].Value, "true", true) == 0)
                        continue;

                    try
                    {
                        string strKey = xnode.Attributes["ID"].Value;
                        string strValue = xnode.InnerText;
                        // A duplicate ID throws here, and a missing ID attribute throws just
                        // above. In both cases the inner catch appends to the error text, the loop
                        // moves on, and for a duplicate the first entry is the one kept.
                        m_dUninstallReasons.Add(strKey, strValue);
                    }
                    catch (Exception ex)
                    {
                        m_strErrorMsg = m_strErrorMsg +
                                        "Failed to add a checkbox: " + ex.ToString() + "\r\n";
                    }
                }
            }
            catch
            {
                //Not a mandatory item
            }

            strGeneralCommentCaption = "";
            try
            {
                XmlNodeList elemList = doc.DocumentElement.SelectNodes("GeneralComment");
                XmlNode xnode = elemList[0];
                if (xnode.InnerText != null)
                    strGeneralCommentCaption = xnode.InnerText;
            }
            catch
            {
                //Not a mandatory item
            }

            return true;
        }

        /// <summary>
        /// Rebuilds the grid from scratch each time. Reasons fill the grid left to right, two per
        /// fixed 34-pixel row. The tab order starts at 4 and continues into the comment box after
        /// the last checkbox.
        /// </summary>
        private void SetUninstallReasonsTable()
        {
            tableLayoutPanel_UninstallReasons.Controls.Clear();

            if (m_dUninstallReasons == null)
                return;

            if (m_dUninstallReasons.Count == 0)
                return;

            try
            {
                // Right padding equal to the scrollbar width keeps the vertical scrollbar from
                // covering the second column.
                tableLayoutPanel_UninstallReasons.Padding = new System.Windows.Forms.Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);

                tableLayoutPanel_UninstallReasons.AutoScroll = true;
                tableLayoutPanel_UninstallReasons.VerticalScroll.Enabled = true;
                tableLayoutPanel_UninstallReasons.VerticalScroll.Visible = true;
                tableLayoutPanel_UninstallReasons.HorizontalScroll.Enabled = false;
                tableLayoutPanel_UninstallReasons.HorizontalScroll.Visible = false;

                // Drops the designer's two 50% rows and resets the columns, so rows can be added
                // one at a time at a fixed height.
                tableLayoutPanel_UninstallReasons.ColumnStyles.Clear();
                tableLayoutPanel_UninstallReasons.ColumnCount = 2;
                ColumnStyle cs0 = new ColumnStyle(SizeType.Percent, 50);
                tableLayoutPanel_UninstallReasons.ColumnStyles.Add(cs0);
                ColumnStyle cs1 = new ColumnStyle(SizeType.Percent, 50);
                tableLayoutPanel_UninstallReasons.ColumnStyles.Add(cs1);

                tableLayoutPanel_UninstallReasons.RowStyles.Clear();
                tableLayoutPanel_UninstallReasons.RowCount = 0;

                int nReasonCount = 0;
                int nLastSuccessfulRowCount = 0;

                int nTabIndex = 4;

                int n = 0; //2 columns == 0 or 1
                foreach (KeyValuePair<string, string> kvp in m_dUninstallReasons)
                {
                    nReasonCount++;

                    // For example, with three reasons: the first gets n=0 and starts row 0 in
                    // column 0, the second gets n=1 in column 1 of row 0, and the third gets n=0
                    // and starts row 1 in column 0.
                    n = (nReasonCount - 1) % 2;

                    if (n == 0)
                    {
                        tableLayoutPanel_UninstallReasons.RowCount++;
                        tableLayoutPanel_UninstallReasons.RowStyles.Add(new RowStyle(SizeType.Absolute, 34));
                    }

                    IPCheckBox cb = new IPCheckBox();

                    // The reason ID is stored as the control name, and that name is all that
                    // FormClosing uses to report the selection.
                    cb.Name = kvp.Key;

                    cb.Size = new System.Drawing.Size();
                    cb.AutoSize = true;
                    cb.Margin = new System.Windows.Forms.Padding(3, 0, 5, 0);
                    cb.Padding = new System.Windows.Forms.Padding(0, 0, 0, 0);
                    cb.Dock = DockStyle.Fill;
                    cb.TabStop = true;
                    cb.TabIndex = nTabIndex;
                    nTabIndex++;

                    cb.Text = kvp.Value;
                    cb.TextAlign = System.Drawing.ContentAlignment.MiddleLeft; //MiddleLeft = Default
                    cb.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
                    cb.Font = this.fontCheckbox;
                    cb.AutoCheck = true; //Seems to be true by default, but to be safe

                    if (IsReasonSelected(kvp.Key))
                        cb.Checked = true;
                    else
                        cb.Checked = false;

                    tableLayoutPanel_UninstallReasons.Controls.Add(cb, n, tableLayoutPanel_UninstallReasons.RowCount - 1);

                    if (n == 1)
                        nLastSuccessfulRowCount++;
                }

                // After the reason rows, one trailing auto-size row is added.
                tableLayoutPanel_UninstallReasons.RowCount++;
                tableLayoutPanel_UninstallReasons.RowStyles.Add(new RowStyle(SizeType.AutoSize));


                // For example, with three reasons the checkboxes take tab indices 4, 5 and 6, and
                // the comment box gets 7.
                this.ipTextBox_GeneralComment.TabIndex = nTabIndex++;
            }
            catch (Exception ex)
            {
                m_strErrorMsg = m_strErrorMsg +
                                "Exception occurred while loading data into layout table:\r\n" + ex.ToString() + "\r\n";
            }
        }

        /// <summary>
        /// Returns 0 on success and 1 when the XML cannot be read or parsed. On failure it returns
        /// before InitTemplateDialogInstance is called. m_strSurveyXml must be set beforehand, and
        /// the preselection fields must be set before this call to take effect.
        /// </summary>
        public int InitDialogInstance()
        {
            int nResult = 0; //Success

            if (ParseInputXml(m_strSurveyXml) == false)
            {
                return 1; //Failure
            }

            InitTemplateDialogInstance();

            this.ipLabel_Explanation.Text = strExplanation;
            this.ipLabel_UninstallReasonsCaption.Text = strUninstReasonsCaption;

            // Suspending layout while the grid is rebuilt stops it from relaying itself out after
            // each checkbox is added.
            tableLayoutPanel_UninstallReasons.SuspendLayout();
            this.SetUninstallReasonsTable();
            tableLayoutPanel_UninstallReasons.ResumeLayout();
            this.PerformLayout();

            this.ipLabel_GeneralCommentCaption.Text = strGeneralCommentCaption;

            this.ipTextBox_GeneralComment.Text = m_strGeneralComment;

            return nResult;
        }

        private void DlgUninstallSurvey_Shown(object sender, EventArgs e)
        {
        }

        private void DlgUninstallSurvey_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Rebuilt from the checkboxes, so any ID passed in that matched no visible reason is
            // dropped from the result.
            m_strSelectedReasonIDs = "";

            //Collect all the checked IPCheckBoxes in CSV format
            try
            {
                foreach (Control c in tableLayoutPanel_UninstallReasons.Controls)
                {
                    if (c is IPCheckBox)
                    {
                        IPCheckBox ipcb = (IPCheckBox)c;

                        if (ipcb.Checked)
                            m_strSelectedReasonIDs += ipcb.Name + ",";
                    }
                }
            }
            catch
            {
            }

            m_strGeneralComment = ipTextBox_GeneralComment.Text;
        }

        private void tableLayoutPanel_UninstallReasons_MouseEnter(object sender, EventArgs e)
        {
            // Giving the panel focus on hover lets wheel input, which goes to the focused control,
            // scroll the reason list.
            tableLayoutPanel_UninstallReasons.Focus();
        }

        private void tableLayoutPanel_UninstallReasons_MouseLeave(object sender, EventArgs e)
        {
        }

        private void ipTextBox_GeneralComment_MouseEnter(object sender, EventArgs e)
        {

        }

        private void ipTextBox_GeneralComment_TextChanged(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(m_strErrMsgNonLatinCharsInComment))
            {
                if (InstallUI.IUCS_StringIsASCII(ipTextBox_GeneralComment.Text) == 0)
                {
                    System.Windows.Forms.MessageBox.Show(this,
                            m_strErrMsgNonLatinCharsInComment,
                            m_strMsgBoxTitle,
                            System.Windows.Forms.MessageBoxButtons.OK);

                    // Assigning Text raises TextChanged again, so the handler runs a second time
                    // on the stripped text.
                    this.ipTextBox_GeneralComment.Text = InstallUI.IUCS_RemoveNonASCIICharsFromString(this.ipTextBox_GeneralComment.Text);
                }
            }
        }
    }
}
