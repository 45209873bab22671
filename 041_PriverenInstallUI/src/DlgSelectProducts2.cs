/*
 * Shows a product selection step of an installer and reports which products the user ticked. The
 * caller fills the public m_str and m_b fields and then calls InitDialogInstance, which parses
 * m_strProductsInfo into product records and builds one table row per product. Each row has a
 * checkbox, a title, an install mode and a description with a "More Info" link. The checkbox names
 * carry the product IDs and the row number, so the click handler and the closing handler find
 * their data by name. On closing, the IDs of the ticked boxes are joined into
 * m_strSelectedProducts in the same "|id|" form that preselects them. F5 or the Refresh button
 * closes the dialog with Retry.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Security;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    #region Class DlgSelectProducts
    public class DlgSelectProducts2 : Dlg_Template
    {
        //--------------------------------------------------------------
        //  Settings
        //--------------------------------------------------------------
        const string PRODUCT_PROPERTY_ID = "ID";
        /// <summary>
        /// Key names that ParseProductInfo matches against the text before the first '=' of each
        /// line. The match ignores case, but leading or trailing spaces are not trimmed, so "
        /// Title=x" does not match.
        /// </summary>
        const string PRODUCT_PROPERTY_CHECK_VISIBLE = "CheckboxVisible";
        const string PRODUCT_PROPERTY_CHECK_ENABLED = "CheckboxEnabled";
        const string PRODUCT_PROPERTY_TITLE = "Title";
        const string PRODUCT_PROPERTY_ICON_FILE = "IconFile";
        const string PRODUCT_PROPERTY_VERSION = "Version";
        const string PRODUCT_PROPERTY_DOWNLOAD_SIZE = "DownloadSize";
        const string PRODUCT_PROPERTY_SIZE_ON_DISK = "SizeOnDisk";
        const string PRODUCT_PROPERTY_INSTALL_MODE = "InstallMode";
        const string PRODUCT_PROPERTY_DESCRIPTION = "Description";
        const string PRODUCT_PROPERTY_RELEASE_NOTES_URL = "ReleaseNotesURL";
        /// <summary>
        /// ParseProductInfo turns this token in any value into "\r\n". For titles,
        /// SetProductListTable then turns that "\r\n" into an RTF "\line", so a multi-line title
        /// stays multi-line in the title box.
        /// </summary>
        const string PRODUCT_PROPERTY_VAL_NEWLINE_ESCAPE = "@@Pp~~pP@@";  // newlines in values are escaped as this
        /// <summary>
        /// Width in pixels of the checkbox column of the product list.
        /// </summary>
        const int PRODUCTS_TABLE_COLUMN1_WIDTH = 40;
        /// <summary>
        /// Total width of the info column before the vertical scroll bar is subtracted. With a 17
        /// px scroll bar the column is 473 - 17 = 456 px, and 40 + 456 + 17 padding = 513, the
        /// designer width of the table.
        /// </summary>
        const int PRODUCTS_TABLE_COLUMN2_WIDTH = 473;
        //--------------------------------------------------------------
        //  Members
        //--------------------------------------------------------------
        struct structProductInfoItem
        {
            /// <summary>
            /// One record per bracketed section of m_strProductsInfo. A record is kept only when
            /// both strID and strTitle are non-empty, and strID later becomes the last '_' part of
            /// its checkbox name.
            /// </summary>
            public string strID;                // 0
            /// <summary>
            /// Defaults to true. Only the value "False" (any case) hides the checkbox.
            /// </summary>
            public bool bCheckboxVisible;       // 1
            /// <summary>
            /// Defaults to false. Only the value "True" (any case) enables the checkbox, so a
            /// product can be shown but locked.
            /// </summary>
            public bool bCheckboxEnabled;       // 2
            public string strTitle;             // 3
            public string strIconFile;          // 4
            public string strVersion;           // 5
            public string strDownloadSize;      // 6
            public string strSizeOnDisk;        // 7
            public string strInstallMode;       // 8
            public string strDescription;       // 9
            public string strReleaseNotesURL;   // 10
        }

        /// <summary>
        /// Filled by ParseProductInfo and read by SetProductListTable. ParseProductInfo appends to
        /// it and does not clear it first.
        /// </summary>
        List<structProductInfoItem> m_listProducts;
        /// <summary>
        /// Sizes are in pixels rather than points, so the 12 is the real glyph height on any DPI
        /// setting. MeasureTextHeight uses this font to work out title line counts.
        /// </summary>
        Font fontProductTitle = new Font("Arial", 12, FontStyle.Regular,
            System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
        Font fontInstallMode = new Font("Arial", 12, FontStyle.Bold,
            System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
        Font fontProductDescription = new Font("Arial", 12, FontStyle.Regular,
            System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
        /// <summary>
        /// Used both as the visible link text and as the string searched for to place the link
        /// range inside the description label.
        /// </summary>
        string strRelNotesLinkCaption = "More Info";

        /// <summary>
        /// Defaults to true in the constructor, so the Refresh button shows only if the caller sets
        /// this to false before InitDialogInstance.
        /// </summary>
        public bool m_bHideRefreshButton;
        public string m_strExplanation;
        /// <summary>
        /// Input text: one "key=value" per line, with a line starting with "[" separating products.
        /// </summary>
        public string m_strProductsInfo;
        /// <summary>
        /// Both input and output. On entry, an ID wrapped in pipes such as "|A|" preselects that
        /// product. On closing, it is rebuilt as "|A|B|" from the ticked boxes, or as "" when none
        /// are ticked.
        /// </summary>
        public string m_strSelectedProducts;
        public string m_strMarketingText;

        // Wrapper class for the RichTextBox intended to make it look like a ReadOnly
        // text box.  Clicking on the text in a ReadOnly RichTextBox highlights the
        // text as if it were a normal text box.  Clicking on the text in a 
        // ViewOnlyRichTextBox will not highlight the text.
        private class ViewOnlyRichTextBox : RichTextBox
        {
            #region Constants used for properly handling Windows Messages
            private const int WM_SETFOCUS = 0x0007;
            private const int WM_KILLFOCUS = 0x0008;
            
            #endregion

            protected override void WndProc(ref Message m)
            {
                // Normally, if these two messages are not eaten, the RichTextBox will
                // look like a ReadOnly text box.  When the user clicks on the text in a
                // ReadOnly RichTextBox, the text is highlighted as if it were in a
                // normal text box.  The following two lines work to not highlight the text.
                if (m.Msg == WM_SETFOCUS)
                    m.Msg = WM_KILLFOCUS;

                // All other messages, and the rewritten focus message, go to the normal
                // RichTextBox handling unchanged.
                base.WndProc(ref m);
            }
        }

        //--------------------------------------------------------------
        //  Object overrides
        //--------------------------------------------------------------
        public DlgSelectProducts2()
        {
            // Required for Windows Form Designer support.
            InitializeComponent();
            // Every string field starts empty rather than null, so the later IndexOf, Length and
            // Text uses work even if the caller sets nothing.
            m_listProducts = new List<structProductInfoItem>();
            m_bHideRefreshButton = true;
            m_strExplanation = "";
            m_strProductsInfo = "";
            m_strSelectedProducts = "";
            m_strMarketingText = "";
        }

        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
        }


        /// <summary>
        /// Splits m_strProductsInfo into lines and walks them once, collecting keys into one
        /// working record. Each "[" line and the end of input commit that record to m_listProducts.
        /// Returns false when the input is empty or parsing throws, and true otherwise.
        /// </summary>
        bool ParseProductInfo()
		{
			int iFindPos = 0;       // used for detecting format indicators

			string strVariable = "";
			string strValue = "";

            #region Parse out products info string

            // Nothing to parse: the list stays as it is, and SetProductListTable then shows the
            // "not available" label.
            if (String.IsNullOrEmpty(m_strProductsInfo))
            {
                return false;
            }

            try
            {
                
                // Splitting on both characters with RemoveEmptyEntries handles CRLF, LF and CR
                // endings alike and drops blank lines. For example, "[a]\r\n\r\nID=x" yields "[a]"
                // and "ID=x".
                char[] cLineDelimiters = { '\r', '\n' };
                string[] strGroups = m_strProductsInfo.Split(cLineDelimiters,
                    StringSplitOptions.RemoveEmptyEntries);
                int iListIndex = 0;
                structProductInfoItem structItem;
                // The working record starts with a visible, disabled checkbox and empty strings.
                // The same defaults are restored after every commit.
                structItem.strID = "";
                structItem.bCheckboxVisible = true;
                structItem.bCheckboxEnabled = false;
                structItem.strTitle = "";
                structItem.strIconFile = "";
                structItem.strVersion = "";
                structItem.strDownloadSize = "";
                structItem.strSizeOnDisk = "";
                structItem.strInstallMode = "";
                structItem.strDescription = "";
                structItem.strReleaseNotesURL = "";

                foreach (string strCurrLine in strGroups)
                {
                    // Reset per line so that a line matching no key cannot reuse the previous
                    // line's key or value.
                    strVariable = "";
                    strValue = "";

                    // Check for a section start.
                    if (strCurrLine.StartsWith("["))
                    {
                        iListIndex++;
                        // Commits only when both ID and Title are set. The fields are reset only
                        // after a commit, so a section lacking either keeps its values as the
                        // starting values of the next section.
                        if (structItem.strID.Length > 0 && structItem.strTitle.Length > 0)
                        {
                            m_listProducts.Add(structItem);
                            iListIndex++;
                            structItem.strID = "";
                            structItem.bCheckboxVisible = true;
                            structItem.bCheckboxEnabled = false;
                            structItem.strTitle = "";
                            structItem.strIconFile = "";
                            structItem.strVersion = "";
                            structItem.strDownloadSize = "";
                            structItem.strSizeOnDisk = "";
                            structItem.strInstallMode = "";
                            structItem.strDescription = "";
                            structItem.strReleaseNotesURL = "";
                        }
                    }
                    else
                    {

                        // Check for a missing or starting equal sign.
                        iFindPos = strCurrLine.IndexOf("=");
                        // A line with no '=' becomes a key with an empty value. For example,
                        // "Title" alone sets the title to "", and "CheckboxVisible" alone leaves
                        // the box visible.
                        if (iFindPos < 0)
                        {
                            strVariable = strCurrLine;
                            strValue = "";
                        }
                        else if (iFindPos > 0)
                        {
                            strVariable = strCurrLine.Substring(0, iFindPos);
                            // Handles "Key=" with nothing after it: the value stays "" instead of
                            // calling Substring past the end. Only the first '=' splits, so a
                            // value may itself contain '='.
                            if (strCurrLine.Length > iFindPos + 1)
                            {
                                strValue = strCurrLine.Substring(iFindPos + 1);
                            }
                            strValue = strValue.Replace(PRODUCT_PROPERTY_VAL_NEWLINE_ESCAPE,
                                "\r\n");
                        }

                        // The checks are independent ifs, not else-ifs, but the keys are distinct,
                        // so at most one matches. A later line with the same key overwrites the
                        // earlier value within a section.
                        if (String.Compare(strVariable, PRODUCT_PROPERTY_ID, true) == 0)
                        {
                            structItem.strID = strValue;
                        }
                        if (String.Compare(strVariable,
                                PRODUCT_PROPERTY_CHECK_VISIBLE, true) == 0)
                        {
                            if (String.Compare(strValue, "False", true) == 0)
                            {
                                structItem.bCheckboxVisible = false;
                            }
                            else
                            {
                                structItem.bCheckboxVisible = true;
                            }
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_CHECK_ENABLED, true) == 0)
                        {
                            if (String.Compare(strValue, "True", true) == 0)
                            {
                                structItem.bCheckboxEnabled = true;
                            }
                            else
                            {
                                structItem.bCheckboxEnabled = false;
                            }
                        }
                        if (String.Compare(strVariable, PRODUCT_PROPERTY_TITLE, true) == 0)
                        {
                            structItem.strTitle = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_ICON_FILE, true) == 0)
                        {
                            structItem.strIconFile = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_VERSION, true) == 0)
                        {
                            structItem.strVersion = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_DOWNLOAD_SIZE, true) == 0)
                        {
                            structItem.strDownloadSize = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_SIZE_ON_DISK, true) == 0)
                        {
                            structItem.strSizeOnDisk = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_INSTALL_MODE, true) == 0)
                        {
                            structItem.strInstallMode = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_DESCRIPTION, true) == 0)
                        {
                            structItem.strDescription = strValue;
                        }
                        if (String.Compare(strVariable,
                            PRODUCT_PROPERTY_RELEASE_NOTES_URL, true) == 0)
                        {
                            structItem.strReleaseNotesURL = strValue;
                        }
                    }
                }

                // The last section has no following "[" line, so it is committed here under the
                // same ID and Title rule.
                if (structItem.strID.Length > 0 && structItem.strTitle.Length > 0)
                {
                    m_listProducts.Add(structItem);
                    iListIndex++;
                }
            }
            catch (Exception eParse)
            {
                // m_strErrorMsg accumulates across the dialog, so the message box shows any
                // earlier errors as well as this one.
                m_strErrorMsg +=
                    "Exception occurred while reading product info data:\r\n" +
                    eParse.ToString() + "\r\n";
                MessageBox.Show(m_strErrorMsg);
                return false;
            }

            #endregion   // end of section to parse out product info

            return true;

        }   // end of ParseProductInfo


        //--------------------------------------------------------------
        //  UI Element functions
        //--------------------------------------------------------------
        
        bool MeasureTextHeight(string strText, Font fFont, int iMaxWidth,
            out int iOneLineHeight, out int iTotalHeight, out int iNumLines)
        {

            // The outputs are set before the try so they have defined values when measuring fails.
            // In that case the line count stays 1.
            iOneLineHeight = 0;
            iTotalHeight = 0;
            iNumLines = 1;
            try
            {
                // LineLimit makes the measurement count only whole lines that fit. Wrapping is
                // forced by passing iMaxWidth as the layout width.
                StringFormat sfStringFormat = new StringFormat(
                    StringFormatFlags.LineLimit);
                // A 1x1 bitmap exists only to give a Graphics object for measuring; nothing is
                // drawn on it.
                Bitmap btmapTemp = new System.Drawing.Bitmap(1, 1);
                Graphics graphic = Graphics.FromImage(btmapTemp);
                iTotalHeight = (int)graphic.MeasureString(strText, fFont,
                    iMaxWidth, sfStringFormat).Height;
                iOneLineHeight = (int)graphic.MeasureString("Z", fFont,
                    iMaxWidth, sfStringFormat).Height;
                // The +1 absorbs truncation from the float-to-int casts. For example, a total of
                // 44 with a line height of 15 gives (44 + 1) / 15 = 3 lines. A zero line height
                // throws into the catch and returns false.
                iNumLines = (iTotalHeight + 1) / iOneLineHeight;
            }
            catch
            {
                return false;
            }

            return true;
        }   // end of MeasureTextHeight

        
        /// <summary>
        /// Rebuilds the product list panel from m_listProducts. Each product gets a checkbox in
        /// column 0 and a nested 3-row panel in column 1, with separators between products. It must
        /// run after ParseProductInfo has filled the list.
        /// </summary>
        void SetProductListTable()
        {
            // Layout is held off while dozens of controls are added. Every exit path below calls
            // ResumeLayout to balance it.
            tableLayoutPanel_ProductList.SuspendLayout();

            // This path and the empty-list path do not clear the designer's column and row styles.
            // The message label is placed in column 1, row 0 of the designer layout.
            if (m_listProducts == null)
            {
                // No product info.

                // Create a new Label
                Label label_ProductName = new Label();
                label_ProductName.AutoSize = true;
                label_ProductName.Dock = DockStyle.Fill;
                label_ProductName.Text = "Product info is not available.";
                label_ProductName.TextAlign = ContentAlignment.MiddleLeft;
                label_ProductName.Font = new Font(fontProductTitle, FontStyle.Bold);

                // Add the Label to the upper left
                this.tableLayoutPanel_ProductList.Controls.Add(label_ProductName, 1, 0);
                tableLayoutPanel_ProductList.ResumeLayout();
                return;
            }

            // m_listProducts may be empty.
            if (m_listProducts.Count == 0)
            {
                // Create a new Label
                Label label_ProductName = new Label();
                label_ProductName.AutoSize = true;
                label_ProductName.Dock = DockStyle.Fill;
                label_ProductName.Text = "Product info is not available.";
                label_ProductName.TextAlign = ContentAlignment.MiddleLeft;
                label_ProductName.Font = new Font(fontProductTitle, FontStyle.Bold);

                // Add the Label to the upper left
                this.tableLayoutPanel_ProductList.Controls.Add(label_ProductName, 1, 0);
                tableLayoutPanel_ProductList.ResumeLayout();
                return;
            }

            try
            {
                //----------------------------------------------------------------
                // We will fill in the user interface table area for product 
                // info list with two columns.
                // Column 1: 40px for checkbox
                // Column 2: the rest of available table width (subtract width of
                //           vertical scroll bar) for a product info table with
                //           an optional icon and three rows:
                //           (1) Label (install mode)
                //           (2) RichTextBox (title)
                //           (3) LinkLabel (description and release notes)
                //
                // Each product uses one row, and every product after the first
                // gets another row before it for a horizontal line separator.
                // One more row is added at the bottom for additional space when
                // the table is scrolled to the bottom.
                //----------------------------------------------------------------
                tableLayoutPanel_ProductList.Padding = 
                    new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);
                // The right padding of one scroll bar width keeps the content clear of the
                // vertical scroll bar. Horizontal scrolling is turned off because the columns are
                // sized to fit exactly.
                tableLayoutPanel_ProductList.VerticalScroll.Enabled = true;
                tableLayoutPanel_ProductList.VerticalScroll.Visible = true;
                tableLayoutPanel_ProductList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_ProductList.HorizontalScroll.Visible = false;

                // The designer's three columns and fixed-height rows are discarded. Every row
                // added below is AutoSize, so each row takes its content's height.
                tableLayoutPanel_ProductList.ColumnStyles.Clear();
                tableLayoutPanel_ProductList.ColumnCount = 2;
                tableLayoutPanel_ProductList.ColumnStyles.Add(
                    new ColumnStyle(SizeType.Absolute, PRODUCTS_TABLE_COLUMN1_WIDTH));
                tableLayoutPanel_ProductList.ColumnStyles.Add(
                    new ColumnStyle(SizeType.Absolute, PRODUCTS_TABLE_COLUMN2_WIDTH -
                        SystemInformation.VerticalScrollBarWidth));

                tableLayoutPanel_ProductList.RowStyles.Clear();
                tableLayoutPanel_ProductList.RowCount = 0;

                // Counts table rows, not products. Products land on rows 0, 2, 4 and so on, with
                // separators on the odd rows between them. The row number is embedded in each
                // control's Name.
                int iRow = 0;           // used to set rows in list table
                // Each product takes two tab stops, its checkbox and then its link. The first
                // product's checkbox gets 4.
                int iTabIndex = 4;      // tab index for controls in list table

                string strTitleNoFormat = "";
                string strTitleWithRTFFormat = "";

                foreach (structProductInfoItem structItem in m_listProducts)
                {

                    // --------------------------------------------------------
                    //  Each product enters 2 rows in the table.
                    //  First row is the separator, which is not
                    //  needed by the first item.
                    if (iRow > 0)
                    {
                        tableLayoutPanel_ProductList.RowCount += 1;
                        tableLayoutPanel_ProductList.RowStyles.Add(
                            new RowStyle(SizeType.AutoSize));

                        Label horizontalLine = new Label();
                        // A 2 px high label with a 3D border drawn across both columns serves as
                        // the horizontal rule.
                        horizontalLine.Name = "Row" + iRow + "_column1separator";
                        horizontalLine.BorderStyle = BorderStyle.Fixed3D;
                        horizontalLine.Size = new Size(tableLayoutPanel_ProductList.Size.Width, 2);
                        horizontalLine.Margin = new Padding(0);
                        horizontalLine.Dock = DockStyle.Fill;
                        horizontalLine.BackColor = Color.White;
                        horizontalLine.ForeColor = SystemColors.ControlText;
                        horizontalLine.Cursor = Cursors.Default;
                        horizontalLine.TabStop = false;

                        // Put column separator in first column
                        this.tableLayoutPanel_ProductList.Controls.Add(horizontalLine, 0, iRow);

                        // Spawn the column separator across both columns
                        tableLayoutPanel_ProductList.SetColumnSpan(horizontalLine,
                            tableLayoutPanel_ProductList.ColumnCount);

                        iRow++;
                    }

                    tableLayoutPanel_ProductList.RowCount += 1;
                    tableLayoutPanel_ProductList.RowStyles.Add(
                        new RowStyle(SizeType.AutoSize));

                    //  ************************************************
                    //  Put an IPCheckBox into tableLayoutPanel_ProductList.Controls[] 
                    //  (holds column "checkbox").
                    IPCheckBox checkbox = new IPCheckBox();
                    // The name has the form "Row<n>_ProdSelectCheckbox_<ID>".
                    // productTitle_MouseClick finds the box by its "Row<n>" prefix, and the
                    // closing handler reads the ID back as the text after the last '_'.
                    checkbox.Name = "Row" + iRow + "_ProdSelectCheckbox_" + structItem.strID;
                    checkbox.Text = "";
                    checkbox.Size = new Size();
                    checkbox.AutoSize = true;
                    checkbox.Margin = new Padding(12,7,0,0);
                    checkbox.Dock = DockStyle.Top;

                    if (structItem.bCheckboxEnabled == true)
                    {
                        checkbox.Enabled = true;
                    }
                    else
                    {
                        checkbox.Enabled = false;
                    }

                    // Pipes around the ID make the match exact within the pipe list. For example,
                    // "|A|" is not found in "|AB|".
                    if (m_strSelectedProducts.IndexOf("|" + structItem.strID + "|") < 0)
                    {
                        checkbox.Checked = false;
                    }
                    else
                    {
                        checkbox.Checked = true;
                    }
                    checkbox.TabStop = true;
                    checkbox.TabIndex = iTabIndex++;

                    if (structItem.bCheckboxVisible == true)
                    {
                        checkbox.Visible = true;
                    }
                    else
                    {
                        checkbox.Visible = false;
                    }

                    // Put checkbox in first column
                    this.tableLayoutPanel_ProductList.Controls.Add(checkbox, 0, iRow);

                    //  ************************************************
                    //  Construct product title (with install mode):

                    string strTitleRTF = structItem.strTitle;
                    // Only the title part needs RTF line breaks. The version and size strings are
                    // placed into the RTF as they are.
                    strTitleRTF = strTitleRTF.Replace("\r\n", "\\line ");

                    // If both download size and installed size are null,
                    // do not show the download and installed sizes
                    if (String.IsNullOrEmpty(structItem.strDownloadSize) && 
                        String.IsNullOrEmpty(structItem.strSizeOnDisk))
                    {
                        strTitleNoFormat = structItem.strTitle + " " + structItem.strVersion;
                        strTitleWithRTFFormat = @"{\rtf1\ansi \b " + strTitleRTF
                            + @"\b0  \i " + structItem.strVersion + @" \i0}";
                    }
                    // Just show the download size and installed size accordingly.
                    else if (String.IsNullOrEmpty(structItem.strSizeOnDisk))
                    {
                        strTitleNoFormat = structItem.strTitle + " " + structItem.strVersion + " " +
                            structItem.strDownloadSize;
                        strTitleWithRTFFormat = @"{\rtf1\ansi \b " + strTitleRTF
                            + @"\b0  \i " + structItem.strVersion + @"\i0  \i " +
                            structItem.strDownloadSize + @" download \i0}";
                    }
                    else if (String.IsNullOrEmpty(structItem.strDownloadSize))
                    {
                        strTitleNoFormat = structItem.strTitle + " " + structItem.strVersion + " " +
                            structItem.strSizeOnDisk;
                        strTitleWithRTFFormat = @"{\rtf1\ansi \b " + strTitleRTF
                            + @"\b0  \i " + structItem.strVersion + @"\i0  \i " +
                            structItem.strSizeOnDisk + @" installed \i0}";
                    }
                    else
                    {
                        // With both sizes present, the RTF shows "<download> (<size> installed)",
                        // while the plain text used for measuring just joins them with a space.
                        strTitleNoFormat = structItem.strTitle + " " + structItem.strVersion + " " +
                            structItem.strDownloadSize + " " + structItem.strSizeOnDisk;
                        strTitleWithRTFFormat = @"{\rtf1\ansi \b " + strTitleRTF + @"\b0  \i "
                            + structItem.strVersion + @"\i0  \i " + structItem.strDownloadSize
                            + @" (" + structItem.strSizeOnDisk + @" installed) \i0}";
                    }

                    // Find out the height of the title.
                    int iSizeOneLine = 0;
                    int iSizeTotal = 0;
                    int iNumLines = 0;
                    // The plain text, not the RTF, is measured, because the RTF markup would
                    // inflate the width. The boolean result is not checked; on failure the line
                    // count stays 1 and the box gets one line's height.
                    MeasureTextHeight(strTitleNoFormat, fontProductTitle,
                        PRODUCTS_TABLE_COLUMN2_WIDTH - SystemInformation.VerticalScrollBarWidth,
                        out iSizeOneLine, out iSizeTotal, out iNumLines);

                    //  ************************************************
                    //  Create RichTextBox for product title.
                    ViewOnlyRichTextBox label_ProductTitle = new ViewOnlyRichTextBox();
                    label_ProductTitle.Name = "Row" + iRow + "_richTextBox_Title";
                    label_ProductTitle.BorderStyle = BorderStyle.None;
                    // Each title line gets 20 px. For example, a title that wraps to 2 lines gets
                    // a 40 px box, and the else branch covers a count of 0.
                    if (iNumLines > 0)
                    {
                        label_ProductTitle.Size = new Size(
                            PRODUCTS_TABLE_COLUMN2_WIDTH - SystemInformation.VerticalScrollBarWidth,
                            20 * iNumLines);
                    }
                    else
                    {
                        label_ProductTitle.Size = new Size(
                            PRODUCTS_TABLE_COLUMN2_WIDTH - SystemInformation.VerticalScrollBarWidth,
                            20);
                    }
                    label_ProductTitle.Margin = new Padding(0, 2, 5, 2);
                    label_ProductTitle.Dock = DockStyle.Fill;
                    label_ProductTitle.Font = fontProductTitle;
                    label_ProductTitle.ReadOnly = true;
                    label_ProductTitle.BackColor = Color.White;
                    label_ProductTitle.Cursor = Cursors.Default;
                    label_ProductTitle.TabStop = false;
                    // The Rtf assignment that follows replaces this plain content with the
                    // formatted version.
                    label_ProductTitle.Text = strTitleNoFormat;
                    label_ProductTitle.Rtf = strTitleWithRTFFormat;
                    // A click on the title toggles the same row's checkbox, so the title acts as a
                    // larger click target.
                    label_ProductTitle.MouseClick += new MouseEventHandler(productTitle_MouseClick);

                    //  ************************************************
                    //  Load image file for product title.
                    Bitmap iconbitmap = null;
                    // A missing or empty icon path just leaves the product without an icon column;
                    // no error is recorded for that.
                    if (String.IsNullOrEmpty(structItem.strIconFile) == false &&
                        File.Exists(structItem.strIconFile))
                    {
                        try
                        {
                            if(String.IsNullOrEmpty(structItem.strIconFile) == false)
                            {
                                if (structItem.strIconFile.EndsWith(".ico",
                                    StringComparison.OrdinalIgnoreCase))
                                {
                                    // need to convert ico file to 16x16 Bitmap
                                    Icon originalIcon = new Icon(structItem.strIconFile);
                                    if (originalIcon == null)
                                    {
                                        m_strErrorMsg += "Failed to load icon file '" +
                                            structItem.strIconFile + "'.\r\n";
                                    }
                                    else
                                    {
                                        // Icons are scaled to 16x16 so they fit the 20 px icon
                                        // column and the PictureBox.
                                        iconbitmap = new Bitmap(originalIcon.ToBitmap(),
                                            new Size(16, 16));
                                    }
                                }
                                else
                                {
                                    // assume it's a bitmap file
                                    iconbitmap = new Bitmap(structItem.strIconFile);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            // A bad icon file records the error and continues without an icon, so
                            // one broken image does not stop the list from being built.
                            m_strErrorMsg += "Exception occurred while loading product icon '" +
                                structItem.strIconFile + "':\r\n" + e.ToString() + "\r\n";
                            iconbitmap = null;
                        }
                    }

                    //  ************************************************
                    //  Create Label for install mode.
                    Label label_InstallMode = new System.Windows.Forms.Label();
                    label_InstallMode.Name = "Row" + iRow + "_label_InstallMode";
                    label_InstallMode.BorderStyle = BorderStyle.None;
                    label_InstallMode.Size = new Size();
                    label_InstallMode.AutoSize = true;
                    label_InstallMode.Margin = new Padding(0,0,2,0);
                    label_InstallMode.Dock = DockStyle.Fill;
                    label_InstallMode.Font = fontInstallMode;
                    label_InstallMode.BackColor = Color.White;
                    label_InstallMode.Cursor = Cursors.Default;
                    label_InstallMode.TabStop = false;
                    // Shown above the title, in bold, exactly as given in the InstallMode value.
                    label_InstallMode.Text = structItem.strInstallMode;

                    //  ************************************************
                    //  Create linklabel for product description
                    //  selection.
                    strTitleNoFormat = structItem.strDescription + "\n" + strRelNotesLinkCaption;
                    LinkLabel linklabel_Description = new System.Windows.Forms.LinkLabel();
                    linklabel_Description.Name = "Row" + iRow + "_linklabel_Description";
                    linklabel_Description.Size = new Size();
                    linklabel_Description.AutoSize = true;
                    linklabel_Description.Margin = new Padding(0,0,2,2);
                    linklabel_Description.Dock = DockStyle.Fill;
                    linklabel_Description.TabStop = true;
                    linklabel_Description.TabIndex = iTabIndex++;
                    linklabel_Description.Text = strTitleNoFormat;
                    linklabel_Description.TextAlign = ContentAlignment.TopLeft;
                    linklabel_Description.Font = fontProductDescription;
                    // Only the caption's characters are clickable. The release-notes URL travels
                    // as LinkData and is checked in linkLabel_LinkClicked before anything is
                    // opened.
                    linklabel_Description.Links.Add(
                        strTitleNoFormat.IndexOf(strRelNotesLinkCaption),
                        strRelNotesLinkCaption.Length,
                        structItem.strReleaseNotesURL);
                    linklabel_Description.LinkClicked +=
                        new LinkLabelLinkClickedEventHandler(linkLabel_LinkClicked);

                    //  ************************************************
                    //  Prepare a 3-row x 2-col table for product info.
                    TableLayoutPanel tableLayoutPanel_Product = new TableLayoutPanel();
                    tableLayoutPanel_Product.Name = "Row" + iRow + "_tableLayoutPanel_Product";
                    tableLayoutPanel_Product.AutoSize = true;
                    tableLayoutPanel_Product.Size = new Size();
                    tableLayoutPanel_Product.Dock = DockStyle.Fill;
                    tableLayoutPanel_Product.TabStop = false;

                    //  Current column number. Two columns, only one is needed when 
                    //  no icon image is available.
                    int iProductInfoCol = 0;

                    //  Check if we have an icon image file.
                    if (iconbitmap != null)
                    {
                        //  Load image file for the icon in PictureBox.
                        PictureBox productLogo = new PictureBox();
                        productLogo.Name = "Row" + iRow + "_PictureBox_ProductLogo";
                        productLogo.AutoSize = false;
                        productLogo.Size = new Size(20, 20);
                        productLogo.Dock = DockStyle.Fill;
                        productLogo.Anchor = (AnchorStyles.Top);
                        productLogo.Margin = new Padding(0, 0, 0, 0);
                        productLogo.TabIndex = 0;
                        productLogo.TabStop = false;
                        productLogo.BackgroundImageLayout = ImageLayout.Center;
                        productLogo.BackgroundImage = iconbitmap;
                        
                        tableLayoutPanel_Product.ColumnCount = 2;
                        tableLayoutPanel_Product.ColumnStyles.Add(
                            new ColumnStyle(SizeType.Absolute, 20));
                        tableLayoutPanel_Product.ColumnStyles.Add(new ColumnStyle());

                        //  Add PictureBox to the leftmost column.
                        tableLayoutPanel_Product.Controls.Add(productLogo, iProductInfoCol, -1);
                        iProductInfoCol++;
                    }

                    //  Rest of the product info goes like this, one per row:
                    //  Install Mode
                    //  RichTextBox
                    //  LinkLabel
                    tableLayoutPanel_Product.RowCount = 3;
                    
                    tableLayoutPanel_Product.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    tableLayoutPanel_Product.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    tableLayoutPanel_Product.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                    //  Add Label to table (0,0) or (1,0), install mode label.
                    tableLayoutPanel_Product.Controls.Add(label_InstallMode,
                        iProductInfoCol, 0);

                    // Add RichTextBox to table (0,1) or (1,1), 
                    //  title and version RichTextBox.
                    tableLayoutPanel_Product.Controls.Add(label_ProductTitle,
                        iProductInfoCol, 1);

                    //  Add LinkLabel to table (0,2) or (1,2), 
                    //  description and release notes link.
                    tableLayoutPanel_Product.Controls.Add(linklabel_Description,
                        iProductInfoCol, 2);

                    //  Done with the preparation of product info 
                    //  table--add this to tableLayoutPanel_ProductList.Controls[]
                    tableLayoutPanel_ProductList.Controls.Add(tableLayoutPanel_Product, 1, iRow);

                    iRow++;

                }   // end of foreach (structProductInfoItem structItem in m_listProducts)
                
                // An extra empty AutoSize row after the last product gives some space at the
                // bottom when scrolled to the end.
                tableLayoutPanel_ProductList.RowCount += 1;
                tableLayoutPanel_ProductList.RowStyles.Add(
                    new RowStyle(SizeType.AutoSize));
                tableLayoutPanel_ProductList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_ProductList.HorizontalScroll.Visible = false;
            }
            catch (Exception ex)
            {
                // The error is recorded but not shown. Rows built before the exception remain, and
                // layout resumes below.
                m_strErrorMsg +=
                    "Exception occurred while loading data into product list table:\r\n" +
                    ex.ToString() + "\r\n";
            }

            tableLayoutPanel_ProductList.ResumeLayout();
            this.PerformLayout();

        }   // end of SetProductListTable

        
        //--------------------------------------------------------------
        //  Public functions
        //--------------------------------------------------------------
        public int InitDialogInstance()
        {
            int iResult = 0;        // returned upon exit

            //--------------------------------------------------
            // Initialize the dialog box's properties that are specified in 
            // members of this object.
            InitTemplateDialogInstance();
            
            //--------------------------------------------------
            // Parse out the products info string into structProductInfoItems.
            ParseProductInfo();

            //--------------------------------------------------
            //  Fill in the marketing and explanation text
            this.linkLabel_marketing.Text = m_strMarketingText;
            if( String.IsNullOrEmpty(m_strMarketingText) )
            {
                linkLabel_marketing.Visible = false;
            }
            this.label_Explanation.Text = m_strExplanation;

            //--------------------------------------------------
            // Set the visibility of the "refresh" button.
            if (m_bHideRefreshButton == true)
            {
                this.button_Refresh.Visible = false;
            }

            //--------------------------------------------------
            // Set the product info list table.
            SetProductListTable();

            //--------------------------------------------------
            // Always return 0.
            return iResult;
        }   // end of InitDialogInstance
        
        #endregion   // end of class DlgSelectProducts

        //--------------------------------------------------------------
        //  Event Handlers
        //--------------------------------------------------------------

        #region DlgSelectProducts events

        private void DlgSelectProducts_FormClosing(object sender,
            FormClosingEventArgs e)
        {
            // Rebuilds the selection from scratch on every close, whatever the DialogResult. A
            // ticked box counts even when it is disabled or hidden.
            m_strSelectedProducts = "";
            try
            {
                foreach (Control control in tableLayoutPanel_ProductList.Controls)
                {
                    if (control is IPCheckBox &&
                        control.Name.IndexOf("_ProdSelectCheckbox_") > 0 && ((IPCheckBox)control).Checked)
                    {
                        // For "Row2_ProdSelectCheckbox_ABC", the parts are "Row2",
                        // "ProdSelectCheckbox" and "ABC", so "ABC" is appended as "|ABC".
                        string[] strNameParts = control.Name.Split('_');
                        m_strSelectedProducts += "|" + strNameParts[strNameParts.Length - 1];
                    }
                }

                // Closes the list with a final pipe so every ID is wrapped, for example "|A|B|".
                // With nothing ticked the result stays "".
                if (m_strSelectedProducts.Length > 0)
                {
                    m_strSelectedProducts += "|";
                }
            }
            catch (Exception ePrepareReturn)
            {
                m_strErrorMsg += "Exception occurred while processing return data:\r\n" +
                    ePrepareReturn.ToString() + "\r\n";
            }

        }   // end of DlgSelectProducts_FormClosing

        private void DlgSelectProducts_Shown(object sender, EventArgs e)
        {
        }   // end of DlgSelectProducts_Shown
        
        /// <summary>
        /// The button's designer DialogResult of Retry closes the form. This handler only turns off
        /// the closing confirmation for that path.
        /// </summary>
        private void button_Refresh_Click(object sender, EventArgs e)
        {
            // No confirmation is needed when closing for a refresh.
            m_bConfirmDlgClosing = false;

        }   // end of button_Refresh_Click

        private void productTitle_MouseClick(object sender, EventArgs e)
        {
            if (!(sender is Control))
                return;

            try
            {
                // Takes the "Row<n>" prefix shared by all controls of one product row. For
                // example, "Row2_richTextBox_Title" gives "Row2".
                string row = ((Control)sender).Name.Split('_')[0];

                // find the checkbox for this row
                foreach (Control control in tableLayoutPanel_ProductList.Controls)
                {
                    if (control is IPCheckBox && control.Name.StartsWith(row + "_ProdSelectCheckbox_"))
                    {
                        IPCheckBox checkbox = (IPCheckBox)control;
                        // A disabled checkbox cannot be toggled through its title either, so the
                        // locked state holds.
                        if (checkbox.Enabled)
                        {
                            checkbox.Checked = !checkbox.Checked;
                        }
                    }
                }
            }
            catch
            {
                // do nothing
            }

        }   // end of productTitle_MouseClick

        private void linkLabel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            LinkLabel.Link link = e.Link;
            // The link is marked visited before validation, so even a rejected link changes
            // colour.
            link.Visited = true;
			
            string linkUri = link.LinkData as string;

            Uri uriLink;
            // Only an absolute http or https URI, after trimming spaces, is opened. An empty,
            // relative or other-scheme value gets a message instead.
            if (String.IsNullOrEmpty(linkUri) ||
                !Uri.TryCreate(linkUri.Trim(), UriKind.Absolute, out uriLink) ||
                (uriLink.Scheme != Uri.UriSchemeHttp && uriLink.Scheme != Uri.UriSchemeHttps))
            {
                MessageBox.Show("The link is invalid.");
                return;
            }

            // Process.Start with a URL hands it to the system's default handler, normally the
            // browser.
            Process.Start(uriLink.AbsoluteUri);
        }

        #endregion   // end of DlgSelectProducts events

        private void tableLayoutPanel_ProductList_MouseEnter(object sender, EventArgs e)
        {
            // Focusing the panel when the pointer enters lets mouse-wheel input scroll the product
            // list without a click first.
            this.tableLayoutPanel_ProductList.Focus();
        }

        private void DlgSelectProducts_KeyPress(object sender, KeyPressEventArgs e)
        {

        }   // end of DlgSelectProducts_KeyPress

        /// <summary>
        /// The designer sets KeyPreview to true, so the form sees F5 even while a child control has
        /// focus.
        /// </summary>
        private void DlgSelectProducts_KeyDown(object sender, KeyEventArgs e)
        {
            // If F5 is pressed, close the dialog asking for a refresh
            if (e.KeyCode == Keys.F5)
            {
                // Clearing the closing message, as with the Refresh button's m_bConfirmDlgClosing,
                // lets the Retry close go through without the usual closing prompt.
                m_strMsg_FormClosing = "";
                this.DialogResult = DialogResult.Retry; 
                Close();
            }
        }   // end of DlgSelectProducts_KeyDown

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components = null;
        private IPLabel linkLabel_marketing;
        private IPLabel label_Explanation;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_ProductList;
        private System.Windows.Forms.Button button_Refresh;

        /// <summary>
        /// components stays null unless the designer adds non-visual components. Controls and their
        /// fonts are released by the base Dispose.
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
        /// The column and row styles set here are placeholders. SetProductListTable replaces them
        /// once products exist, and keeps them only for the "not available" message.
        /// </summary>
        private void InitializeComponent()
        {
            this.linkLabel_marketing = new IPLabel();
            this.label_Explanation = new IPLabel();
            this.tableLayoutPanel_ProductList = new System.Windows.Forms.TableLayoutPanel();
            this.button_Refresh = new System.Windows.Forms.Button();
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
            // linkLabel_marketing
            // 
            this.linkLabel_marketing.CSSClass = "font12 colormain";
            this.linkLabel_marketing.Location = new System.Drawing.Point(225, 113);
            this.linkLabel_marketing.Name = "linkLabel_marketing";
            this.linkLabel_marketing.Size = new System.Drawing.Size(513, 30);
            this.linkLabel_marketing.TabIndex = 28;
            this.linkLabel_marketing.Text = "Marketing";
            this.linkLabel_marketing.Visible = false;
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 145);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 30);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_ProductList
            // 
            this.tableLayoutPanel_ProductList.AutoScroll = true;
            this.tableLayoutPanel_ProductList.ColumnCount = 3;
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 190F));
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 283F));
            this.tableLayoutPanel_ProductList.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.tableLayoutPanel_ProductList.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.tableLayoutPanel_ProductList.Location = new System.Drawing.Point(225, 185);
            this.tableLayoutPanel_ProductList.Name = "tableLayoutPanel_ProductList";
            this.tableLayoutPanel_ProductList.RowCount = 6;
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_ProductList.Size = new System.Drawing.Size(513, 300);
            this.tableLayoutPanel_ProductList.TabIndex = 29;
            this.tableLayoutPanel_ProductList.MouseEnter += new System.EventHandler(this.tableLayoutPanel_ProductList_MouseEnter);
            // 
            // button_Refresh
            // 
            this.button_Refresh.BackColor = System.Drawing.Color.White;
            this.button_Refresh.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.button_Refresh.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Refresh.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Refresh.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Refresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Refresh.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Refresh.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.button_Refresh.Location = new System.Drawing.Point(225, 508);
            this.button_Refresh.Name = "button_Refresh";
            this.button_Refresh.Size = new System.Drawing.Size(100, 32);
            this.button_Refresh.TabIndex = 4;
            this.button_Refresh.Text = "Refresh";
            this.button_Refresh.UseVisualStyleBackColor = false;
            this.button_Refresh.Click += new System.EventHandler(this.button_Refresh_Click);
            // 
            // DlgSelectProducts2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Refresh);
            this.Controls.Add(this.tableLayoutPanel_ProductList);
            this.Controls.Add(this.linkLabel_marketing);
            this.Controls.Add(this.label_Explanation);
            this.KeyPreview = true;
            this.Name = "DlgSelectProducts2";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSelectProducts_FormClosing);
            this.Shown += new System.EventHandler(this.DlgSelectProducts_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DlgSelectProducts_KeyDown);
            this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.DlgSelectProducts_KeyPress);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.linkLabel_marketing, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_ProductList, 0);
            this.Controls.SetChildIndex(this.button_Refresh, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
