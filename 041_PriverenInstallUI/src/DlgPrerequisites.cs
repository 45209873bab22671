/*
 * Shows the results of a prerequisite check in a wizard-style dialog. Text in an INI-like format
 * held in m_strPrereqInfo is parsed into a list of items, plus settings for the column headings
 * and for which buttons are enabled. The items are then laid out as rows in a scrolling table,
 * each with an icon, a title and an optional status. InitDialogInstance runs the steps in order:
 * template setup, parsing, the overall icon and explanation, building the table, button state,
 * writing a temporary fallback HTML page, and selecting the first row. Clicking a row's cell loads
 * that item's Description, taken as a local file path, into the embedded browser; links inside
 * that page open externally. Failures are appended to m_strErrorMsg instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Diagnostics;
using System.Text.RegularExpressions;

namespace Priveren.InstallUI
{
    public partial class DlgPrerequisites : Dlg_Template
    {
        /// <summary>
        /// Keys recognised in the [init] section. They are compared case-insensitively against the
        /// text before the first '='.
        /// </summary>
        private const string PREREQ_DATA_INIT_SECTION_COLUMN1_HEADING = "Column1Heading";
        private const string PREREQ_DATA_INIT_SECTION_COLUMN2_HEADING = "Column2Heading";
        private const string PREREQ_DATA_INIT_SECTION_COLUMN3_HEADING = "Column3Heading";
        private const string PREREQ_DATA_INIT_SECTION_ENABLE_NEXT_BUTTON = "EnableNextButton";
        private const string PREREQ_DATA_INIT_SECTION_ENABLE_BACK_BUTTON = "EnableBackButton";
        private const string PREREQ_DATA_INIT_SECTION_ENABLE_RETRY_BUTTON = "EnableRevalidateButton";

        /// <summary>
        /// Keys recognised inside any other bracketed section, each of which describes one table
        /// row.
        /// </summary>
        private const string PREREQ_DATA_ITEM_PROPERTY_TITLE = "Title";
        private const string PREREQ_DATA_ITEM_PROPERTY_TYPE = "Type";
        private const string PREREQ_DATA_ITEM_PROPERTY_STATUS = "Status";
        private const string PREREQ_DATA_ITEM_PROPERTY_DETAILS = "Description";

        /// <summary>
        /// Accepted values for the Type key, matched case-insensitively. Any other value leaves the
        /// item Unknown, which makes the parser drop it.
        /// </summary>
        private const string PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_PASSED = "Success";
        private const string PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_INFO = "Info";
        private const string PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_WARNING = "Warning";
        private const string PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_ERROR = "Error";
        private const string PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_IIS = "IIS";

        /// <summary>
        /// Pixel widths for the table. The third column gets what is left after the first two and
        /// the scroll bar: 511 - 26 - 330 = 155, minus the scroll bar width.
        /// </summary>
        private const int PREREQ_TABLE_WIDTH = 511;
        private const int PREREQ_TABLE_COLUMN1_WIDTH = 26;
        private const int PREREQ_TABLE_COLUMN2_WIDTH = 330;

        /// <summary>
        /// Row kind parsed from the Type key. It picks both the row icon and the status text
        /// colour; Unknown marks an item as incomplete.
        /// </summary>
        private enum PrereqItemType
        {
            Unknown = 0,
            Error,
            Warning,
            Info,
            IIS,
            Success,
        }

        /// <summary>
        /// One parsed row. iID is 1-based in the order items were saved; the mouse-down handler
        /// uses it to match a cell's "RowN" name back to its Description.
        /// </summary>
        private struct structPrereqInfoItem
        {
            public int iID;
            public PrereqItemType Type;
            public string Title;
            public string Status;
            public string Description;
        }

        /// <summary>
        /// Selects the large icon beside the explanation. Success and Info share one image.
        /// </summary>
        public enum OverallStatus
        {
            Success = 0,
            Info,
            Warning,
            Error
        }

        // internal variables
        private bool bDisableNextButton;
        /// <summary>
        /// Set to true only by the parser, when the matching Enable* key has the value "False";
        /// nothing in this class sets them back to false.
        /// </summary>
        private bool bDisableBackButton;
        private bool bDisableRevalidateButton;
        /// <summary>
        /// Full path of the temporary fallback page written by InitDialogInstance and deleted when
        /// the form closes.
        /// </summary>
        private string strErrorPage;
        private string strColumn1Heading;
        private string strColumn2Heading;
        private string strColumn3Heading;
        /// <summary>
        /// Table row currently selected. When column headers are shown, rows start at 1 because row
        /// 0 holds the headings. The hover and leave handlers use it to leave the selected row's
        /// colour alone.
        /// </summary>
        private int iDisplayedRow;
        /// <summary>
        /// Items in display order, filled by ParsePrereqInfo and read by the table builder and the
        /// click handler.
        /// </summary>
        private List<structPrereqInfoItem> listPrereqItems;

        // public variables
        public bool m_bShowColumnHeaders;
        /// <summary>
        /// When false, the table has only icon and title columns, and no status labels are created.
        /// </summary>
        public bool m_bShowStatusColumn;
        public string m_strExplanation;
        public string m_strRevalidateButtonCaption;
        /// <summary>
        /// Input to the parser: lines separated by CR and/or LF, bracketed section headers, and
        /// key=value lines. It must be assigned before InitDialogInstance runs.
        /// </summary>
        public string m_strPrereqInfo;
        /// <summary>
        /// Read only by InitDialogInstance to pick the large status image; values outside the enum
        /// fall back to the failure image.
        /// </summary>
        public OverallStatus m_eOverallStatus;

        /// <summary>
        /// Sets defaults so that callers only need to assign the public fields they use. The empty
        /// strings matter because InitDialogInstance reads m_strRevalidateButtonCaption.Length
        /// without a null check.
        /// </summary>
        public DlgPrerequisites()
        {
            InitializeComponent();

            m_strErrorMsg = "";
            m_bShowColumnHeaders = false;
            m_bShowStatusColumn = false;

            bDisableNextButton = false;
            bDisableBackButton = false;
            bDisableRevalidateButton = false;
            strErrorPage = "";

            strColumn1Heading = "";
            strColumn2Heading = "";
            strColumn3Heading = "";

            m_strExplanation = "";
            m_strRevalidateButtonCaption = "";
            m_strPrereqInfo = "";
        }

        /// <summary>
        /// Reads the prerequisite text line by line and appends valid items to listItems. Returns
        /// false for null or empty input or on an exception, true otherwise. An item is committed
        /// only when the next section header appears or the input ends, and only if it has both a
        /// Title and a recognised Type. For example, with "[init]", "Column1Heading=Icon", "[a]",
        /// "Title=Disk", "Type=Error", "[b]", "Title=RAM", "Type=Foo", Disk is saved with iID 1
        /// when "[b]" is read, and RAM is reported as skipped after the loop.
        /// </summary>
        private bool ParsePrereqInfo(string strInputData, ref List<structPrereqInfoItem> listItems)
        {
            if (string.IsNullOrEmpty(strInputData))
            {
                return false;
            }

            try
            {
                char[] arrayDelimit = new char[2] { '\r', '\n' };
                // RemoveEmptyEntries drops the blank entries that a CRLF pair would otherwise
                // produce between CR and LF, and it also drops genuinely empty lines.
                string[] arrayLines = strInputData.Split(arrayDelimit, StringSplitOptions.RemoveEmptyEntries);

                // These two flags track the current section. Lines before the first header leave
                // both false and are ignored.
                bool bInInit = false;
                bool bInItemSection = false;

                string strTemp = "";
                string strTemp2 = "";
                int iTemp = -1;
                // Accumulator for the item being read. The same struct is reused across sections
                // and is cleared only after a successful save.
                structPrereqInfoItem structTempItem;
                structTempItem.iID = -1;
                structTempItem.Title = "";
                structTempItem.Type = PrereqItemType.Unknown;
                structTempItem.Status = "";
                structTempItem.Description = "";

                int iIDCounter = 0;
                int iSectionCounter = 0;
                foreach (string strLine in arrayLines)
                {
                    strTemp = "";
                    strTemp2 = "";

                    // Any line beginning with '[' starts a section; only "[init]", compared
                    // case-insensitively, is treated as the settings section.
                    if (strLine.StartsWith("["))
                    {
                        // start of a section

                        if (string.Compare(strLine, "[init]", true) == 0)
                        {
                            // start of init section
                            bInInit = true;
                            bInItemSection = false;
                        }
                        else
                        {
                            // start of item section
                            bInInit = false;
                            bInItemSection = true;
                            // Counts item headers. The first one has no earlier item to commit, so
                            // the skip message is written only from the second header on.
                            iSectionCounter++;

                            // append item to list
                            if ((structTempItem.Type == PrereqItemType.Unknown) || (structTempItem.Title.Length == 0))
                            {
                                if (iSectionCounter > 1)
                                {
                                    m_strErrorMsg += "Skipping item: '" + structTempItem.Title + "'" + "\r\n";
                                }
                            }
                            else
                            {
                                // save item and prepare to read data for another item
                                structTempItem.iID = iIDCounter + 1;
                                listItems.Add(structTempItem);
                                iIDCounter++;

                                structTempItem.Title = "";
                                structTempItem.Type = PrereqItemType.Unknown;
                                structTempItem.Status = "";
                                structTempItem.Description = "";
                            }
                        }
                    }
                    else
                    {
                        // within a section
                        iTemp = (int)strLine.IndexOf("=");
                        if (iTemp < 0)
                        {
                            // invalid line format
                            strTemp = strLine;
                            strTemp2 = "";
                        }
                        else if (iTemp == 0)
                        {
                            // no key, skip this line
                        }
                        else
                        {
                            // valid line format
                            strTemp = strLine.Substring(0, iTemp);
                            // A line ending in '=' keeps strTemp2 as the empty string reset at the
                            // top of the loop.
                            if (strLine.Length > (iTemp + 1))
                            {
                                strTemp2 = strLine.Substring(iTemp + 1);
                            }
                        }

                        // Keys appearing more than once simply overwrite each other, so the last
                        // occurrence wins.
                        if (bInInit)
                        {
                            //////////////////////////    read the init section   ///////////////////////////////
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_COLUMN1_HEADING, true) == 0)
                            {
                                strColumn1Heading = strTemp2;
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_COLUMN2_HEADING, true) == 0)
                            {
                                strColumn2Heading = strTemp2;
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_COLUMN3_HEADING, true) == 0)
                            {
                                strColumn3Heading = strTemp2;
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_ENABLE_NEXT_BUTTON, true) == 0)
                            {
                                // Only the value "False" has an effect; any other value, including
                                // an empty one, leaves the button in its default enabled state.
                                if (string.Compare(strTemp2, "False", true) == 0)
                                {
                                    bDisableNextButton = true;
                                }
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_ENABLE_BACK_BUTTON, true) == 0)
                            {
                                if (string.Compare(strTemp2, "False", true) == 0)
                                {
                                    bDisableBackButton = true;
                                }
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_INIT_SECTION_ENABLE_RETRY_BUTTON, true) == 0)
                            {
                                if (string.Compare(strTemp2, "False", true) == 0)
                                {
                                    bDisableRevalidateButton = true;
                                }
                            }
                        } // end of building init section info

                        if (bInItemSection)
                        {
                            //////////////////////////    read the item section   ///////////////////////////////
                            if (string.Compare(strTemp, PREREQ_DATA_ITEM_PROPERTY_TITLE, true) == 0)
                            {
                                structTempItem.Title = strTemp2;
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_ITEM_PROPERTY_TYPE, true) == 0)
                            {
                                // The type is reset before matching, so an unrecognised later Type
                                // line overrides an earlier valid one and the item will be
                                // skipped.
                                structTempItem.Type = PrereqItemType.Unknown;
                                if (string.Compare(strTemp2, PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_ERROR, true) == 0)
                                {
                                    structTempItem.Type = PrereqItemType.Error;
                                }
                                if (string.Compare(strTemp2, PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_WARNING, true) == 0)
                                {
                                    structTempItem.Type = PrereqItemType.Warning;
                                }
                                if (string.Compare(strTemp2, PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_INFO, true) == 0)
                                {
                                    structTempItem.Type = PrereqItemType.Info;
                                }
                                if (string.Compare(strTemp2, PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_PASSED, true) == 0)
                                {
                                    structTempItem.Type = PrereqItemType.Success;
                                }
                                if (string.Compare(strTemp2, PREREQ_DATA_ITEM_PROPERTY_VALUE_TYPE_IIS, true) == 0)
                                {
                                    structTempItem.Type = PrereqItemType.IIS;
                                }
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_ITEM_PROPERTY_STATUS, true) == 0)
                            {
                                structTempItem.Status = strTemp2;
                            }
                            if (string.Compare(strTemp, PREREQ_DATA_ITEM_PROPERTY_DETAILS, true) == 0)
                            {
                                structTempItem.Description = strTemp2;
                            }
                        } // end of building item section info
                    }
                } // end of foreach

                // Commits the final item, which has no following header to trigger a save. Here
                // the skip message needs only one item section, since that section's item is the
                // one being judged.
                if ((structTempItem.Type == PrereqItemType.Unknown) || (structTempItem.Title.Length == 0))
                {
                    if (iSectionCounter > 0)
                    {
                        m_strErrorMsg += "Skipping item: '" + structTempItem.Title + "'" + "\r\n";
                    }
                }
                else
                {
                    // save item
                    structTempItem.iID = iIDCounter + 1;
                    listItems.Add(structTempItem);
                }
            }
            catch (Exception e)
            {
                // Items added before the exception stay in listItems, so the table can still be
                // built from a partial list.
                m_strErrorMsg += "Exception occurred while reading prereq data:\r\n" + e.ToString() + "\r\n";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds the table rows from listPrereqItems. With no items, it only fills the heading
        /// labels and leaves the layout from InitializeComponent as it is. It is called between
        /// SuspendLayout and ResumeLayout, and InitDialogInstance afterwards checks whether the
        /// scroll bar space reserved here is needed.
        /// </summary>
        private void SetPrereqInfoTable()
        {
            if (listPrereqItems == null)
            {
                label_Column1Heading.Text = strColumn1Heading;
                label_Column2Heading.Text = strColumn2Heading;
                label_Column3Heading.Text = strColumn3Heading;
                return;
            }
            if (listPrereqItems.Count == 0)
            {
                label_Column1Heading.Text = strColumn1Heading;
                label_Column2Heading.Text = strColumn2Heading;
                label_Column3Heading.Text = strColumn3Heading;
                return;
            }

            try
            {
                // Right padding equal to the scroll bar width, together with a last column
                // narrowed by the same amount, keeps the rows from being overlapped when a
                // vertical scroll bar appears.
                int scrollBarWidth = SystemInformation.VerticalScrollBarWidth;

                // add a scroll bar when there is an overflow of rows
                tableLayoutPanel_PrereqItems.Padding = new System.Windows.Forms.Padding(0, 0, scrollBarWidth, 0);
                tableLayoutPanel_PrereqItems.AutoScroll = true;
                tableLayoutPanel_PrereqItems.VerticalScroll.Enabled = true;
                tableLayoutPanel_PrereqItems.VerticalScroll.Visible = true;
                tableLayoutPanel_PrereqItems.HorizontalScroll.Enabled = false;
                tableLayoutPanel_PrereqItems.HorizontalScroll.Visible = false;

                // add the columns to the table
                tableLayoutPanel_PrereqItems.ColumnStyles.Clear();
                if (m_bShowStatusColumn)
                {
                    tableLayoutPanel_PrereqItems.ColumnCount = 3;

                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN1_WIDTH));
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN2_WIDTH));
                    // With a 17-pixel scroll bar, the status column is 511 - 26 - 330 - 17 = 138
                    // pixels wide.
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_WIDTH - PREREQ_TABLE_COLUMN1_WIDTH - PREREQ_TABLE_COLUMN2_WIDTH - scrollBarWidth));
                }
                else
                {
                    tableLayoutPanel_PrereqItems.ColumnCount = 2;

                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN1_WIDTH));
                    // Without a status column, the title column absorbs the remainder: 511 - 26 -
                    // 17 = 468 pixels with a 17-pixel scroll bar.
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_WIDTH - PREREQ_TABLE_COLUMN1_WIDTH - scrollBarWidth));
                }

                // add the rows to the table
                tableLayoutPanel_PrereqItems.RowStyles.Clear();
                // The final RowCount is the item count, plus one for the header row when shown,
                // plus one for the trailing empty row added after the loop.
                tableLayoutPanel_PrereqItems.RowCount = listPrereqItems.Count;

                int iRowCounter = 0;

                // add the row headings
                if (m_bShowColumnHeaders)
                {
                    // Keeps the heading labels from InitializeComponent in row 0 and shifts every
                    // item down by one row.
                    tableLayoutPanel_PrereqItems.RowCount = tableLayoutPanel_PrereqItems.RowCount + 1;
                    tableLayoutPanel_PrereqItems.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20));

                    label_Column1Heading.Text = strColumn1Heading;
                    label_Column2Heading.Text = strColumn2Heading;
                    label_Column3Heading.Text = strColumn3Heading;

                    iRowCounter = 1;
                }
                else
                {
                    // Without headers, this removes the heading labels so that items can start at
                    // row 0.
                    tableLayoutPanel_PrereqItems.Controls.Clear();
                }

                // add the row items
                foreach (structPrereqInfoItem item in listPrereqItems)
                {
                    tableLayoutPanel_PrereqItems.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));

                    /////////////////////   Table Cell 1   /////////////////////
                    PictureBox p = new PictureBox();
                    p.Size = new Size(28, 28);
                    p.Margin = new Padding(0);
                    p.Dock = DockStyle.Fill;
                    if (item.Type == PrereqItemType.Error)
                    {
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_Error";
                        p.BackgroundImage = Properties.Resources.I_Failed_20;
                    }
                    else if (item.Type == PrereqItemType.Warning)
                    {
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_Warning";
                        p.BackgroundImage = Properties.Resources.I_Warning_20;
                    }
                    else if (item.Type == PrereqItemType.Info)
                    {
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_Info";
                        p.BackgroundImage = Properties.Resources.I_Info_20px;
                    }
                    else if (item.Type == PrereqItemType.Success)
                    {
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_Success";
                        p.BackgroundImage = Properties.Resources.I_SuccessGreen_20;
                    }
                    else if (item.Type == PrereqItemType.IIS)
                    {
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_IIS";
                        p.BackgroundImage = Properties.Resources.I_IIS_20;
                    }
                    else
                    {
                        // Unknown types cannot normally reach here because the parser drops them;
                        // any unmatched type still gets the failure icon.
                        p.Name = "Row" + (iRowCounter).ToString() + "_pictureBox_Error";
                        p.BackgroundImage = Properties.Resources.I_Failed_20;
                    }

                    p.BackgroundImageLayout = ImageLayout.Center;
                    p.Cursor = Cursors.Hand;
                    p.MouseDown += new MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                    p.MouseHover += new EventHandler(tableLayoutPanel_Items_Cell_MouseHover);
                    p.MouseLeave += new EventHandler(tableLayoutPanel_Items_Cell_MouseLeave);
                    tableLayoutPanel_PrereqItems.Controls.Add(p, 0, iRowCounter);

                    /////////////////////   Table Cell 2   /////////////////////
                    Label l1 = new Label();
                    l1.Name = "Row" + (iRowCounter).ToString() + "_label_Title";
                    l1.Size = new System.Drawing.Size(0, 0);
                    l1.AutoSize = true;
                    l1.Margin = new System.Windows.Forms.Padding(0);
                    l1.Dock = System.Windows.Forms.DockStyle.Fill;
                    l1.Text = item.Title;
                    l1.TextAlign = ContentAlignment.MiddleLeft;
                    l1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
                    l1.Cursor = Cursors.Hand;
                    l1.MouseDown += new MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                    l1.MouseHover += new EventHandler(tableLayoutPanel_Items_Cell_MouseHover);
                    l1.MouseLeave += new EventHandler(tableLayoutPanel_Items_Cell_MouseLeave);
                    tableLayoutPanel_PrereqItems.Controls.Add(l1, 1, iRowCounter);

                    if (m_bShowStatusColumn)
                    {
                        /////////////////////   Table Cell 3   /////////////////////
                        Label l2 = new Label();
                        l2.Name = "Row" + (iRowCounter).ToString() + "_label_Status";
                        l2.Size = new System.Drawing.Size(0, 0);
                        l2.AutoSize = true;
                        l2.Margin = new System.Windows.Forms.Padding(0);
                        l2.Dock = System.Windows.Forms.DockStyle.Fill;
                        l2.Text = item.Status;
                        l2.TextAlign = ContentAlignment.MiddleLeft;
                        // The status text uses the same 12-pixel Arial as the title, in bold. Its
                        // colour is chosen by type: red for Error, dark orange for Warning, black
                        // otherwise.
                        Font f = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
                        l2.Font = new Font(f, FontStyle.Bold);
                        if (item.Type == PrereqItemType.Error)
                        {
                            l2.ForeColor = System.Drawing.Color.Red;
                        }
                        else if (item.Type == PrereqItemType.Warning)
                        {
                            l2.ForeColor = System.Drawing.Color.DarkOrange;
                        }
                        else if (item.Type == PrereqItemType.Info)
                        {
                            l2.ForeColor = System.Drawing.Color.Black;
                        }
                        else
                        {
                            l2.ForeColor = System.Drawing.Color.Black;
                        }
                        l2.Cursor = Cursors.Hand;
                        l2.MouseDown += new MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                        l2.MouseHover += new EventHandler(tableLayoutPanel_Items_Cell_MouseHover);
                        tableLayoutPanel_PrereqItems.Controls.Add(l2, 2, iRowCounter);
                    }

                    iRowCounter += 1;
                }

                // add dummy row to ensure that the table rows are anchored to top
                tableLayoutPanel_PrereqItems.RowCount = tableLayoutPanel_PrereqItems.RowCount + 1;
                tableLayoutPanel_PrereqItems.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.AutoSize));

                Label lDummy = new Label();
                lDummy.Name = "Row" + (iRowCounter).ToString() + "_Empty";
                lDummy.AutoSize = true;
                lDummy.Dock = DockStyle.Fill;
                lDummy.Size = new System.Drawing.Size(0, 0);
                lDummy.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
                lDummy.Text = " ";
                lDummy.TextAlign = ContentAlignment.MiddleLeft;
                lDummy.TabStop = false;
                tableLayoutPanel_PrereqItems.Controls.Add(lDummy, 0, iRowCounter);

                iRowCounter += 1;
            }
            catch (Exception e)
            {
                m_strErrorMsg += "Exception occurred while loading data into status table:\r\n" + e.ToString() + "\r\n";
            }
        }

        /// <summary>
        /// Prepares the dialog from the public m_ fields, so those fields need to be set before
        /// this call. It always returns 0. Parse failures and file errors show up only in
        /// m_strErrorMsg and in what the table displays.
        /// </summary>
        public int InitDialogInstance()
        {
            int iRet = 0;

            // perform generic initialization for all template forms
            InitTemplateDialogInstance();

            // parse the prereq info
            listPrereqItems = new List<structPrereqInfoItem>();
            // The parse result is ignored; an empty or invalid input simply leaves the list empty.
            ParsePrereqInfo(m_strPrereqInfo, ref listPrereqItems);

            // init the various pieces of the user interface

            if (m_eOverallStatus == OverallStatus.Success)
            {
                pictureBox_OverallStatus.BackgroundImage = Properties.Resources.I_Success_48;
            }
            else if (m_eOverallStatus == OverallStatus.Info)
            {
                pictureBox_OverallStatus.BackgroundImage = Properties.Resources.I_Success_48;
            }
            else if (m_eOverallStatus == OverallStatus.Warning)
            {
                // Warning uses the 48-pixel info image, not a warning image.
                pictureBox_OverallStatus.BackgroundImage = Properties.Resources.I_Info_48px;
            }
            else if (m_eOverallStatus == OverallStatus.Error)
            {
                pictureBox_OverallStatus.BackgroundImage = Properties.Resources.I_Failed_48;
            }
            else
            {
                pictureBox_OverallStatus.BackgroundImage = Properties.Resources.I_Failed_48;
            }

            label_Explanation.Text = m_strExplanation;

            // An empty caption keeps the button text set in InitializeComponent.
            if (m_strRevalidateButtonCaption.Length > 0)
            {
                button_Revalidate.Text = m_strRevalidateButtonCaption;
            }

            // set up tableLayoutPanel_PrereqItems:
            tableLayoutPanel_PrereqItems.SuspendLayout();
            SetPrereqInfoTable();
            tableLayoutPanel_PrereqItems.ResumeLayout();

            // reset the columns if the scrollbar is not visible (prevent second horizontal scrollbar)
            if (!tableLayoutPanel_PrereqItems.VerticalScroll.Visible)
            {
                tableLayoutPanel_PrereqItems.SuspendLayout();

                tableLayoutPanel_PrereqItems.Padding = new System.Windows.Forms.Padding(0, 0, 0, 0);

                tableLayoutPanel_PrereqItems.ColumnStyles.Clear();
                if (m_bShowStatusColumn)
                {
                    tableLayoutPanel_PrereqItems.ColumnCount = 3;

                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN1_WIDTH));
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN2_WIDTH));
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
                }
                else
                {
                    tableLayoutPanel_PrereqItems.ColumnCount = 2;

                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, PREREQ_TABLE_COLUMN1_WIDTH));
                    tableLayoutPanel_PrereqItems.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize));
                }
                tableLayoutPanel_PrereqItems.ResumeLayout();
            }
            if (bDisableNextButton)
            {
                button_Next.Enabled = false;
                // The disabled Next button also gets a lighter fixed colour, so it looks inactive.
                button_Next.BackColor = Color.FromArgb(144, 192, 199);
            }
            if (bDisableBackButton)
            {
                button_Back.Enabled = false;
            }
            if (bDisableRevalidateButton)
            {
                button_Revalidate.Enabled = false;
            }

            // init the detail section
            try
            {
                // The same file name in the temp directory is overwritten each time (append is
                // false). It is shown whenever an item's Description is not an existing file.
                strErrorPage = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tempErrorPage.html");
                StreamWriter sw = new StreamWriter(strErrorPage, false, Encoding.UTF8);
                sw.WriteLine("<HTML><HEAD></HEAD><BODY><P>Details not available</P></BODY></HTML>");
                sw.Close();
            }
            catch (Exception e)
            {
                m_strErrorMsg += "Exception occurred while creating error page:\r\n" + e.ToString() + "\r\n";
            }

            // handle the first clicked item
            int iRowCounter = 0;
            if (m_bShowColumnHeaders)
            {
                iRowCounter = 1;
            }

            foreach (System.Windows.Forms.Control c in tableLayoutPanel_PrereqItems.Controls)
            {
                if (tableLayoutPanel_PrereqItems.GetRow(c) == iRowCounter)
                {
                    c.BackColor = System.Drawing.Color.FromArgb(224, 242, 245);
                }
            }

            iDisplayedRow = iRowCounter;

            // The browser starts with the first item's details only when there is at least one
            // item; an empty list leaves it blank.
            if (listPrereqItems.Count > 0)
            {
                // File.Exists is checked first so that a missing path falls back to the error page
                // instead of a navigation failure.
                if (!string.IsNullOrEmpty(listPrereqItems[0].Description) && System.IO.File.Exists(listPrereqItems[0].Description))
                {
                    Uri u = new Uri(listPrereqItems[0].Description);
                    webBrowser_DetailInfo.Navigate(u);
                }
                else if (!string.IsNullOrEmpty(strErrorPage) && System.IO.File.Exists(strErrorPage))
                {
                    Uri u = new Uri(strErrorPage);
                    webBrowser_DetailInfo.Navigate(u);
                }
            }

            return iRet;
        }

        /// <summary>
        /// Removes the temporary fallback page only when the close is not cancelled, so a cancelled
        /// close still has the page available for later clicks.
        /// </summary>
        private void DlgPrerequisites_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (!e.Cancel)
            {
                // clean up
                try
                {
                    if (System.IO.File.Exists(strErrorPage))
                    {
                        System.IO.File.Delete(strErrorPage);
                    }
                }
                catch (Exception ex)
                {
                    m_strErrorMsg += "Exception occurred while deleting error page:\r\n" + ex.ToString() + "\r\n";
                }
            }
        }
        
        private void DlgPrerequisites_Shown(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// The Retry DialogResult given to this button in InitializeComponent is what closes a
        /// modal dialog with Retry. This handler only clears the template's m_bConfirmDlgClosing
        /// flag before that happens.
        /// </summary>
        private void button_Revalidate_Click(object sender, EventArgs e)
        {
            // cancel any close and set dialog result
            m_bConfirmDlgClosing = false;
        }

        /// <summary>
        /// Shared click handler for every cell. It clears the old highlight, highlights every
        /// control in the clicked row, records that row in iDisplayedRow, and loads the matching
        /// item's Description file, or else the fallback page, into the browser.
        /// </summary>
        private void tableLayoutPanel_Items_Cell_MouseDown(object sender, MouseEventArgs e)
        {
            if (!(sender is System.Windows.Forms.Control))
            {
                return;
            }

            tableLayoutPanel_PrereqItems.SuspendLayout();

            try
            {
                Control c = (Control)sender;
                int iHeaderRowCounter = 0;
                if (m_bShowColumnHeaders)
                {
                    iHeaderRowCounter = 1;
                }

                // revert color of the previously clicked row
                foreach (Control ctl in tableLayoutPanel_PrereqItems.Controls)
                {
                    // Resets every row except the header row 0 when headers are shown; row 0 is
                    // compared against iHeaderRowCounter to keep the headings unchanged.
                    if (tableLayoutPanel_PrereqItems.GetRow(ctl) >= iHeaderRowCounter)
                    {
                        ctl.BackColor = System.Drawing.Color.White;
                    }
                }

                // update the color of the current row
                int iRow = tableLayoutPanel_PrereqItems.GetRow(c);
                foreach (Control ctl in tableLayoutPanel_PrereqItems.Controls)
                {
                    if (tableLayoutPanel_PrereqItems.GetRow(ctl) == iRow)
                    {
                        ctl.BackColor = System.Drawing.Color.FromArgb(224, 242, 245);
                    }
                }

                iDisplayedRow = iRow;

                // retrieve the associated link
                string strLink = "";
                // The text before the first '_' in the control's Name is "RowN", set when the
                // table was built.
                string[] arrayName = c.Name.Split('_');
                foreach (structPrereqInfoItem item in listPrereqItems)
                {
                    // iID is 1-based, and table rows match it when headers take row 0. Without
                    // headers the rows start at 0, so one is subtracted. For example, the second
                    // item (iID 2) is in "Row2" with headers and in "Row1" without.
                    int iAdjustedIDCounter = item.iID;
                    if (!m_bShowColumnHeaders)
                    {
                        iAdjustedIDCounter -= 1;
                    }

                    if (string.Compare(arrayName[0], "Row" + iAdjustedIDCounter.ToString(), true) == 0)
                    {
                        strLink = item.Description;
                    }
                }

                // display the file
                if (!string.IsNullOrEmpty(strLink) && System.IO.File.Exists(strLink))
                {
                    Uri u = new Uri(strLink);
                    webBrowser_DetailInfo.Navigate(u);
                }
                else if (!string.IsNullOrEmpty(strErrorPage) && System.IO.File.Exists(strErrorPage))
                {
                    Uri u = new Uri(strErrorPage);
                    webBrowser_DetailInfo.Navigate(u);
                }
            }
            catch (Exception ex)
            {
                // Only a fixed message is recorded; the exception's own text is not kept.
                ex.ToString();
                m_strErrorMsg += "Exception occurred while handling mouse down event.\r\n";
            }

            tableLayoutPanel_PrereqItems.ResumeLayout();
        }

        /// <summary>
        /// Shades a row light grey on hover unless it is the selected row, so the selection colour
        /// is never overwritten by hover.
        /// </summary>
        private void tableLayoutPanel_Items_Cell_MouseHover(object sender, EventArgs e)
        {
            if (!(sender is System.Windows.Forms.Control))
            {
                return;
            }
            tableLayoutPanel_PrereqItems.SuspendLayout();

            try
            {
                Control c = (Control)sender;
                int iRow = tableLayoutPanel_PrereqItems.GetRow(c);

                if (iRow != iDisplayedRow)
                {
                    foreach (Control ctl in tableLayoutPanel_PrereqItems.Controls)
                    {
                        if (tableLayoutPanel_PrereqItems.GetRow(ctl) == iRow)
                        {
                            ctl.BackColor = Color.FromArgb(247, 248, 249);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
                m_strErrorMsg += "Exception occurred while handling mouse down event.\r\n";
            }

            tableLayoutPanel_PrereqItems.ResumeLayout();
        }

        /// <summary>
        /// Restores white when the pointer leaves a non-selected row, undoing the hover shade.
        /// </summary>
        private void tableLayoutPanel_Items_Cell_MouseLeave(object sender, EventArgs e)
        {
            if (!(sender is System.Windows.Forms.Control))
            {
                return;
            }

            tableLayoutPanel_PrereqItems.SuspendLayout();

            try
            {
                Control c = (Control)sender;
                int iRow = tableLayoutPanel_PrereqItems.GetRow(c);

                if (iRow != iDisplayedRow)
                {
                    foreach (Control ctl in tableLayoutPanel_PrereqItems.Controls)
                    {
                        if (tableLayoutPanel_PrereqItems.GetRow(ctl) == iRow)
                        {
                            ctl.BackColor = Color.White;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ex.ToString();
                m_strErrorMsg += "Exception occurred while handling mouse down event.\r\n";
            }

            tableLayoutPanel_PrereqItems.ResumeLayout();
        }

        /// <summary>
        /// Switches the sender to a blue, underlined 12-pixel Arial.
        /// </summary>
        private void label_TableCell_MouseEnter(object sender, EventArgs e)
        {
            if (!(sender is System.Windows.Forms.Control))
            {
                return;
            }

            Control p = (Control)sender;

            p.SuspendLayout();
            p.ForeColor = Color.Blue;
            p.Font = new Font("Arial", 12F, FontStyle.Underline, GraphicsUnit.Pixel, ((byte)(0)));
            p.ResumeLayout(true);
        }

        /// <summary>
        /// Only the background is reset here; the colour and font set on entry are left unchanged.
        /// </summary>
        private void label_TableCell_MouseLeave(object sender, EventArgs e)
        {
            if (!(sender is System.Windows.Forms.Control))
            {
                return;
            }

            Control p = (Control)sender;
            
            p.SuspendLayout();
            p.BackColor = Color.White;
            p.ResumeLayout(true);
        }

        /// <summary>
        /// Focusing the panel when the pointer enters lets mouse-wheel input, which goes to the
        /// focused control, scroll the table.
        /// </summary>
        private void tableLayoutPanel_PrereqItems_MouseEnter(object sender, EventArgs e)
        {
            tableLayoutPanel_PrereqItems.Focus();
        }

        /// <summary>
        /// Runs after each page finishes loading and hooks MouseUp on every anchor element, so link
        /// clicks can be handed to the system instead of staying inside the embedded browser.
        /// </summary>
        private void webBrowserDetailInfo_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // loop through the HTML document, and find all elements with the tag "A"
            foreach (HtmlElement element in (sender as WebBrowser).Document.All)
            {
                if ((element.TagName.ToUpper() == "A"))
                {
                    element.MouseUp += new HtmlElementEventHandler(webBrowserDetailInfo_linkMouseUp);
                }
            }
        }

        private void webBrowserDetailInfo_linkMouseUp(object sender, HtmlElementEventArgs e)
        {
            // retrieve the HREF value from the HTML hyperlink tag
            Regex regex = new Regex("href=\\\"(.+?)\\\"");
            string strURL = regex.Match((sender as HtmlElement).OuterHtml).Groups[1].Value;

            // open the page in a new window
            if (!string.IsNullOrEmpty(strURL))
            {
                try
                {
                    // Process.Start with a URL or path hands it to the shell's default handler, so
                    // the link opens in a separate application window.
                    System.Diagnostics.Process.Start(strURL);
                }
                catch(Exception ex)
                {
                    System.Windows.Forms.MessageBox.Show("An error occurred while attempting to open '" + strURL + "':\r\n" + ex.ToString());
                }
            }
        }
    }
}
