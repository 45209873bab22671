/*
 * Builds the final summary page of a wizard dialog. A caller fills the public heading, explanation
 * and summary-text fields, then calls InitDialogInstance, which copies the texts into labels,
 * parses the summary text into a list of items and builds one table row per item. The summary text
 * is line based: a line starting with '[' begins a new item, and key=value lines fill its fields.
 * Each row shows a status icon, the bold item name and either a clickable link or a plain status
 * caption. Each link carries its target in its own link data, which the click handler uses to show
 * a message, open an existing file or start a URL. Parse and layout problems are appended to the
 * inherited error text instead of being thrown.
 */
using System;
using System.IO;
using System.Drawing;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Diagnostics;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI
{
    public class DlgFinish2 : Dlg_Template
    {
        #region Member Variables, Enums and Structs

        /// <summary>
        /// Table geometry in pixels. SetSummaryTable applies the first two column widths as
        /// absolute ColumnStyles and sizes the third column to its content.
        /// </summary>
        private const int SUMMARY_TABLE_WIDTH = 513;
        private const int SUMMARY_TABLE_COLUMN1_WIDTH = 30;
        private const int SUMMARY_TABLE_COLUMN2_WIDTH = 320;
        /// <summary>
        /// Computed per instance from the system scroll bar width. With a 17-pixel bar it is 163 -
        /// 17 - 2 = 144.
        /// </summary>
        private int SUMMARY_TABLE_COLUMN3_WIDTH = 163 - SystemInformation.VerticalScrollBarWidth - 2;
        private Color colorProgressBar = Color.DarkSeaGreen;
        /// <summary>
        /// These fonts are shared by every generated row. GraphicsUnit.Pixel makes 12 a size in
        /// pixels rather than points. The status and link fonts are separate objects with identical
        /// settings, so either can be restyled alone.
        /// </summary>
        private Font fontItemName = new Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel);
        private Font fontItemStatus = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel);
        private Font fontItemLink = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel);

        // these variables are set by calling program (InstallDlg.NET) before the dialog is shown
        public string m_strHeading2;        // heading below header area
        public string m_strExplanation;     // summary info
        /// <summary>
        /// Example: the lines '[', 'Name=Core files', 'Status=success' and
        /// 'StatusCaption=Installed' produce one item named Core files with status Success and the
        /// caption Installed.
        /// </summary>
        public string m_strSummaryInfo;     // text connect for Summary Table

        /// <summary>
        /// Keys recognised in the summary text. They are matched case-insensitively, so 'name=' and
        /// 'NAME=' both set the item name.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_PROPERTY_NAME = "Name";
        private const string SUMMARY_DATA_ITEM_PROPERTY_STATUS = "Status";
        private const string SUMMARY_DATA_ITEM_PROPERTY_STATUS_CAPTION = "StatusCaption";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_CAPTION = "LinkCaption";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_TARGET = "LinkTarget";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_TYPE = "LinkType";
        /// <summary>
        /// Placeholder inside a value that ParseSummaryInfo turns into CRLF. It lets one value span
        /// several lines even though the input is split on line breaks.
        /// </summary>
        private const string SUMMARY_DATA_NEWLINE_ESCAPE = @"@@Sd~~sD@@";
        /// <summary>
        /// Status words, matched case-insensitively. Any other word leaves the item at
        /// ItemStatus.Unknown.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_STATUS_SUCCESS = "Success";
        private const string SUMMARY_DATA_ITEM_STATUS_WARNING = "Warning";
        private const string SUMMARY_DATA_ITEM_STATUS_ERROR = "Error";
        private const string SUMMARY_DATA_ITEM_STATUS_FAIL = "Fail";
        private const string SUMMARY_DATA_ITEM_STATUS_CANCEL = "Cancel";

        /// <summary>
        /// Link type words, matched case-insensitively. An unmatched word gives
        /// ItemLinkType.Unknown, which the click handler treats like a URL.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_MSG = "Message";
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_FILE = "File";
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_URL = "URL";


        /// <summary>
        /// Unknown is the value for items with no recognised Status line. SetSummaryTable gives it
        /// the failed icon, as it does for Fail and Cancel.
        /// </summary>
        public enum ItemStatus
        {
            Unknown,
            Success,
            Warning,
            Error,
            Fail,
            Cancel
        }

        /// <summary>
        /// Message shows text and File opens a path. URL and Unknown both end in the same
        /// Process.Start branch of the click handler.
        /// </summary>
        public enum ItemLinkType
        {
            Unknown,
            Message,
            File,
            URL
        }

        /// <summary>
        /// Payload stored as the LinkData of each generated link. It is boxed there, and
        /// linkLabel_LinkClicked unboxes it to read the type and target.
        /// </summary>
        struct structItemLinkTarget
        {
            public ItemLinkType enumLinkType;
            public string strLinkTarget;
        }


        /// <summary>
        /// One parsed summary entry. iID is its position among accepted items, counting from 0.
        /// strStatus holds the StatusCaption text, while enumStatus holds the parsed Status word.
        /// </summary>
        struct structSummaryTableItem
        {
            public Int32 iID;
            public string strName;
            public string strStatus;
            public ItemStatus enumStatus;
            public string strLinkCaption;
            public string strLinkTarget;
            public ItemLinkType enumLinkType;
        }
        /// <summary>
        /// Filled by ParseSummaryInfo and read by SetSummaryTable. It is created empty in the
        /// constructor, and each parse appends to it.
        /// </summary>
        private List<structSummaryTableItem> m_listSummaryTableItems;

        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Heading2;
        private IPLabel label_Explanation;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_Summary;

        #endregion

        /// <summary>
        /// Texts start empty so the labels and the parser have defined values even if the caller
        /// sets nothing before InitDialogInstance.
        /// </summary>
        public DlgFinish2()
        {
            InitializeComponent();
            this.m_listSummaryTableItems = new List<structSummaryTableItem>();
            this.m_strHeading2 = "";
            this.m_strExplanation = "";
            this.m_strSummaryInfo = "";
        }


        /// <summary>
        /// Turns m_strSummaryInfo into entries of m_listSummaryTableItems. Lines are read in order
        /// into one working struct: a '[' line closes the current item, and any other line sets one
        /// field. An item is stored only when the next '[' or the end of input is reached. Returns
        /// false for empty text or after an exception, and true otherwise, even when every item was
        /// skipped.
        /// </summary>
        private bool ParseSummaryInfo()
        {
            if (string.IsNullOrEmpty(this.m_strSummaryInfo))
            {
                return false;       // nothing to parse
            }

            try
            {
                // get all lines / items
                Int32 iIndex;
                char[] delimiters = new char[] { '\r', '\n' };
                // RemoveEmptyEntries drops blank lines and makes a CRLF pair count as one break,
                // because the empty piece between CR and LF is discarded.
                string[] arrayItems = this.m_strSummaryInfo.Split(delimiters, System.StringSplitOptions.RemoveEmptyEntries);
                string strProperty = "";
                string strPropertyValue = "";
                structSummaryTableItem siItem;
                // The working item starts blank. It is accepted only once strName is non-empty.
                siItem.iID = -1;
                siItem.strName = "";
                siItem.enumStatus = ItemStatus.Unknown;
                siItem.strStatus = "";
                siItem.strLinkCaption = "";
                siItem.strLinkTarget = "";
                siItem.enumLinkType = ItemLinkType.Unknown;
                // iLastID numbers accepted items 0, 1, 2 and so on. iItemsDetected counts '['
                // lines and decides whether an unnamed item deserves a warning.
                Int32 iLastID = 0;
                Int32 iItemsDetected = 0;

                foreach (string strListItem in arrayItems)
                {
                    strProperty = "";
                    strPropertyValue = "";

                    // check for a new item
                    if (strListItem.StartsWith("["))
                    {
                        iItemsDetected = iItemsDetected + 1;
                        // The first '[' normally has nothing before it, so at count 1 an empty
                        // item is dropped silently. From the second '[' on, an empty name means a
                        // section had no Name= line, and it is logged. Example: '[', 'Name=A',
                        // '[', 'Status=Fail', '[', 'Name=B' stores A with ID 0 and B with ID 1,
                        // and logs one skip.
                        if (siItem.strName.Length == 0)
                        {
                            // unnamed entry, skip
                            if (iItemsDetected > 1)
                                this.m_strErrorMsg = this.m_strErrorMsg + "Skipping an item (name not specified)\r\n";
                        }
                        else
                        {
                            // The struct is added by value, so resetting siItem below does not
                            // change the stored entry.
                            siItem.iID = iLastID;
                            this.m_listSummaryTableItems.Add(siItem);                           
                            iLastID = iLastID + 1;
                            siItem.iID = -1;
                            siItem.strName = "";
                            siItem.enumStatus = ItemStatus.Unknown;
                            siItem.strStatus = "";
                            siItem.strLinkCaption = "";
                            siItem.strLinkTarget = "";
                            siItem.enumLinkType = ItemLinkType.Unknown;                            
                        }

                        // Any text after '[' on the same line is ignored; the bracket only marks a
                        // boundary.
                        continue;
                    }

                    // parse line (property and value)
                    iIndex = strListItem.IndexOf("=");
                    // Example: a bare 'Name' line sets the name to an empty string.
                    if (iIndex < 0)
                    {
                        // a line without an equals sign is taken as a property with an empty value
                        strProperty = strListItem;       
                        strPropertyValue = "";
                    }
                    else if (iIndex == 0)     // line starts with equals sign, so we don't have a property to update
                    {
                        // Example: '=value' has no key and is skipped.
                        continue;
                    }
                    else
                    {
                        // this line contains an equals sign that needs to be parsed. iIndex points to
                        // the equals sign's location
                        strProperty = strListItem.Substring(0, iIndex);
                        // Only the first '=' splits the line, so 'LinkTarget=x?a=b' keeps 'x?a=b'
                        // as the value. A line ending in '=' leaves the value empty.
                        if (strListItem.Length > (iIndex + 1))
                            strPropertyValue = strListItem.Substring(iIndex + 1);
                        // The escape is expanded only in values, never in keys.
                        strPropertyValue = strPropertyValue.Replace(DlgFinish2.SUMMARY_DATA_NEWLINE_ESCAPE, "\r\n");
                    }
                    // Keys are not trimmed, so 'Name = A' yields the key 'Name ', which matches no
                    // property and is ignored. Values also keep their leading spaces.
                    if (strProperty == "")
                    {
                        continue;
                    }

                    // update object values
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_NAME, true) == 0)
                    {
                        // A repeated key within one section overwrites the earlier value, so the
                        // last line wins.
                        siItem.strName = strPropertyValue;
                    }                                        
                    // Status resets to Unknown before matching. An unrecognised word such as
                    // 'Done' therefore overrides an earlier valid Status line in the same section.
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_STATUS, true) == 0)
                    {
                        siItem.enumStatus = ItemStatus.Unknown;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_STATUS_SUCCESS, true) == 0)
                            siItem.enumStatus = ItemStatus.Success;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_STATUS_WARNING, true) == 0)
                            siItem.enumStatus = ItemStatus.Warning;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_STATUS_ERROR, true) == 0)
                            siItem.enumStatus = ItemStatus.Error;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_STATUS_FAIL, true) == 0)
                            siItem.enumStatus = ItemStatus.Fail;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_STATUS_CANCEL, true) == 0)
                            siItem.enumStatus = ItemStatus.Cancel;                        
                    }
                    // StatusCaption is shown in the third column only when the item has no
                    // LinkCaption.
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_STATUS_CAPTION, true) == 0)
                    {
                        siItem.strStatus = strPropertyValue;
                    }
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_LINK_CAPTION, true) == 0)
                    {
                        siItem.strLinkCaption = strPropertyValue;
                    }
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_LINK_TARGET, true) == 0)
                    {
                        siItem.strLinkTarget = strPropertyValue;
                    }
                    if (string.Compare(strProperty, SUMMARY_DATA_ITEM_PROPERTY_LINK_TYPE, true) == 0)
                    {
                        // Uses the same reset-then-match pattern as Status, so an unknown word
                        // replaces any earlier LinkType.
                        siItem.enumLinkType = ItemLinkType.Unknown;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_LINK_TYPE_MSG, true) == 0)
                            siItem.enumLinkType = ItemLinkType.Message;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_LINK_TYPE_FILE, true) == 0)
                            siItem.enumLinkType = ItemLinkType.File;
                        if (string.Compare(strPropertyValue, SUMMARY_DATA_ITEM_LINK_TYPE_URL, true) == 0)
                            siItem.enumLinkType = ItemLinkType.URL;
                    }
                }

                // parse last entry
                if (siItem.strName.Length == 0)
                {
                    // unnamed entry, skip
                    if (iItemsDetected > 0)
                        this.m_strErrorMsg = this.m_strErrorMsg + "Skipping an item (name not specified)\r\n";
                }
                else
                {
                    // Flushes the final section, which no later '[' closes, and continues the ID
                    // sequence. If this section is unnamed, a skip is logged as soon as at least
                    // one '[' was seen.
                    siItem.iID = iLastID;
                    this.m_listSummaryTableItems.Add(siItem);                                               
                }
            }
            catch (Exception e)
            {
                // The accumulated error text is shown at once. Items added before the exception
                // stay in the list.
                this.m_strErrorMsg = this.m_strErrorMsg + "Exception occurred while reading summary data:\r\n" + e.ToString() + "\r\n";
                MessageBox.Show(this.m_strErrorMsg);
                return false;
            }

            return true;
        }


        /// <summary>
        /// Rebuilds the table from m_listSummaryTableItems. The designer's column and row styles
        /// are replaced by three columns (icon, name, and link or caption). One AutoSize row is
        /// added per item, followed by a spacer row. Controls are cleared first, so a null or empty
        /// list leaves an empty table.
        /// </summary>
        private void SetSummaryTable()
        {
            this.tableLayoutPanel_Summary.Controls.Clear();
            if (this.m_listSummaryTableItems == null)
            {
                // no summary items available
                return;
            }
            if (this.m_listSummaryTableItems.Count == 0)
            {
                // no summary items available
                return;
            }

            try
            {
                // Right padding as wide as the vertical scroll bar reserves room for it beside the
                // third column. Horizontal scrolling is switched off, so the table scrolls only
                // vertically.
                this.tableLayoutPanel_Summary.Padding =
                    new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);
                this.tableLayoutPanel_Summary.AutoScroll = true;
                this.tableLayoutPanel_Summary.VerticalScroll.Enabled = true;
                this.tableLayoutPanel_Summary.VerticalScroll.Visible = true;
                this.tableLayoutPanel_Summary.HorizontalScroll.Enabled = false;
                this.tableLayoutPanel_Summary.HorizontalScroll.Visible = false;
                // Columns become 30 and 320 pixels fixed, and the third is sized to its content.
                this.tableLayoutPanel_Summary.ColumnStyles.Clear();
                this.tableLayoutPanel_Summary.ColumnCount = 3;
                ColumnStyle cs1 = new ColumnStyle(SizeType.Absolute, SUMMARY_TABLE_COLUMN1_WIDTH);
                this.tableLayoutPanel_Summary.ColumnStyles.Add(cs1);
                ColumnStyle cs2 = new ColumnStyle(SizeType.Absolute, SUMMARY_TABLE_COLUMN2_WIDTH);
                this.tableLayoutPanel_Summary.ColumnStyles.Add(cs2);
                this.tableLayoutPanel_Summary.ColumnStyles.Add( 
                    new ColumnStyle(SizeType.AutoSize));
                this.tableLayoutPanel_Summary.RowStyles.Clear();

                // RowCount starts at 0 and grows by one per item, with a matching row style. Row
                // index iItemCount therefore follows the list order.
                this.tableLayoutPanel_Summary.RowCount = 0;
                Int32 iItemCount = 0;
                // Links get tab indices 4, 5, 6 and so on in row order. Icons and plain labels are
                // not tab stops, so only links take keyboard focus.
                Int32 iTabIndex = 4;
                foreach (structSummaryTableItem stItem in this.m_listSummaryTableItems)
                {
                    this.tableLayoutPanel_Summary.RowCount++;
                    this.tableLayoutPanel_Summary.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                    // status icon
                    Bitmap bmpStatus = Resources.I_Failed_20;
                    if (stItem.enumStatus == ItemStatus.Success)
                    {
                        bmpStatus = Resources.I_SuccessGreen_20;
                    }
                    if (stItem.enumStatus == ItemStatus.Warning)
                    {
                        bmpStatus = Resources.I_CompletewErrors_20;
                    }
                    if (stItem.enumStatus == ItemStatus.Error)
                    {
                        bmpStatus = Resources.I_CompletewErrors_20;
                    }
                    if (stItem.enumStatus == ItemStatus.Fail)
                    {
                        bmpStatus = Resources.I_Failed_20;
                    }
                    if (stItem.enumStatus == ItemStatus.Cancel)
                    {
                        bmpStatus = Resources.I_Failed_20;
                    }
                    // The bitmap is centred as a background image in a borderless cell. The
                    // control name carries the row, for example pictureBox_StatusIcon_0.
                    PictureBox p_status = new PictureBox();
                    p_status.Name = "pictureBox_StatusIcon_" + iItemCount;
                    p_status.AutoSize = false;
                    p_status.Size = new Size(24, 24);
                    p_status.Dock = DockStyle.Fill;
                    p_status.Margin = new Padding(0, 0, 0, 0);
                    p_status.TabIndex = 0;
                    p_status.TabStop = false;
                    p_status.BackgroundImageLayout = ImageLayout.Center;
                    p_status.BackgroundImage = bmpStatus;
                    this.tableLayoutPanel_Summary.Controls.Add(p_status,
                        0, iItemCount);

                    // item name
                    Label l_itemStatus = new Label();
                    l_itemStatus.Name = "label_ItemName_" + iItemCount;
                    l_itemStatus.AutoSize = true;
                    l_itemStatus.Dock = DockStyle.Fill;
                    l_itemStatus.Size = new Size();
                    // The six-pixel top and bottom margins give each row its height around the
                    // bold name.
                    l_itemStatus.Margin = new Padding(0, 6, 5, 6);
                    l_itemStatus.Font = this.fontItemName;
                    l_itemStatus.Text = stItem.strName;
                    l_itemStatus.TextAlign = ContentAlignment.MiddleLeft;
                    l_itemStatus.TabStop = false;
                    this.tableLayoutPanel_Summary.Controls.Add(l_itemStatus,
                        1, iItemCount);                    

                    // more info link (optional)                                    
                    if (stItem.strLinkCaption.Length > 0)
                    {
                        // A link caption takes priority, and the status caption is then not shown.
                        // Only the type and target are copied into the link payload.
                        structItemLinkTarget siLinkTarget;
                        siLinkTarget.enumLinkType = stItem.enumLinkType;
                        siLinkTarget.strLinkTarget = stItem.strLinkTarget;

                        LinkLabel l_moreInfoLink = new LinkLabel();
                        // The name records type and row, for example linkLabel_MoreInfoLink_URL_2
                        // for a URL link in the third row.
                        if (stItem.enumLinkType == ItemLinkType.Message)
                            l_moreInfoLink.Name = "linkLabel_MoreInfoLink_Message_" + iItemCount;
                        else if (stItem.enumLinkType == ItemLinkType.File)
                            l_moreInfoLink.Name = "linkLabel_MoreInfoLink_File_" + iItemCount;
                        else if (stItem.enumLinkType == ItemLinkType.URL)
                            l_moreInfoLink.Name = "linkLabel_MoreInfoLink_URL_" + iItemCount;
                        else
                            l_moreInfoLink.Name = "linkLabel_MoreInfoLink_unknownType_" + iItemCount;

                        l_moreInfoLink.Size = new Size();
                        l_moreInfoLink.AutoSize = true;
                        l_moreInfoLink.Margin = new Padding(0, 0, 2, 2);                        
                        l_moreInfoLink.Dock = DockStyle.Fill;
                        l_moreInfoLink.TabStop = true;
                        l_moreInfoLink.TabIndex = iTabIndex++;                                                                        
                        l_moreInfoLink.Text = stItem.strLinkCaption;
                        l_moreInfoLink.TextAlign = ContentAlignment.MiddleRight;
                        l_moreInfoLink.Font = this.fontItemLink;
                        // The whole caption is one link whose LinkData boxes siLinkTarget. The
                        // click handler reads type and target only from there.
                        l_moreInfoLink.Links.Add(0, stItem.strLinkCaption.Length, siLinkTarget);
                        l_moreInfoLink.LinkClicked += linkLabel_LinkClicked;

                        this.tableLayoutPanel_Summary.Controls.Add(l_moreInfoLink, 2, iItemCount);
                    }
                    else if (stItem.strStatus.Length > 0)
                    {
                        // item status caption (optional)

                        Label l_itemLink = new Label();
                        // Plain right-aligned status caption, used when there is no link. It never
                        // takes focus.
                        l_itemLink.Name = "labelItemStatus_" + iItemCount;
                        l_itemLink.Size = new Size();
                        l_itemLink.AutoSize = true;
                        l_itemLink.Margin = new Padding(0, 0, 2, 2);
                        l_itemLink.Dock = DockStyle.Fill;
                        l_itemLink.TabStop = false;                        
                        l_itemLink.Text = stItem.strStatus;
                        l_itemLink.TextAlign = ContentAlignment.MiddleRight;
                        l_itemLink.Font = this.fontItemStatus;
                        this.tableLayoutPanel_Summary.Controls.Add(l_itemLink, 2, iItemCount);
                    }

                    iItemCount++;
                }

                // A final spacer row in column 0 holds one space in a small font after all items.
                // Its name carries the row index, for example Row3_ProductName after three items.
                this.tableLayoutPanel_Summary.RowCount++;
                this.tableLayoutPanel_Summary.RowStyles.Add(
                    new RowStyle(SizeType.AutoSize));
                Label l_productName = new Label();
                l_productName.Name = "Row" + iItemCount + "_ProductName";
                l_productName.AutoSize = true;
                l_productName.Dock = DockStyle.Fill;
                l_productName.Size = new Size();
                l_productName.Font = new Font("Tahoma", 8, FontStyle.Regular, GraphicsUnit.Pixel);
                l_productName.Text = " ";     // added space to force a small row
                l_productName.TextAlign = ContentAlignment.MiddleLeft;
                l_productName.TabStop = false;
                this.tableLayoutPanel_Summary.Controls.Add(
                    l_productName, 0, iItemCount);
                iItemCount++;
            }
            catch (Exception e)
            {
                // Layout errors are only appended to the error text, not shown. Rows added before
                // the failure remain.
                this.m_strErrorMsg = this.m_strErrorMsg + "Exception occurred while loading data into product list table:\r\n" + 
                    e.ToString() + "\r\n";
            }
        }


        // this function is called by InstallDlg.NET to prepare the dialog for display
        public int InitDialogInstance()
        {
            // Nothing in this method changes iRet, so it returns 0.
            int iRet = 0;           // return value

            // initialize dialog
            InitTemplateDialogInstance();

            // update dynamic text elements
            this.label_Heading2.Text = this.m_strHeading2;
            this.label_Explanation.Text = this.m_strExplanation;
            // Parsing must run before SetSummaryTable, which reads the list it fills. The result
            // is not checked, so empty or failed input yields an empty table.
            this.ParseSummaryInfo();            
            // Layout is suspended while rows are added, so the panel lays out once on ResumeLayout
            // instead of after each control.
            this.tableLayoutPanel_Summary.SuspendLayout();
            this.SetSummaryTable();
            this.tableLayoutPanel_Summary.ResumeLayout();
            this.PerformLayout();

            return iRet;
        }


        private void DlgFinish2_FormClosing(object sender, FormClosingEventArgs e)
        {
        }


        /// <summary>
        /// Handles clicks on every generated link. It marks the link visited, unboxes the stored
        /// structItemLinkTarget and branches on its type. Message shows the target text itself,
        /// File starts an existing path through Process.Start, and URL or Unknown targets go to
        /// Process.Start with errors ignored.
        /// </summary>
        private void linkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            LinkLabel.Link clickedLink = e.Link;
            clickedLink.Visited = true;
            structItemLinkTarget etLinkTarget;                      // embedded target in link
            etLinkTarget.enumLinkType = ItemLinkType.Unknown;
            etLinkTarget.strLinkTarget = "";

            try
            {
                // The unboxing cast throws if LinkData is null or of another type. The error is
                // reported and the handler ends.
                etLinkTarget = (structItemLinkTarget)clickedLink.LinkData;
            }
            catch(Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to open the link:\r\n" + ex.ToString());
                return;
            }

            // An empty target is rejected before any branch, so even a Message link needs
            // LinkTarget text.
            if (string.IsNullOrEmpty(etLinkTarget.strLinkTarget))
            {
                MessageBox.Show("An error occurred while attempting to open the link.");
                return;
            }

            // For Message links the target is the text to display. Its line breaks come from the
            // escape expanded during parsing.
            if (etLinkTarget.enumLinkType == ItemLinkType.Message)
            {
                // user defined message text (can contain placeholders like "\r\n"
                MessageBox.Show(etLinkTarget.strLinkTarget);
                return;
            }
           
            if (etLinkTarget.enumLinkType == ItemLinkType.File)
            {
                try
                {
                    // Existence is checked first so a missing path gets a message naming it.
                    // Failures while starting the file are shown with the full exception text.
                    if (!File.Exists(etLinkTarget.strLinkTarget))
                    {
                        MessageBox.Show("File '" + etLinkTarget.strLinkTarget + "' was not found.");
                    }
                    else
                    {
                        Process.Start(etLinkTarget.strLinkTarget);
                    }
                }
                catch(Exception ex)
                {
                    MessageBox.Show("An error occurred while attempting to open the file: " + ex.ToString());
                }                              

                return;
            }

            // for anything else, assume it's a URL
            try
            {
                // Unknown link types also land here. Failures end without any feedback.
                Process.Start(etLinkTarget.strLinkTarget);
            }
            catch
            {
                // ignore errors
            }
        }


        /// <summary>
        /// Disposes the component container when called with disposing true, then lets the base
        /// form release the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        /// <summary>
        /// Creates the heading, explanation and summary panel, styles the inherited Back and Next
        /// buttons, and places everything on a 758x560 client area. SetSummaryTable replaces the
        /// panel's column and row styles at run time. Each SetChildIndex(control, 0) brings that
        /// control to the front of the z-order, so the last one ends up topmost.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Heading2 = new IPLabel();
            this.label_Explanation = new IPLabel();
            this.tableLayoutPanel_Summary = new System.Windows.Forms.TableLayoutPanel();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // label_Heading2
            // 
            this.label_Heading2.CSSClass = "font12 colormain bold";
            this.label_Heading2.Location = new System.Drawing.Point(225, 110);
            this.label_Heading2.Margin = new System.Windows.Forms.Padding(0);
            this.label_Heading2.Name = "label_Heading2";
            this.label_Heading2.Size = new System.Drawing.Size(513, 30);
            this.label_Heading2.TabIndex = 28;
            this.label_Heading2.Text = "Heading 2";
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 142);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 73);
            this.label_Explanation.TabIndex = 29;
            this.label_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_Summary
            // 
            this.tableLayoutPanel_Summary.ColumnCount = 3;
            this.tableLayoutPanel_Summary.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 230F));
            this.tableLayoutPanel_Summary.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 180F));
            this.tableLayoutPanel_Summary.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_Summary.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.tableLayoutPanel_Summary.Location = new System.Drawing.Point(225, 218);
            this.tableLayoutPanel_Summary.Name = "tableLayoutPanel_Summary";
            this.tableLayoutPanel_Summary.RowCount = 2;
            this.tableLayoutPanel_Summary.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_Summary.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_Summary.Size = new System.Drawing.Size(513, 275);
            this.tableLayoutPanel_Summary.TabIndex = 30;
            // 
            // DlgFinish2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.tableLayoutPanel_Summary);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.label_Heading2);
            this.Name = "DlgFinish2";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgFinish2_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Heading2, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_Summary, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
