/*
 * Builds a finish page that shows a scrollable table of result items and, below it, an optional
 * panel with a heading, up to two checkboxes and a linked explanation. The caller fills the public
 * string and bool fields and then calls InitDialogInstance. That method parses the key=value text
 * in m_strSummaryInfo into item structs, lays them out as table rows, and builds the bottom panel
 * or hides it. Checkbox clicks write back into the proxy bool fields, so the caller reads the
 * user's choices from them. Link clicks show a message, open a file, or pass the target to
 * Process.Start. Setup errors are added to m_strErrorMsg instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    /// <summary>
    /// Finish-page dialog on top of Dlg_Template. It holds the parsed items in
    /// m_listSummaryTableItems and builds its table controls at run time, not in the designer.
    /// </summary>
    public class DlgFinish4 : Dlg_Template
    {
        /// <summary>
        /// Kind of action a row's link performs. Unknown is the value when LinkType is missing or
        /// not recognised; the click handler treats it like URL.
        /// </summary>
        public enum ItemLinkType
        {
            Unknown = 0,
            Message = 1,
            File = 2,
            URL = 3
        }
        /// <summary>
        /// Per-item outcome parsed from the Status key. It picks the row icon, and any value it
        /// does not recognise stays Unknown.
        /// </summary>
        public enum ItemStatus
        {
            Unknown = 0,
            Success = 1,
            Warning = 2,
            Error = 3,
            Fail = 4,
            Cancel = 5
        }

        /// <summary>
        /// Payload stored in each row link's LinkData. linkLabel_LinkClicked casts it back to find
        /// out what to open.
        /// </summary>
        private struct structItemLinkTarget
        {
            public ItemLinkType enumLinkType;
            public string strLinkTarget;
        };
        /// <summary>
        /// One parsed item of the summary data. iID is its position in the order items were saved,
        /// starting at 0.
        /// </summary>
        private struct structSummaryTableItem
        {
            public int iID;
            public string strName;
            public string strStatus;
            public ItemStatus enumStatus;
            public string strLinkCaption;
            public string strLinkTarget;
            public ItemLinkType enumLinkType;
        };

        /// <summary>
        /// Key names in the summary data. Keys are compared case-insensitively, so "name=" and
        /// "NAME=" both set the item name.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_PROPERTY_NAME = "Name";
        private const string SUMMARY_DATA_ITEM_PROPERTY_STATUS = "Status";
        private const string SUMMARY_DATA_ITEM_PROPERTY_STATUS_CAPTION = "StatusCaption";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_CAPTION = "LinkCaption";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_TARGET = "LinkTarget";
        private const string SUMMARY_DATA_ITEM_PROPERTY_LINK_TYPE = "LinkType";

        /// <summary>
        /// Marker that may appear in a value in place of a line break. ParseSummaryInfo replaces
        /// each occurrence with CRLF, because real line breaks split the input into separate lines.
        /// </summary>
        private const string SUMMARY_DATA_NEWLINE_ESCAPE = "@@Sd~~sD@@";

        /// <summary>
        /// Accepted Status values, compared case-insensitively. Any other value leaves the item at
        /// ItemStatus.Unknown.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_STATUS_SUCCESS = "Success";
        private const string SUMMARY_DATA_ITEM_STATUS_WARNING = "Warning";
        private const string SUMMARY_DATA_ITEM_STATUS_ERROR = "Error";
        private const string SUMMARY_DATA_ITEM_STATUS_FAIL = "Fail";
        private const string SUMMARY_DATA_ITEM_STATUS_CANCEL = "Cancel";

        /// <summary>
        /// Accepted LinkType values, compared case-insensitively. Any other value leaves the link
        /// type Unknown.
        /// </summary>
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_MSG = "Message";
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_FILE = "File";
        private const string SUMMARY_DATA_ITEM_LINK_TYPE_URL = "URL";

        /// <summary>
        /// Pixel widths for the top table. The first two columns get fixed widths in
        /// SetSummaryTable, and the third is auto-sized.
        /// </summary>
        private const int SUMMARY_TABLE_WIDTH   = 513;
        private const int SUMMARY_TABLE_COLUMN1_WIDTH = 30;
        private const int SUMMARY_TABLE_COLUMN2_WIDTH = 300;
        /// <summary>
        /// Assigned in the constructor, because it depends on the system scroll bar width, which is
        /// not a compile-time constant.
        /// </summary>
        private int SUMMARY_TABLE_COLUMN3_WIDTH; // see constructor

        private const int BOTTOM_TABLE_WIDTH = 513;


        /// <summary>
        /// Items parsed from m_strSummaryInfo. It is created once in the constructor and only
        /// appended to by ParseSummaryInfo.
        /// </summary>
        private List<structSummaryTableItem> m_listSummaryTableItems;

        /// <summary>
        /// Caller-supplied texts. All of them must be set before InitDialogInstance, which reads
        /// them once to build the page.
        /// </summary>
        public string  m_strHeading2;
        public string  m_strExplanation;
        public string  m_strExplanation2;
        /// <summary>
        /// Raw summary data: lines of key=value pairs, where a line starting with '[' begins a new
        /// item.
        /// </summary>
        public string  m_strSummaryInfo;

        /// <summary>
        /// Bottom-panel settings. The panel is built only when m_strBottomHeading is non-empty, so
        /// the checkbox and explanation fields have no effect without a heading.
        /// </summary>
        public string m_strBottomHeading;
        public string m_strCheckbox1Caption;
        /// <summary>
        /// Initial state of checkbox 1. Its Click handler updates this field, so after the dialog
        /// it holds the user's choice.
        /// </summary>
        public bool m_bCheckbox1Proxy;
        public string m_strCheckbox2Caption;
        public bool m_bCheckbox2Proxy;
        public string m_strBottomExplanation;
        public string m_strBottomExplanationLinkText;
        public string m_strBottomExplanationLinkURL;

        //Fonts: Note that .NET SizeInPoints = PixelSize * 72 / 96
        private Font fontItemName    = new Font("Arial", 12, FontStyle.Bold,    GraphicsUnit.Pixel);
        /// <summary>
        /// The regular 12-pixel font is shared by the status labels, both checkboxes and the bottom
        /// explanation.
        /// </summary>
        private Font fontItemStatus  = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel);
        private Font fontItemLink    = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel);
        private Font fontHeading     = new Font("Arial", 16, FontStyle.Regular, GraphicsUnit.Pixel);

        /// <summary>
        /// Builds the designer controls, then resets every caller field to empty or false, so unset
        /// fields never reach InitDialogInstance as null.
        /// </summary>
        public DlgFinish4()
        {
            InitializeComponent();

            // Example: with a 17-pixel scroll bar, 513 - 30 - 300 - 17 - 2 gives 164 pixels left
            // for the third column.
            SUMMARY_TABLE_COLUMN3_WIDTH = SUMMARY_TABLE_WIDTH - SUMMARY_TABLE_COLUMN1_WIDTH - SUMMARY_TABLE_COLUMN2_WIDTH - SystemInformation.VerticalScrollBarWidth - 2;

            m_listSummaryTableItems = new List<structSummaryTableItem>();

            m_strHeading2     = "";
            m_strExplanation  = "";
            m_strExplanation2 = "";
            m_strSummaryInfo  = "";
            
            m_strBottomHeading = "";
            m_strCheckbox1Caption = "";
            m_bCheckbox1Proxy = false;
            m_strCheckbox2Caption = "";
            m_bCheckbox2Proxy = false;
            m_strBottomExplanation = "";
            m_strBottomExplanationLinkText = "";
            m_strBottomExplanationLinkURL = "";
        }

        /// <summary>
        /// Turns m_strSummaryInfo into structs in m_listSummaryTableItems. Fields collect into
        /// MyItem until the next '[' line or the end of input. At that point the item is saved if
        /// it has a name. Example: "[", "Name=Setup", "Status=success", "[", "Name=Docs" yields
        /// Setup (ID 0, Success) and then Docs (ID 1). Returns false on empty input or on an
        /// exception. Items saved before an exception stay in the list.
        /// </summary>
        private bool ParseSummaryInfo()
        {
            // Empty or null data means no items. The table later stays empty, and
            // InitDialogInstance ignores this return value.
            if (String.IsNullOrEmpty(m_strSummaryInfo)) { return false; }

            //Data format:
            //Settings and values are passed as key value pairs.
            //Each pair is terminated by a newline.
            //The start of an item is indicated by a leading '[' char 
            //on a line.  There is no close ']' char.

            try
            {
                // Splitting on both '\r' and '\n' with RemoveEmptyEntries handles CRLF or LF input
                // and drops blank lines. A value therefore cannot hold a real line break and must
                // use the escape marker instead.
                char[] achNewLine = new char[2] { '\r', '\n' };
                string[] astrLines = m_strSummaryInfo.Split(achNewLine, 
                                                            StringSplitOptions.RemoveEmptyEntries);

                char chEqual = '=';
                int iEqualIndex = -1;
                string strSetting = "";
                string strValue   = "";

                // A struct is a value type, so each Add stores a copy. Reusing MyItem after the
                // reset does not change items already saved.
                structSummaryTableItem MyItem;
                MyItem.iID = -1;
                MyItem.strName = "";
                MyItem.enumStatus = ItemStatus.Unknown;
                MyItem.strStatus = "";
                MyItem.strLinkCaption = "";
                MyItem.strLinkTarget = "";
                MyItem.enumLinkType = ItemLinkType.Unknown;

                // iID numbers only the saved items. iItemCount counts every '[' line, including
                // ones dropped for having no name.
                int iID = 0;
                int iItemCount = 0;

                //Handle all lines.
                foreach (string strLine in astrLines)
                {
                    //Handle each 'key=pair' line.
                    strSetting = "";
                    strValue = "";

                    // Only the leading '['; the rest of the line is ignored. Key lines that come
                    // before the first '[' fill the first item.
                    if (strLine.StartsWith("["))
                    {
                        iItemCount++;

                        // No name means the item so far has nothing to save. On the first '['
                        // (count 1) this is just the start of data, so only later '[' lines report
                        // a skipped item.
                        if (MyItem.strName.Length == 0)
                        {
                            //Empty - it seems that it's the first row (these should occur in order)
                            if (iItemCount > 1)
                            {
                                m_strErrorMsg += "Skipping an item (name not specified)\r\n";
                            }
                        }
                        else
                        {
                            //MyItem has values. Save this item.
                            MyItem.iID = iID;
                            // The item is saved when the next item's '[' arrives, not when its own
                            // fields end. The final item is therefore saved after the loop.
                            m_listSummaryTableItems.Add(MyItem);
                            iID++;

                            //Reset values for next set, if any.
                            MyItem.iID = -1;
                            MyItem.strName = "";
                            MyItem.enumStatus = ItemStatus.Unknown;
                            MyItem.strStatus = "";
                            MyItem.strLinkCaption = "";
                            MyItem.strLinkTarget = "";
                            MyItem.enumLinkType = ItemLinkType.Unknown;
                        }
                    }
                    else
                    {
                        // Splits at the first '=', so a value may itself contain '='. Example:
                        // "LinkTarget=a=b" gives setting "LinkTarget" and value "a=b".
                        iEqualIndex = strLine.IndexOf(chEqual);
                        // A line with no '=' is taken as a key with an empty value. Example: a
                        // bare "Name" line sets the name to "".
                        if (0 > iEqualIndex)
                        {
                            //not found
                            strSetting = strLine;
                            strValue = "";
                        }
                        else if (0 != iEqualIndex)
                        {
                            strSetting = strLine.Substring(0, iEqualIndex);
                            // A line ending in '=' leaves strValue as "".
                            if (strLine.Length > iEqualIndex+1)
                            {
                                strValue = strLine.Substring(iEqualIndex + 1);
                            }
                            // The escape marker is replaced only here, so it is expanded only in
                            // lines that have a key before the '='.
                            strValue = strValue.Replace(SUMMARY_DATA_NEWLINE_ESCAPE, "\r\n");
                        }

                        //Save value:
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_NAME,
                                           true /*ignoreCase*/) == 0)
                        {
                            // Keys are checked independently, and a repeated key within one item
                            // overwrites the earlier value.
                            MyItem.strName = strValue;
                        }
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_STATUS, 
                                           true /*ignoreCase*/) == 0)
                        {
                            // Reset first, so an unrecognised Status value leaves the item
                            // Unknown. Unknown later gets the failure icon.
                            MyItem.enumStatus = ItemStatus.Unknown;
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_STATUS_SUCCESS, true) == 0)
                            {
                                MyItem.enumStatus = ItemStatus.Success;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_STATUS_WARNING, true) == 0)
                            {
                                MyItem.enumStatus = ItemStatus.Warning;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_STATUS_ERROR, true) == 0)
                            {
                                MyItem.enumStatus = ItemStatus.Error;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_STATUS_FAIL, true) == 0)
                            {
                                MyItem.enumStatus = ItemStatus.Fail;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_STATUS_CANCEL, true) == 0)
                            {
                                MyItem.enumStatus = ItemStatus.Cancel;
                            }
                        }
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_STATUS_CAPTION, 
                                           true /*ignoreCase*/) == 0)
                        {
                            MyItem.strStatus = strValue;
                        }
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_LINK_CAPTION, 
                                           true /*ignoreCase*/) == 0)
                        {
                            MyItem.strLinkCaption = strValue;
                        }
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_LINK_TARGET, 
                                           true /*ignoreCase*/) == 0)
                        {
                            MyItem.strLinkTarget = strValue;
                        }
                        if (String.Compare(strSetting, 
                                           SUMMARY_DATA_ITEM_PROPERTY_LINK_TYPE, 
                                           true /*ignoreCase*/) == 0)
                        {
                            // Reset first, so an unrecognised LinkType value gives Unknown. The
                            // click handler then passes the target straight to Process.Start.
                            MyItem.enumLinkType = ItemLinkType.Unknown;
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_LINK_TYPE_MSG, true) == 0)
                            {
                                MyItem.enumLinkType = ItemLinkType.Message;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_LINK_TYPE_FILE, true) == 0)
                            {
                                MyItem.enumLinkType = ItemLinkType.File;
                            }
                            if (String.Compare(strValue, SUMMARY_DATA_ITEM_LINK_TYPE_URL, true) == 0)
                            {
                                MyItem.enumLinkType = ItemLinkType.URL;
                            }
                        }
                    }
                }// end foreach line

                // Saves the last item, which has no following '[' to trigger it. Here any counted
                // '[' (count > 0) whose item has no name is reported. Example: "[" then
                // "Status=Fail" only adds a skip message and no item.
                if (MyItem.strName.Length == 0)
                {
                    //Empty - it seems that it's the first row (these should occur in order)
                    if (iItemCount > 0)
                    {
                        m_strErrorMsg += "Skipping an item (name not specified)\r\n";
                    }
                }
                else
                {
                    //MyItem has values. Save this item.
                    MyItem.iID = iID;
                    m_listSummaryTableItems.Add(MyItem);
                }
            }
            catch (Exception e)
            {
                // The accumulated error text, including earlier skip messages, is shown at once,
                // because this method's return value is not checked by its caller.
                m_strErrorMsg += "Exception occurred while reading summary data:\r\n" + e.ToString() + "\r\n";
                MessageBox.Show(m_strErrorMsg);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Rebuilds the top table from m_listSummaryTableItems, one auto-sized row per item. Column
        /// 0 holds the status icon, column 1 the name, and column 2 either a link or a status
        /// caption. With no items, the old controls are removed and nothing else changes.
        /// Exceptions go to m_strErrorMsg and leave a partly built table.
        /// </summary>
        private void SetSummaryTable()
        {
            // Cleared before the empty checks, so an empty list still removes any controls added
            // earlier.
            tableLayoutPanel_Top.Controls.Clear();

            if (m_listSummaryTableItems == null)
            {
                return;
            }

            if (m_listSummaryTableItems.Count == 0)
            {
                return;
            }

            try
            {
                // The right padding keeps cell contents clear of the always-visible vertical
                // scroll bar. Horizontal scrolling is switched off, so wide text wraps or clips
                // instead.
                tableLayoutPanel_Top.Padding = new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);

                tableLayoutPanel_Top.BorderStyle = BorderStyle.FixedSingle;
                tableLayoutPanel_Top.AutoScroll = true;
                tableLayoutPanel_Top.VerticalScroll.Enabled = true;
                tableLayoutPanel_Top.VerticalScroll.Visible = true;
                tableLayoutPanel_Top.HorizontalScroll.Enabled = false;
                tableLayoutPanel_Top.HorizontalScroll.Visible = false;

                // Replaces the designer's column styles, which give column 2 a different width,
                // with the widths from the constants.
                tableLayoutPanel_Top.ColumnStyles.Clear();
                tableLayoutPanel_Top.ColumnCount = 3;
                //Should total TABLE_WIDTH
                ColumnStyle style1 = new ColumnStyle(System.Windows.Forms.SizeType.Absolute, SUMMARY_TABLE_COLUMN1_WIDTH);
                tableLayoutPanel_Top.ColumnStyles.Add(style1);
                ColumnStyle style2 = new ColumnStyle(System.Windows.Forms.SizeType.Absolute, SUMMARY_TABLE_COLUMN2_WIDTH);
                tableLayoutPanel_Top.ColumnStyles.Add(style2);
                ColumnStyle style3 = new ColumnStyle(System.Windows.Forms.SizeType.AutoSize);
                tableLayoutPanel_Top.ColumnStyles.Add(style3);

                // Rows are then added one by one in the loop, so the final row count is the item
                // count plus one trailing row.
                tableLayoutPanel_Top.RowStyles.Clear();
                tableLayoutPanel_Top.RowCount = 0;

                int iRow = 0;
                int iTabOrder = 4; //We're starting at 4; comes after Back/Next/Cancel buttons in Dlg_Template

                foreach (structSummaryTableItem MyItem in m_listSummaryTableItems)
                {
                    tableLayoutPanel_Top.RowCount++;
                    tableLayoutPanel_Top.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.AutoSize));

                    //Status Icon:
                    Bitmap imgIcon = Priveren.InstallUI.Properties.Resources.I_Failed_20;
                    if (MyItem.enumStatus == ItemStatus.Success)
                    {
                        imgIcon = Priveren.InstallUI.Properties.Resources.I_SuccessGreen_20;
                    }
                    if (MyItem.enumStatus == ItemStatus.Warning)
                    {
                        imgIcon = Priveren.InstallUI.Properties.Resources.I_CompletewErrors_20;
                    }
                    if (MyItem.enumStatus == ItemStatus.Error)
                    {
                        imgIcon = Priveren.InstallUI.Properties.Resources.I_CompletewErrors_20;
                    }
                    if (MyItem.enumStatus == ItemStatus.Fail)
                    {
                        imgIcon = Priveren.InstallUI.Properties.Resources.I_Failed_20;
                    }
                    if (MyItem.enumStatus == ItemStatus.Cancel)
                    {
                        imgIcon = Priveren.InstallUI.Properties.Resources.I_Failed_20;
                    }

                    PictureBox iconStatus = new PictureBox();
                    iconStatus.Name = "pictureBox_StatusIcon_" + iRow;
                    iconStatus.AutoSize = false;
                    iconStatus.Size = new System.Drawing.Size(20, 20);
                    // The 20x20 icon is drawn centred as the background image of a picture box
                    // that fills its 30-pixel cell.
                    iconStatus.Dock = System.Windows.Forms.DockStyle.Fill;
                    iconStatus.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                    iconStatus.TabIndex = 0;
                    iconStatus.TabStop = false;
                    iconStatus.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
                    iconStatus.BackgroundImage = imgIcon;
                    tableLayoutPanel_Top.Controls.Add(iconStatus, 0, iRow);

                    //Item Name:
                    Label labelItemName = new Label();
                    labelItemName.Name = "label_ItemName_" + iRow;
                    labelItemName.AutoSize = true;
                    labelItemName.Dock = DockStyle.Fill;
                    labelItemName.Size = new System.Drawing.Size(0, 0);
                    labelItemName.Margin = new Padding(0, 6, 5, 6);
                    labelItemName.Font = fontItemName;
                    labelItemName.Text = MyItem.strName;
                    labelItemName.TextAlign = ContentAlignment.MiddleLeft;
                    labelItemName.TabStop = false;
                    tableLayoutPanel_Top.Controls.Add(labelItemName, 1, iRow);

                    //Status/Link Label:
                    if (MyItem.strLinkCaption.Length > 0)
                    {
                        //Make link label:

                        //Store target/action on the LinkLabel.Link object via the LinkData parameter
                        structItemLinkTarget linkTarget;
                        linkTarget.enumLinkType = MyItem.enumLinkType;
                        linkTarget.strLinkTarget = MyItem.strLinkTarget;

                        LinkLabel linkLabelStatus = new LinkLabel();
                        // The control name encodes the link type and row. These names are used
                        // only for identification.
                        if (MyItem.enumLinkType == ItemLinkType.Message)
                        {
                            linkLabelStatus.Name = "linkLabel_MoreInfoLink_Message_" + iRow;
                        }
                        else if (MyItem.enumLinkType == ItemLinkType.File)
                        {
                            linkLabelStatus.Name = "linkLabel_MoreInfoLink_File_" + iRow;
                        }
                        else if (MyItem.enumLinkType == ItemLinkType.URL)
                        {
                            linkLabelStatus.Name = "linkLabel_MoreInfoLink_URL_" + iRow;
                        }
                        else
                        {
                            linkLabelStatus.Name = "linkLabel_MoreInfoLink_unknownType_" + iRow;
                        }
                        linkLabelStatus.Size = new System.Drawing.Size(0, 0);
                        linkLabelStatus.AutoSize = true;
                        linkLabelStatus.Margin = new Padding(0, 0, 2, 2);
                        linkLabelStatus.Dock = DockStyle.Fill;
                        linkLabelStatus.TabStop = true;
                        // Only link labels take tab stops, numbered upward from iTabOrder in row
                        // order. Example: links on rows 0 and 2 get TabIndex 4 and 5.
                        linkLabelStatus.TabIndex = iTabOrder++;
                        linkLabelStatus.Text = MyItem.strLinkCaption;
                        linkLabelStatus.TextAlign = ContentAlignment.MiddleLeft;
                        linkLabelStatus.Font = fontItemLink;
                        linkLabelStatus.LinkColor = Color.FromArgb(0, 123, 137);
                        // The link spans the whole caption, from 0 to its length, so a click
                        // anywhere on the text fires linkLabel_LinkClicked with linkTarget.
                        linkLabelStatus.Links.Add(0, MyItem.strLinkCaption.Length, linkTarget);
                        linkLabelStatus.LinkClicked += new LinkLabelLinkClickedEventHandler(linkLabel_LinkClicked);
                        tableLayoutPanel_Top.Controls.Add(linkLabelStatus, 2, iRow);
                    }
                    else if (MyItem.strStatus.Length > 0)
                    {
                        //We have status text to display:
                        Label labelItemStatus = new Label();
                        labelItemStatus.Name = "label_StatusCaption_" + iRow;
                        labelItemStatus.AutoSize = true;
                        labelItemStatus.Dock = DockStyle.Fill;
                        labelItemStatus.Size = new System.Drawing.Size(0, 0);
                        labelItemStatus.Margin = new Padding(0, 2, 0, 2);
                        labelItemStatus.TabStop = false;
                        labelItemStatus.Font = fontItemStatus;
                        labelItemStatus.TextAlign = ContentAlignment.MiddleLeft;
                        labelItemStatus.ForeColor = Color.Black;

                        labelItemStatus.Text = MyItem.strStatus;

                        tableLayoutPanel_Top.Controls.Add(labelItemStatus, 2, iRow);
                    }

                    iRow++;

                } //end foreach structSummaryTableItem

                // One extra auto-sized row holding a single-space label in column 0 leaves a small
                // blank row after the last item.
                tableLayoutPanel_Top.RowCount++;
                tableLayoutPanel_Top.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.AutoSize));

                Label productCell1 = new Label();
                productCell1.Name = "Row" + (iRow) + "_ProductName";
                productCell1.AutoSize = true;
                productCell1.Dock = DockStyle.Fill;
                productCell1.Size = new System.Drawing.Size(0, 0);
                productCell1.Font = new Font("Tahoma", 8, FontStyle.Regular, GraphicsUnit.Pixel);
                productCell1.Text = " ";
                productCell1.TextAlign = ContentAlignment.MiddleLeft;
                productCell1.TabStop = false; 
                tableLayoutPanel_Top.Controls.Add(productCell1, 0, iRow);

                iRow++;
            }
            catch (Exception e)
            {
                m_strErrorMsg += "Exception occurred while loading data into product list table:\r\n" + e.ToString() + "\r\n";
            }
        }
        /// <summary>
        /// Fills the one-column bottom table top to bottom: the heading, checkbox 1 and checkbox 2
        /// if they have captions, then the explanation link label if it has text. iRow advances
        /// only for controls actually added, so missing options leave no gaps. Exceptions are
        /// appended to m_strErrorMsg.
        /// </summary>
        private void SetBottomTable()
        {
            try
            {
                tableLayoutPanel_Bottom.Padding = new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);
                tableLayoutPanel_Bottom.BorderStyle = BorderStyle.FixedSingle;
                tableLayoutPanel_Bottom.AutoScroll = true;
                tableLayoutPanel_Bottom.VerticalScroll.Enabled = true;
                tableLayoutPanel_Bottom.VerticalScroll.Visible = true;
                tableLayoutPanel_Bottom.HorizontalScroll.Enabled = false;
                tableLayoutPanel_Bottom.HorizontalScroll.Visible = false;

                // The designer's fixed row heights are discarded before controls are placed by row
                // index.
                tableLayoutPanel_Bottom.RowStyles.Clear();
                tableLayoutPanel_Bottom.RowCount = 0;

                int iRow = 0;

                //Table Heading:
                Label labelHeading = new Label();
                labelHeading.Name = "label_BottomHeading";
                labelHeading.AutoSize = true;
                labelHeading.Dock = DockStyle.Fill;
                labelHeading.Size = new System.Drawing.Size(0, 0);
                labelHeading.Margin = new Padding(0, 2, 0, 2);
                labelHeading.Padding = new Padding(3, 3, 0, 0);
                labelHeading.TabStop = false;
                labelHeading.Font = fontHeading;
                labelHeading.TextAlign = ContentAlignment.TopLeft;
                labelHeading.ForeColor = Color.FromArgb(79, 80, 81);
                labelHeading.Text = m_strBottomHeading;
                tableLayoutPanel_Bottom.Controls.Add(labelHeading, 0, iRow++);

                // A checkbox appears only when its caption is non-empty, and its starting state is
                // copied from the matching proxy field.
                if (!String.IsNullOrEmpty(m_strCheckbox1Caption))
                {
                    IPCheckBox checkbox_Option1 = new IPCheckBox();
                    checkbox_Option1.Name = "checkbox_Option1";
                    checkbox_Option1.AutoSize = false;
                    checkbox_Option1.Dock = DockStyle.Fill;
                    checkbox_Option1.Size = new System.Drawing.Size(BOTTOM_TABLE_WIDTH, 20);
                    checkbox_Option1.Margin = new Padding(0, 2, 0, 2);
                    checkbox_Option1.Padding = new Padding(8, 0, 0, 0);
                    checkbox_Option1.TabStop = true;
                    checkbox_Option1.Font = fontItemStatus;
                    checkbox_Option1.ForeColor = Color.FromArgb(79, 80, 81);
                    checkbox_Option1.TextAlign = ContentAlignment.MiddleLeft;
                    checkbox_Option1.Text = m_strCheckbox1Caption;
                    if (m_bCheckbox1Proxy)
                    {
                        checkbox_Option1.Checked = true;
                    }
                    else
                    {
                        checkbox_Option1.Checked = false;
                    }
                    // The handler reads Checked after the click and mirrors it into
                    // m_bCheckbox1Proxy. This field is how the caller learns the user's choice.
                    checkbox_Option1.Click += delegate(object a, EventArgs b)
                        {
                            if (checkbox_Option1.Checked)
                            {
                                m_bCheckbox1Proxy = true;
                            }
                            else
                            {
                                m_bCheckbox1Proxy = false;
                            }
                        };
                    tableLayoutPanel_Bottom.Controls.Add(checkbox_Option1, 0, iRow++);
                }
                if (!String.IsNullOrEmpty(m_strCheckbox2Caption))
                {
                    IPCheckBox checkbox_Option2 = new IPCheckBox();
                    checkbox_Option2.Name = "checkbox_Option2";
                    checkbox_Option2.AutoSize = false;
                    checkbox_Option2.Dock = DockStyle.Fill;
                    checkbox_Option2.Size = new System.Drawing.Size(BOTTOM_TABLE_WIDTH, 20);
                    checkbox_Option2.Margin = new Padding(0, 2, 0, 2);
                    checkbox_Option2.Padding = new Padding(8, 0, 0, 0);
                    checkbox_Option2.TabStop = true;
                    checkbox_Option2.Font = fontItemStatus;
                    checkbox_Option2.ForeColor = Color.FromArgb(79, 80, 81);
                    checkbox_Option2.TextAlign = ContentAlignment.MiddleLeft;
                    checkbox_Option2.Text = m_strCheckbox2Caption;
                    if (m_bCheckbox2Proxy)
                    {
                        checkbox_Option2.Checked = true;
                    }
                    else
                    {
                        checkbox_Option2.Checked = false;
                    }
                    // Same mirroring for the second checkbox into m_bCheckbox2Proxy.
                    checkbox_Option2.Click += delegate(object a, EventArgs b)
                        {
                            if (checkbox_Option2.Checked)
                            {
                                m_bCheckbox2Proxy = true;
                            }
                            else
                            {
                                m_bCheckbox2Proxy = false;
                            }
                        };
                    tableLayoutPanel_Bottom.Controls.Add(checkbox_Option2, 0, iRow++);
                }
                // The explanation is a LinkLabel so that only part of its text can be made
                // clickable.
                if (!String.IsNullOrEmpty(m_strBottomExplanation))
                {
                    //Major label text must be a link:
                    LinkLabel labelFooting = new LinkLabel();
                    labelFooting.Name = "label_BottomFooting";
                    labelFooting.AutoSize = true;
                    labelFooting.Dock = DockStyle.Fill;
                    labelFooting.Size = new System.Drawing.Size(0, 0);
                    labelFooting.Margin = new Padding(0, 2, 0, 2);
                    labelFooting.Padding = new Padding(6, 3, 0, 3);
                    labelFooting.TabStop = false;
                    labelFooting.Font = fontItemStatus;
                    labelFooting.TextAlign = ContentAlignment.TopLeft;
                    labelFooting.ForeColor = Color.FromArgb(79, 80, 81);
                    labelFooting.Text = m_strBottomExplanation;
                    // The default link range is the whole text. It narrows to the link text if
                    // that text is found.
                    int iStart = 0;
                    int iLength = m_strBottomExplanation.Length;
                    labelFooting.Links.Clear();
                    // With empty link text, no link is added after Links.Clear, so the label shows
                    // no clickable part. Example: explanation "See our privacy policy for details"
                    // with link text "privacy policy" gives start 8 and length 14. If the link
                    // text is not found, the whole explanation becomes the link.
                    if (m_strBottomExplanationLinkText.Length > 0)
                    {
                        iStart = m_strBottomExplanation.IndexOf(m_strBottomExplanationLinkText);
                        if (iStart < 0)
                        {
                            iStart = 0;
                        }
                        else
                        {
                            iLength = m_strBottomExplanationLinkText.Length;
                        }
                        labelFooting.Links.Add(iStart, iLength, m_strBottomExplanationLinkURL);
                    }    
                    // The handler opens m_strBottomExplanationLinkURL directly and ignores the
                    // link data stored above.
                    labelFooting.LinkClicked += new LinkLabelLinkClickedEventHandler(linkLabel_BottomExplanation_LinkClicked);
                    tableLayoutPanel_Bottom.Controls.Add(labelFooting, 0, iRow++);
                }
            }
            catch (Exception e)
            {
                m_strErrorMsg += "Exception occurred while loading data into product list table:\r\n" + e.ToString() + "\r\n";
            }
        }

        /// <summary>
        /// Entry point after the caller has set the public fields. It runs the template setup
        /// first, then hides empty explanation labels, parses and builds the top table, and builds
        /// or hides the bottom panel. Always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iRet = 0;
            InitTemplateDialogInstance();

            linkLabel_Explanation.Text = m_strExplanation;
            // An empty explanation hides its label, so no blank block shows.
            if (m_strExplanation.Length == 0)
            {
                linkLabel_Explanation.Visible = false;

            }
            linkLabel_Explanation2.Text = m_strExplanation2;
            if (m_strExplanation2.Length == 0)
            {
                linkLabel_Explanation2.Visible = false;
            }

            // The return value is ignored. With no or bad data, SetSummaryTable finds an empty
            // list and leaves the table empty.
            ParseSummaryInfo();

            // Suspending layout while many controls are added lets the table lay out once, at
            // ResumeLayout.
            tableLayoutPanel_Top.SuspendLayout();
            SetSummaryTable();
            tableLayoutPanel_Top.ResumeLayout();

            // Without a heading, the whole bottom panel is hidden, including any checkboxes or
            // explanation the caller set.
            if (String.IsNullOrEmpty(m_strBottomHeading))
            {
                tableLayoutPanel_Bottom.Visible = false;
            }
            else
            {
                tableLayoutPanel_Bottom.SuspendLayout();
                SetBottomTable();
                tableLayoutPanel_Bottom.ResumeLayout();
            }

            PerformLayout();

            return iRet;
        }

        private void DlgFinish4_FormClosing(object sender, FormClosingEventArgs e)
        {
        }

        /// <summary>
        /// Handles clicks on the row links built in SetSummaryTable. It unboxes the
        /// structItemLinkTarget from LinkData and acts on its type. Message shows the text in a
        /// box. File opens the path only if it exists. Every other type, including Unknown, is
        /// passed to Process.Start, and failures there are silently ignored.
        /// </summary>
        private void linkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            LinkLabel.Link link = e.Link;
            // Marks the link as visited so it is drawn in the visited colour from now on.
            link.Visited = true;

            structItemLinkTarget linkTarget;
            linkTarget.enumLinkType = ItemLinkType.Unknown;
            linkTarget.strLinkTarget = "";
            try
            {
                // The cast throws if LinkData holds something other than this struct. The user
                // then gets the exception text and nothing is opened.
                linkTarget = (structItemLinkTarget)link.LinkData;
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to open the link:\r\n" + ex.ToString());
                return;
            }

            if (String.IsNullOrEmpty(linkTarget.strLinkTarget))
            {
                MessageBox.Show("An error occurred while attempting to open the link.");
                return;
            }

            if (linkTarget.enumLinkType == ItemLinkType.Message)
            {
                // The target is the message text itself. It may hold line breaks that came from
                // the escape marker.
                MessageBox.Show(linkTarget.strLinkTarget);
                return;
            }

            if (linkTarget.enumLinkType == ItemLinkType.File)
            {
                try
                {
                    if (!File.Exists(linkTarget.strLinkTarget))
                    {
                        MessageBox.Show("File '" + linkTarget.strLinkTarget + "' was not found.");
                    }
                    else
                    {
                        // Process.Start with a file path opens it with the program the shell
                        // associates with its type.
                        Process.Start(linkTarget.strLinkTarget);
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show("An error occurred while attempting to open the file: " + ex.ToString());
                    return;
                }
                return;
            }

            try
            {
                Process.Start(linkTarget.strLinkTarget);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Opens the bottom explanation's URL from the field. Any failure from Process.Start is
        /// reported to the user with the URL and the exception text.
        /// </summary>
        private void linkLabel_BottomExplanation_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            try
            {
                Process.Start(m_strBottomExplanationLinkURL);
            }
            catch (Exception ex)
            {
                MessageBox.Show("An error occurred while attempting to open '" + m_strBottomExplanationLinkURL + "':\r\n" + ex.ToString());
            }
        }
        /// <summary>
        /// Disposes the designer's component container along with the form. The fonts and run-time
        /// controls are not disposed here.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private IContainer components = null;
        private TableLayoutPanel tableLayoutPanel_Top;
        private Priveren.InstallUI.IPLabel linkLabel_Explanation2;
        private Priveren.InstallUI.IPLabel linkLabel_Explanation;
        private TableLayoutPanel tableLayoutPanel_Bottom;

        /// <summary>
        /// Designer layout: places the explanation labels above and below the two tables and sets
        /// default styles. SetSummaryTable and SetBottomTable replace those styles at run time.
        /// </summary>
        private void InitializeComponent()
        {
            this.tableLayoutPanel_Top = new System.Windows.Forms.TableLayoutPanel();
            this.linkLabel_Explanation2 = new Priveren.InstallUI.IPLabel();
            this.linkLabel_Explanation = new Priveren.InstallUI.IPLabel();
            this.tableLayoutPanel_Bottom = new System.Windows.Forms.TableLayoutPanel();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            // 
            // tableLayoutPanel_Top
            // 
            this.tableLayoutPanel_Top.AutoScroll = true;
            this.tableLayoutPanel_Top.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanel_Top.ColumnCount = 3;
            this.tableLayoutPanel_Top.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanel_Top.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 350F));
            this.tableLayoutPanel_Top.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_Top.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.tableLayoutPanel_Top.Location = new System.Drawing.Point(225, 164);
            this.tableLayoutPanel_Top.Name = "tableLayoutPanel_Top";
            this.tableLayoutPanel_Top.RowCount = 2;
            this.tableLayoutPanel_Top.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_Top.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
            this.tableLayoutPanel_Top.Size = new System.Drawing.Size(513, 84);
            this.tableLayoutPanel_Top.TabIndex = 30;
            // 
            // linkLabel_Explanation2
            // 
            this.linkLabel_Explanation2.CSSClass = "font12 colormain";
            this.linkLabel_Explanation2.Location = new System.Drawing.Point(225, 444);
            this.linkLabel_Explanation2.Name = "linkLabel_Explanation2";
            this.linkLabel_Explanation2.Size = new System.Drawing.Size(513, 45);
            this.linkLabel_Explanation2.TabIndex = 32;
            this.linkLabel_Explanation2.TabStop = true;
            this.linkLabel_Explanation2.Text = "Explanation2";
            // 
            // linkLabel_Explanation
            // 
            this.linkLabel_Explanation.CSSClass = "font12 colormain";
            this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 114);
            this.linkLabel_Explanation.Name = "linkLabel_Explanation";
            this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 40);
            this.linkLabel_Explanation.TabIndex = 34;
            this.linkLabel_Explanation.TabStop = true;
            this.linkLabel_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_Bottom
            // 
            this.tableLayoutPanel_Bottom.AutoScroll = true;
            this.tableLayoutPanel_Bottom.BackColor = System.Drawing.Color.Transparent;
            this.tableLayoutPanel_Bottom.ColumnCount = 1;
            this.tableLayoutPanel_Bottom.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel_Bottom.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.tableLayoutPanel_Bottom.Location = new System.Drawing.Point(225, 258);
            this.tableLayoutPanel_Bottom.Name = "tableLayoutPanel_Bottom";
            this.tableLayoutPanel_Bottom.RowCount = 4;
            this.tableLayoutPanel_Bottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanel_Bottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_Bottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_Bottom.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanel_Bottom.Size = new System.Drawing.Size(513, 176);
            this.tableLayoutPanel_Bottom.TabIndex = 35;
            // 
            // DlgFinish4
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.tableLayoutPanel_Bottom);
            this.Controls.Add(this.linkLabel_Explanation);
            this.Controls.Add(this.linkLabel_Explanation2);
            this.Controls.Add(this.tableLayoutPanel_Top);
            this.Name = "DlgFinish4";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgFinish4_FormClosing);
            this.Controls.SetChildIndex(this.tableLayoutPanel_Top, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.linkLabel_Explanation2, 0);
            this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_Bottom, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
