/*
 * Shows a list of installable products that the user can tick, and hands back the IDs of the
 * ticked products. The caller fills the public fields and then calls InitDialogInstance, which
 * parses m_strProductsInfo into m_listProducts and then builds one table row per product with
 * SetProductListTable. Each row's controls share a "Row{n}_" name prefix. Clicking a title uses
 * that prefix to find and toggle the row's checkbox, the row-height pass uses it to find title
 * cells, and FormClosing uses the checkbox names to rebuild m_strSelectedProducts as "|id|id|".
 * The Refresh button and F5 both close the dialog with DialogResult.Retry.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;


namespace Priveren.InstallUI
{
    public partial class DlgSelectProducts : Dlg_Template
    {
        // Declare constants
        private const string PRODUCT_PROPERTY_ID = "ID";
        /// <summary>
        /// Property keys are matched without regard to case against the text to the left of the
        /// first '=' on each line in ParseProductInfo; any other key is ignored.
        /// </summary>
        private const string PRODUCT_PROPERTY_CHECK_VISIBLE = "CheckboxVisible";
        private const string PRODUCT_PROPERTY_CHECK_ENABLED = "CheckboxEnabled";
        private const string PRODUCT_PROPERTY_TITLE = "Title";
        private const string PRODUCT_PROPERTY_ICON_FILE = "IconFile";
        private const string PRODUCT_PROPERTY_VERSION = "Version";
        private const string PRODUCT_PROPERTY_DOWNLOAD_SIZE = "DownloadSize";
        private const string PRODUCT_PROPERTY_SIZE_ON_DISK = "SizeOnDisk";
        private const string PRODUCT_PROPERTY_INSTALL_MODE = "InstallMode";
        private const string PRODUCT_PROPERTY_DESCRIPTION = "Description";
        private const string PRODUCT_PROPERTY_RELEASE_NOTES_URL = "ReleaseNotesURL";
        /// <summary>
        /// Values cannot contain real line breaks, because the input is split on CR and LF, so
        /// ParseProductInfo turns every occurrence of this token in a value into CRLF.
        /// </summary>
        private const string PRODUCT_PROPERTY_VAL_NEWLINE_ESCAPE = "@@Pp~~pP@@";

        /// <summary>
        /// Pixel widths of the checkbox, title and description columns; at runtime
        /// SetProductListTable uses these in place of the designer's 40/200/300 column styles.
        /// </summary>
        private const int PRODUCTS_TABLE_COLUMN1_WIDTH = 40;
        private const int PRODUCTS_TABLE_COLUMN2_WIDTH = 190;
        /// <summary>
        /// 40 + 190 + 283 = 513, the designer width of the product table; the scrollbar width is
        /// subtracted from this column wherever it is used.
        /// </summary>
        private const int PRODUCTS_TABLE_COLUMN3_WIDTH = 283; // Available: 513 - 190 - 40 = 283
   
        // Declare member variables
        private List<structProductInfoItem> m_listProducts;
        /// <summary>
        /// These fonts are shared by the controls of every row rather than created per row.
        /// </summary>
        private Font fontProductTitle = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel, 0);
        private Font fontInstallMode = new Font("Arial", 12, FontStyle.Bold, GraphicsUnit.Pixel, 0);
        private Font fontProductDescription = new Font("Arial", 12, FontStyle.Regular, GraphicsUnit.Pixel, 0);
        /// <summary>
        /// Appended as the last line of each description; SetProductListTable finds it with IndexOf
        /// and turns only that text into the release-notes link.
        /// </summary>
        private string strRelNotesLinkCaption = "More Info";

        // Declare public member variable to control dialog behavior
        public bool m_bHideRefreshButton;
        public string m_strExplanation;
        /// <summary>
        /// Line-based text: a line starting with '[' opens a record, and the lines after it are
        /// Key=Value pairs using the PRODUCT_PROPERTY_* keys.
        /// </summary>
        public string m_strProductsInfo; // A list of records containing product info
        /// <summary>
        /// Format "|id1|id2|". On input it decides which checkboxes start checked; FormClosing
        /// overwrites it with the IDs the user left checked.
        /// </summary>
        public string m_strSelectedProducts; // A list of ids of products that are selected

        // Define a private structure to hold product info

        private struct structProductInfoItem
        {
            /// <summary>
            /// One parsed product; a record is stored only when both strID and strTitle are
            /// non-empty.
            /// </summary>
            public string strID;
            /// <summary>
            /// Defaults to true; only the value "False" hides the checkbox.
            /// </summary>
            public bool bCheckboxVisible;
            /// <summary>
            /// Defaults to false; only the value "True" enables the checkbox.
            /// </summary>
            public bool bCheckboxEnabled;
            public string strTitle;
            public string strIconFile;
            public string strVersion;
            public string strDownloadSize;
            public string strSizeOnDisk;
            public string strInstallMode;
            public string strDescription;
            public string strReleaseNotesURL;
        }

        // Description of public memer function

        public DlgSelectProducts()
        {
            // Must run first so that the designer controls exist before any other member touches
            // them.
            InitializeComponent();

            // ParseProductInfo appends to this list and SetProductListTable reads it.
            m_listProducts = new List<structProductInfoItem>();
            // Refresh is hidden unless the caller clears this flag before calling
            // InitDialogInstance.
            m_bHideRefreshButton = true;
            m_strExplanation = "";
            m_strProductsInfo = "";
            // With an empty selection string, no product starts checked.
            m_strSelectedProducts = "";
        }


        // Declare member functions

        private bool ParseProductInfo()
        {
            // ParseProductInfo walks the input line by line, filling one struct per record and
            // storing it when the next '[' header or the end of input arrives; it returns false
            // for empty input or after an exception.
            int iNextKeyPos;
            string strRecPrefix = "";
            string strTokenValue = "";

            // On empty input the list stays empty, and SetProductListTable then shows the "Product
            // info is not available." label.
            if (string.IsNullOrEmpty(m_strProductsInfo) == true)
            {
                return false;
            }

            try
            {
                structProductInfoItem rec;
                
                char[] delimiterChars = { '\r', '\n' };
                // Splitting on both CR and LF with RemoveEmptyEntries accepts CRLF, LF or CR
                // endings and drops blank lines; e.g. "[A]\r\nID=a\r\n\r\nTitle=Alpha" gives
                // "[A]", "ID=a", "Title=Alpha". Lines are not trimmed, so a leading space makes a
                // key fail to match.
                string[] products = m_strProductsInfo.Split(delimiterChars, StringSplitOptions.RemoveEmptyEntries);

                int iStep1 = 0;
                int iProdNum = 0;

                // Every field has to be assigned before the struct local can be copied into the
                // list, and these are also the defaults for the first record.
                rec.strID = "";
                rec.bCheckboxVisible = true;
                rec.bCheckboxEnabled = false;
                rec.strTitle = "";
                rec.strIconFile = "";
                rec.strVersion = "";
                rec.strDownloadSize = "";
                rec.strSizeOnDisk = "";
                rec.strInstallMode = "";
                rec.strDescription = "";
                rec.strReleaseNotesURL = "";

                foreach (string product in products)
                {
                    // Reset key and value as empty
                    strRecPrefix = "";
                    strTokenValue = "";

                    // A header line only closes the previous record; any text after the '[' is
                    // ignored. On the first header rec is still empty, so nothing is stored.
                    if(product.StartsWith("["))
                    {
                        iStep1++;

                        if (rec.strID.Length > 0 && rec.strTitle.Length > 0)
                        {
                            // Adding a struct stores a copy, so the reset below does not touch the
                            // entry just added.
                            m_listProducts.Add(rec);
                            iProdNum++;

                            // Reset copy pf product record
                            rec.strID = "";
                            rec.bCheckboxVisible = true;
                            rec.bCheckboxEnabled = false;
                            rec.strTitle = "";
                            rec.strIconFile = "";
                            rec.strVersion = "";
                            rec.strDownloadSize = "";
                            rec.strSizeOnDisk = "";
                            rec.strInstallMode = "";
                            rec.strDescription = "";
                            rec.strReleaseNotesURL = "";
                        }
                        continue;
                    }

                    // Split line input into a 'key' (left of operator) and a 'value' (right of operator)
                    iNextKeyPos = product.IndexOf('=');
                    // A line with no '=' becomes a key with an empty value; e.g. a bare "Title"
                    // line sets the title to "".
                    if (iNextKeyPos < 0)
                    {
                        strRecPrefix = product;
                        strTokenValue = "";
                    }
                    else if (iNextKeyPos == 0)
                    {
                        // Trouble! The line does not contain a key ahead of the operator. 
                    }
                    else
                    {
                        // Only the first '=' splits, so the value may contain more; e.g.
                        // "Description=a=b" gives key "Description" and value "a=b". A line
                        // starting with '=' leaves the key empty, and no key below matches it.
                        strRecPrefix = product.Substring(0, iNextKeyPos);
                        // For "Title=" the value stays "".
                        if (product.Length > iNextKeyPos + 1)
                        {
                            strTokenValue = product.Substring(iNextKeyPos + 1);
                        }
                        strTokenValue = strTokenValue.Replace(PRODUCT_PROPERTY_VAL_NEWLINE_ESCAPE, "\r\n");
                    }


                    // The true argument makes each comparison ignore case, so "id=" also matches.
                    // A key that repeats within one record overwrites the earlier value.
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_ID, true) == 0)
                    {
                        rec.strID = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_CHECK_VISIBLE, true) == 0)
                    {
                        // Any value other than "False", including an empty one, leaves the
                        // checkbox visible.
                        if (string.Compare(strTokenValue, "False", true) == 0)
                        {
                            rec.bCheckboxVisible = false;
                        }
                        else
                        {
                            rec.bCheckboxVisible = true;
                        }
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_CHECK_ENABLED, true) == 0)
                    {
                        // Any value other than "True" leaves the checkbox disabled, so the user
                        // cannot change it.
                        if (string.Compare(strTokenValue, "True", true) == 0)
                        {
                            rec.bCheckboxEnabled = true;
                        }
                        else
                        {
                            rec.bCheckboxEnabled = false;
                        }
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_TITLE, true) == 0)
                    {
                        rec.strTitle = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_ICON_FILE, true) == 0)
                    {
                        rec.strIconFile = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_VERSION, true) == 0)
                    {
                        rec.strVersion = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_DOWNLOAD_SIZE, true) == 0)
                    {
                        rec.strDownloadSize = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_SIZE_ON_DISK, true) == 0)
                    {
                        rec.strSizeOnDisk = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_INSTALL_MODE, true) == 0)
                    {
                        rec.strInstallMode = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_DESCRIPTION, true) == 0)
                    {
                        rec.strDescription = strTokenValue;
                    }
                    if (string.Compare(strRecPrefix, PRODUCT_PROPERTY_RELEASE_NOTES_URL, true) == 0)
                    {
                        rec.strReleaseNotesURL = strTokenValue;
                    }

                }

                // The last record has no header after it, so it is stored here if it is complete.
                if (rec.strID.Length > 0 && rec.strTitle.Length > 0)
                {
                    m_listProducts.Add(rec);
                    iProdNum++;
                }
            }
            catch (Exception ex)
            {
                // Adds to the inherited error text and shows all of it. Records stored before the
                // exception remain in the list.
                m_strErrorMsg = m_strErrorMsg + "Exception occurred while reading product info data:\r\n"+ex.ToString()+"\r\n";
                MessageBox.Show(m_strErrorMsg);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Lays the text out with GDI+ on a 1x1 bitmap, wrapped to iMaxWidth, and uses the height
        /// of a single "Z" as the line height; e.g. a total of 41 and a line height of 13 give (41
        /// + 1) / 13 = 3 lines. A zero line height throws DivideByZeroException, which is caught,
        /// and the method returns false.
        /// </summary>
        private bool MeasureTextHeight(string strText, Font fFont, int iMaxWidth, out int iOneLineHeight, out int iTotalHeight, out int iNumLines)
        {
            iOneLineHeight = 0;
            iTotalHeight = 0;
            iNumLines = 1;

            try
            {
                // LineLimit makes the measurement count only whole lines.
                StringFormat sfFormat = new StringFormat(StringFormatFlags.LineLimit);
                Graphics g = Graphics.FromImage(new Bitmap(1, 1));
                SizeF sSize = g.MeasureString(strText, fFont, (int)iMaxWidth, sfFormat);
                iTotalHeight = (int)sSize.Height;
                sSize = g.MeasureString("Z", fFont, (int)iMaxWidth, sfFormat);
                iOneLineHeight = (int)sSize.Height;

                // The +1 offsets the truncation of the float heights to int, so a total just under
                // a full multiple of the line height still counts that line.
                iNumLines = (iTotalHeight + 1) / iOneLineHeight;
            }
            catch
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Works in two phases. It first creates the rows with layout suspended. Once layout has
        /// run and the AutoSize controls have real heights, it fixes the height of any title row
        /// whose measured text is taller than its cell.
        /// </summary>
        private void SetProductListTable()
        {
            // Every exit path below calls ResumeLayout to match this call.
            tableLayoutPanel_ProductList.SuspendLayout();

            // Check for missing product info data

            if (m_listProducts == null)
            {
                // With no product list, a single bold message label is placed in the title column
                // of row 0.
                System.Windows.Forms.Label lblError = new System.Windows.Forms.Label();
                lblError.AutoSize = true;
                lblError.Dock = DockStyle.Fill;
                lblError.Text = "Product info is not available.";
                lblError.TextAlign = ContentAlignment.MiddleLeft;
                lblError.Font = new System.Drawing.Font(fontProductTitle, FontStyle.Bold);
                tableLayoutPanel_ProductList.Controls.Add(lblError, 1, 0);

                tableLayoutPanel_ProductList.ResumeLayout();
                return;
            }

            // An empty list happens when the input was empty or held no record with both an ID and
            // a title.
            if (m_listProducts.Count == 0)
            {
                System.Windows.Forms.Label lblError = new System.Windows.Forms.Label();
                lblError.AutoSize = true;
                lblError.Dock = DockStyle.Fill;
                lblError.Text = "Product info is not available.";
                lblError.TextAlign = ContentAlignment.MiddleLeft;
                lblError.Font = new System.Drawing.Font(fontProductTitle, FontStyle.Bold);
                tableLayoutPanel_ProductList.Controls.Add(lblError, 1, 0);

                tableLayoutPanel_ProductList.ResumeLayout();
                return;
            }


            try
            {
                // Setup the product table columns

                tableLayoutPanel_ProductList.Padding = new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);

                // The right padding set above equals the scrollbar width, so the vertical
                // scrollbar does not cover the third column.
                tableLayoutPanel_ProductList.VerticalScroll.Enabled = true;
                tableLayoutPanel_ProductList.VerticalScroll.Visible = true;
                tableLayoutPanel_ProductList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_ProductList.HorizontalScroll.Visible = false;

                // Replaces the designer styles. The third column loses the scrollbar width; e.g.
                // with a 17-pixel scrollbar, 283 - 17 = 266.
                tableLayoutPanel_ProductList.ColumnStyles.Clear();
                tableLayoutPanel_ProductList.ColumnCount = 3;
                tableLayoutPanel_ProductList.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, (float)PRODUCTS_TABLE_COLUMN1_WIDTH));
                tableLayoutPanel_ProductList.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, (float)PRODUCTS_TABLE_COLUMN2_WIDTH));
                tableLayoutPanel_ProductList.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, (float)(PRODUCTS_TABLE_COLUMN3_WIDTH - SystemInformation.VerticalScrollBarWidth)));

                
                // Rows start from zero and each new row gets its RowStyle in the same order, so
                // RowStyles[i] matches row i, which the height pass relies on.
                tableLayoutPanel_ProductList.RowStyles.Clear();
                tableLayoutPanel_ProductList.RowCount = 0;

                
                int iRow = 0;
                // Each product uses two tab stops, the checkbox and the description link, so
                // product k (counting from 0) gets 4 + 2k and 5 + 2k.
                int iTabIndex = 4;
                string strText;
                string strRtf;

                // Products fill even rows and separators fill odd rows; e.g. three products use
                // rows 0, 2 and 4, with separators in rows 1 and 3.
                foreach (structProductInfoItem item in m_listProducts)
                {
                    // Add a row for each product
                    // Skip for the first product

                    if (iRow > 0)
                    {
                        // A separator row goes before every product except the first.
                        tableLayoutPanel_ProductList.RowCount += 1;
                        tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                        System.Windows.Forms.Label lblSeparator = new System.Windows.Forms.Label();
                        lblSeparator.Name = "Row" + iRow + "_column1separator";
                        lblSeparator.BorderStyle = BorderStyle.Fixed3D;
                        lblSeparator.Size = new System.Drawing.Size(tableLayoutPanel_ProductList.Size.Width, 2);
                        lblSeparator.Margin = new Padding(0);
                        lblSeparator.Dock = DockStyle.Fill;
                        lblSeparator.BackColor = System.Drawing.Color.White;
                        lblSeparator.ForeColor = System.Drawing.SystemColors.ControlText;
                        lblSeparator.Cursor = Cursors.Default;
                        lblSeparator.TabStop = false;
                        tableLayoutPanel_ProductList.Controls.Add(lblSeparator, 0, iRow);
                        // The separator spans all three columns so that it reads as one line
                        // across the row.
                        tableLayoutPanel_ProductList.SetColumnSpan(lblSeparator, tableLayoutPanel_ProductList.ColumnCount);

                        iRow++;
                    }

                    // Add the row for the product
                    tableLayoutPanel_ProductList.RowCount += 1;
                    tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));


                    // Add checkbox control
                    IPCheckBox cbxProduct = new IPCheckBox();
                    // FormClosing takes the product ID from the text after the last underscore of
                    // this name, so this format and that split must change together.
                    cbxProduct.Name = "Row" + iRow + "_ProdSelectCheckbox_" + item.strID;
                    cbxProduct.Text = "";
                    cbxProduct.Size = new Size();
                    cbxProduct.AutoSize = true;
                    cbxProduct.Margin = new Padding(12, 7, 0, 0);
                    cbxProduct.Dock = DockStyle.Top;
                    if (item.bCheckboxEnabled) { cbxProduct.Enabled = true; }
                    else { cbxProduct.Enabled = false; }
                    // Wrapping the ID in pipes matches whole entries only; e.g. "|ab|c|" checks ID
                    // "c" but not ID "a". This relies on the selection string having a leading and
                    // a trailing pipe.
                    if (m_strSelectedProducts.IndexOf("|" + item.strID + "|") < 0)
                    {
                        cbxProduct.Checked = false;
                    }
                    else
                    {
                        cbxProduct.Checked = true;
                    }
                    cbxProduct.TabStop = true;
                    cbxProduct.TabIndex = iTabIndex++;
                    // A hidden checkbox keeps its Checked state, and FormClosing still reports it.
                    if (item.bCheckboxVisible) { cbxProduct.Visible = true; }
                    else { cbxProduct.Visible = false; }
                    tableLayoutPanel_ProductList.Controls.Add(cbxProduct, 0, iRow);


                    // Format Version, Download Size and Size On Disk
                    string strRtfTitle = item.strTitle;
                    // Line breaks restored from the escape token become RTF \line codes, so titles
                    // on several lines keep their breaks.
                    strRtfTitle = strRtfTitle.Replace("\r\n", "\\line ");

                    // Picks one of four layouts by which size fields are present; e.g.
                    // DownloadSize "12 MB" and SizeOnDisk "40 MB" give a third line "12 MB (40 MB
                    // installed)".
                    if (string.IsNullOrEmpty(item.strDownloadSize) && string.IsNullOrEmpty(item.strSizeOnDisk))
                    {
                        strText = item.strTitle + "\n" + item.strVersion;
                        strRtf = "{\\rtf1\\ansi \\b " + strRtfTitle + "\\b0 \\line \\i " + item.strVersion + " \\i0}";
                    }
                    else if (string.IsNullOrEmpty(item.strSizeOnDisk))
                    {
                        strText = item.strTitle + "\n" + item.strVersion + "\n" + item.strDownloadSize;
                        strRtf = "{\\rtf1\\ansi \\b " + strRtfTitle + "\\b0 \\line \\i " + item.strVersion + "\\i0 \\line \\i " + item.strDownloadSize + " download \\i0}";
                    }
                    else if (string.IsNullOrEmpty(item.strDownloadSize))
                    {
                        strText = item.strTitle + "\n" + item.strVersion + "\n" + item.strSizeOnDisk;
                        strRtf = "{\\rtf1\\ansi \\b " + strRtfTitle + "\\b0 \\line \\i " + item.strVersion + "\\i0 \\line \\i " + item.strSizeOnDisk + " installed \\i0}";
                    }
                    else
                    {
                        strText = item.strTitle + "\n" + item.strVersion + "\n" + item.strDownloadSize + "\n" + item.strSizeOnDisk;
                        strRtf = "{\\rtf1\\ansi \\b " + strRtfTitle + "\\b0 \\line \\i " + item.strVersion + "\\i0 \\line \\i " + item.strDownloadSize + " (" + item.strSizeOnDisk + " installed) \\i0}";
                    }

                    // The nested class turns focus messages into kill-focus messages, so the title
                    // box shows text without keeping focus.
                    ViewOnlyRichTextBox txbTitle = new ViewOnlyRichTextBox();
                    txbTitle.Name = "Row" + iRow + "_richTextBox_Title";
                    txbTitle.BorderStyle = BorderStyle.None;
                    txbTitle.Size = new Size();
                    txbTitle.AutoSize = true;
                    txbTitle.Margin = new Padding(0, 2, 5, 2);
                    txbTitle.Dock = DockStyle.Fill;
                    txbTitle.Font = fontProductTitle;
                    txbTitle.ReadOnly = true;
                    txbTitle.BackColor = System.Drawing.Color.White;
                    txbTitle.Cursor = Cursors.Default;
                    txbTitle.TabStop = false;
                    txbTitle.Text = strText;
                    // Setting Rtf replaces the plain text set on the line above with the formatted
                    // content.
                    txbTitle.Rtf = strRtf;
                    // Clicking the title toggles the checkbox in the same row; clicking the icon
                    // does not.
                    txbTitle.MouseClick += productTitle_MouseClick;


                    // With no icon path, or a path that does not exist, the title box alone fills
                    // the title cell.
                    if (string.IsNullOrEmpty(item.strIconFile) == true || File.Exists(item.strIconFile) == false)
                    {
                        tableLayoutPanel_ProductList.Controls.Add(txbTitle, 1, iRow);
                    }
                    else
                    {
                        Bitmap bIconPicture = null;
                        try
                        {
                            if (string.IsNullOrEmpty(item.strIconFile) == false)
                            {
                                // .ico files are scaled to 16x16; other image files are loaded at
                                // their own size and centred in a 20x20 picture box.
                                if (item.strIconFile.EndsWith(".ico", StringComparison.OrdinalIgnoreCase) == true)
                                {
                                    Icon icoIcon = new Icon(item.strIconFile);
                                    if (icoIcon == null)
                                    {
                                        m_strErrorMsg = m_strErrorMsg + "Failed to load icon file '"+item.strIconFile+"'.\r\n";
                                    }
                                    else
                                    {
                                        bIconPicture = new Bitmap(icoIcon.ToBitmap(), 16, 16);
                                    }
                                }
                                else
                                {
                                    bIconPicture = new Bitmap(item.strIconFile);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // The error is only recorded, and the row falls back to the title
                            // without an icon.
                            m_strErrorMsg = m_strErrorMsg + "Exception occurred while loading product icon '" + item.strIconFile + "':\r\n" + ex.ToString() + "\r\n";

                            bIconPicture = null;
                        }

                        if (bIconPicture == null)
                        {
                            tableLayoutPanel_ProductList.Controls.Add(txbTitle, 1, iRow);
                        }
                        else
                        {
                            PictureBox picIcon = new PictureBox();
                            picIcon.Name = "Row" + iRow + "_PictureBox_ProductLogo";
                            picIcon.AutoSize = false;
                            picIcon.Size = new Size(20, 20);
                            picIcon.Dock = DockStyle.Fill;
                            picIcon.Anchor = AnchorStyles.Top;
                            picIcon.Margin = new Padding(0, 0, 0, 0);
                            picIcon.TabIndex = 0;
                            picIcon.TabStop = false;
                            picIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
                            picIcon.BackgroundImage = bIconPicture;

                            // Two columns, a 20-pixel icon column and the title. The name suffix
                            // "_tableLayoutPanel_ProductTitle" is what the height pass looks for.
                            TableLayoutPanel pnlIconAndProductTitle = new TableLayoutPanel();
                            pnlIconAndProductTitle.Name = "Row" + iRow + "_tableLayoutPanel_ProductTitle";
                            pnlIconAndProductTitle.AutoSize = true;
                            pnlIconAndProductTitle.Size = new System.Drawing.Size();
                            pnlIconAndProductTitle.Dock = DockStyle.Fill;
                            pnlIconAndProductTitle.ColumnCount = 2;
                            pnlIconAndProductTitle.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, (float)20));
                            pnlIconAndProductTitle.ColumnStyles.Add(new ColumnStyle());
                            pnlIconAndProductTitle.RowCount = 1;
                            pnlIconAndProductTitle.RowStyles.Add(new RowStyle());
                            pnlIconAndProductTitle.TabStop = false;

                            pnlIconAndProductTitle.Controls.Add(picIcon, 0, 0);
                            pnlIconAndProductTitle.Controls.Add(txbTitle, 1, 0);
                            tableLayoutPanel_ProductList.Controls.Add(pnlIconAndProductTitle, 1, iRow);
                        }
                    }


                    // The install mode sits in bold above the description in the third column.
                    Label txbInstallMode = new Label();
                    txbInstallMode.Name = "Row" + iRow + "_label_InstallMode";
                    txbInstallMode.BorderStyle = BorderStyle.None;
                    txbInstallMode.Size = new Size();
                    txbInstallMode.AutoSize = true;
                    txbInstallMode.Margin = new Padding(0, 0, 2, 0);
                    txbInstallMode.Dock = DockStyle.Fill;
                    txbInstallMode.Font = fontInstallMode;
                    txbInstallMode.BackColor = System.Drawing.Color.White;
                    txbInstallMode.Cursor = Cursors.Default;
                    txbInstallMode.TabStop = false;
                    txbInstallMode.Text = item.strInstallMode;

                    strText = item.strDescription + "\n" + strRelNotesLinkCaption;
                    LinkLabel lblDescription = new LinkLabel();
                    lblDescription.Name = "Row" + iRow + "_linklabel_Description";
                    lblDescription.Size = new Size();
                    lblDescription.AutoSize = true;
                    lblDescription.Margin = new Padding(0, 0, 2, 2);
                    lblDescription.Dock = DockStyle.Fill;
                    lblDescription.TabStop = true;
                    lblDescription.TabIndex = iTabIndex++;
                    lblDescription.Text = strText;
                    lblDescription.TextAlign = System.Drawing.ContentAlignment.TopLeft;
                    lblDescription.Font = fontProductDescription;
                    // LinkData holds the release-notes URL, which may be empty; it is checked only
                    // when the link is clicked.
                    lblDescription.Links.Add(strText.IndexOf(strRelNotesLinkCaption), strRelNotesLinkCaption.Length, item.strReleaseNotesURL);
                    lblDescription.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(linkLabel_LinkClicked);


                    // A one-column panel matching the third column's width keeps the install mode
                    // and the description stacked in one cell.
                    TableLayoutPanel pnlInstallModeAndDescription = new TableLayoutPanel();
                    pnlInstallModeAndDescription.Name = "Row" + iRow + "_tableLayoutPanel_InstallModeAndDescription";
                    pnlInstallModeAndDescription.AutoSize = true;
                    pnlInstallModeAndDescription.Size = new System.Drawing.Size();
                    pnlInstallModeAndDescription.Dock = DockStyle.Fill;
                    pnlInstallModeAndDescription.ColumnCount = 1;
                    pnlInstallModeAndDescription.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, (float)(PRODUCTS_TABLE_COLUMN3_WIDTH - SystemInformation.VerticalScrollBarWidth)));
                    pnlInstallModeAndDescription.RowCount = 2;
                    pnlInstallModeAndDescription.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    pnlInstallModeAndDescription.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    pnlInstallModeAndDescription.TabStop = false;

                    pnlInstallModeAndDescription.Controls.Add(txbInstallMode, 0, 0);
                    pnlInstallModeAndDescription.Controls.Add(lblDescription, 0, 1);
                    tableLayoutPanel_ProductList.Controls.Add(pnlInstallModeAndDescription, 2, iRow);

                    // Moves past the product row, so the next product's separator takes the next
                    // odd row.
                    iRow++;
                } // for each product item


                // Put a catch-all row at the end

                tableLayoutPanel_ProductList.RowCount += 1;
                // A final AutoSize row follows the last product, so n products give 2n rows in
                // all.
                tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                tableLayoutPanel_ProductList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_ProductList.HorizontalScroll.Visible = false;
            }
            catch (Exception ex)
            {
                // An exception stops building the remaining rows; the error is recorded but not
                // shown here.
                m_strErrorMsg = m_strErrorMsg + "Exception occurred while loading data into product list table:\r\n" + ex.ToString() + "\r\n";
            }


            // Layout must run here so that the AutoSize cells have real heights before the height
            // pass compares against them.
            tableLayoutPanel_ProductList.ResumeLayout();


            this.PerformLayout();
            tableLayoutPanel_ProductList.SuspendLayout();
            try
            {
                // Make Row height dynamically adjustable to content of Title and Description
                int iMaxWidth, iTotalHeight, iOneLineHeight, iNumLines, iContentHeight;
                // Only rows whose title cell carries a title-control name are checked, so
                // separator rows and the final row are passed over.
                for (int iRowNum = 0; iRowNum < tableLayoutPanel_ProductList.RowCount; iRowNum++)
                {
                    Control smctOtherCell = tableLayoutPanel_ProductList.GetControlFromPosition(1, iRowNum);
                    int iMaxCellHeight = 0;
                    if (smctOtherCell != null)
                    {
                        if (smctOtherCell.Name.EndsWith("_richTextBox_Title") == true
                                                || smctOtherCell.Name.EndsWith("_tableLayoutPanel_ProductTitle") == true)
                        {
                            // The current cell height is the baseline, and a row is only ever made
                            // taller.
                            iMaxCellHeight = smctOtherCell.Height;

                            TableLayoutPanel pnlTitleGroup = null;
                            ViewOnlyRichTextBox rtbProductTitle = null;
                            Control smctProductTitle = null;
                            bool bProductIconIncluded = false;
                            if (smctOtherCell is TableLayoutPanel)
                            {
                                bProductIconIncluded = true;
                                pnlTitleGroup = (TableLayoutPanel)smctOtherCell;

                                smctProductTitle = pnlTitleGroup.GetControlFromPosition(1, 0);
                                if (smctProductTitle is ViewOnlyRichTextBox)
                                {
                                    rtbProductTitle = (ViewOnlyRichTextBox)smctProductTitle;
                                }
                            }
                            else if (smctOtherCell is ViewOnlyRichTextBox)
                            {
                                rtbProductTitle = (ViewOnlyRichTextBox)smctOtherCell;
                            }
                            else
                            {
                                // An unexpected control type in the title cell leaves the row as
                                // it is.
                                continue;
                            }

                            // iNumLines, iContentHeight
                            if (rtbProductTitle != null)
                            {
                                // Text width left in the title column; e.g. margins 0 and 5, the
                                // panel's right margin 3 and a 17-pixel scrollbar give 190 - 0 - 5
                                // - 3 - 17 = 165, and 145 when an icon takes 20 more.
                                iMaxWidth = PRODUCTS_TABLE_COLUMN2_WIDTH - rtbProductTitle.Margin.Left - rtbProductTitle.Margin.Right - tableLayoutPanel_ProductList.Margin.Right
                                    - (int)SystemInformation.VerticalScrollBarWidth;
                                if (bProductIconIncluded == true) iMaxWidth -= 20;

                                iTotalHeight = 0;
                                iOneLineHeight = 0;
                                iNumLines = 1;
                                // Measuring uses an 11-pixel Tahoma font, not the box's font. The
                                // return value is ignored; on failure the height comes back 0, so
                                // the row normally stays AutoSize.
                                Font fntProductTitle = new Font("Tahoma", 11, FontStyle.Regular, GraphicsUnit.Pixel, 0);
                                MeasureTextHeight(rtbProductTitle.Text, fntProductTitle, iMaxWidth, out iOneLineHeight, out iTotalHeight, out iNumLines);

                                // E.g. a text height of 42 with margins 2 and 2 gives 52; an icon
                                // panel with margins of 3 adds 6, and the list's own margins add 6
                                // more, for 64.
                                iContentHeight = (iTotalHeight + rtbProductTitle.Margin.Top + rtbProductTitle.Margin.Bottom + 6); // Use 6 to cover extended character 'y' and its vertical spacing
                                if (pnlTitleGroup != null)
                                {
                                    iContentHeight = iContentHeight
                                                        + pnlTitleGroup.Padding.Top + pnlTitleGroup.Padding.Bottom
                                                        + (pnlTitleGroup.Margin.Top + pnlTitleGroup.Margin.Bottom);
                                }
                                iContentHeight = iContentHeight + (tableLayoutPanel_ProductList.Margin.Top + tableLayoutPanel_ProductList.Margin.Bottom);

                                // A row whose text needs more height than its cell switches to a
                                // fixed height; otherwise it keeps its AutoSize style.
                                if (iMaxCellHeight < iContentHeight)
                                {
                                    tableLayoutPanel_ProductList.RowStyles[iRowNum].SizeType = SizeType.Absolute;
                                    tableLayoutPanel_ProductList.RowStyles[iRowNum].Height = (float)iContentHeight;
                                }
                            }

                        }
                    }
                }
            }
            catch { }

            tableLayoutPanel_ProductList.ResumeLayout();
            this.PerformLayout();
        }

        /// <summary>
        /// Call this after setting the public fields and before showing the dialog; it always
        /// returns 0, even when parsing fails.
        /// </summary>
        public int InitDialogInstance()
        {
            const int iSuccess = 0;
            int iResult = iSuccess;

            // The template part is set up before this dialog fills its own controls.
            InitTemplateDialogInstance();

            // Parse ProductInfo into a list variable

            ParseProductInfo();

            // Initialize embedded dialog parts

            label_Explanation.Text = m_strExplanation;

            // The button's visibility is only ever turned off here, never turned on.
            if (m_bHideRefreshButton == true) { button_Refresh.Visible = false; }

            SetProductListTable();

            return iResult;
        }
 

        private void DlgSelectProducts_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Generate a list of ids of products that are selected

            m_strSelectedProducts = "";
            // Runs on every close, including Refresh and F5, and rebuilds the selection from
            // scratch; e.g. checked IDs "a" and "c" give "|a|c|". With nothing checked, the result
            // is "".
            try
            {
                foreach (System.Windows.Forms.Control smctCtrl in tableLayoutPanel_ProductList.Controls)
                {
                    // Checkbox names begin with "Row", so the marker is never at index 0, and > 0
                    // means it is present.
                    if (smctCtrl is IPCheckBox && smctCtrl.Name.IndexOf("_ProdSelectCheckbox_") > 0 && ((IPCheckBox)smctCtrl).Checked == true)
                    {
                        string[] strColumnIDs = smctCtrl.Name.Split('_');
                        // The ID is the text after the last underscore in the checkbox name.
                        m_strSelectedProducts = m_strSelectedProducts + "|" + strColumnIDs[strColumnIDs.Length - 1];
                    }
                }

                // The closing pipe gives the form that the IndexOf test in SetProductListTable
                // expects.
                if (m_strSelectedProducts.Length > 0) { m_strSelectedProducts += "|"; }
            }
            catch (Exception ex)
            {
                m_strErrorMsg = m_strErrorMsg + "Exception occurred while processing return data:\r\n" + ex.ToString() + "\r\n";
            }
        }




        // Define events of embedded dialog parts

        private void DlgSelectProducts_Shown(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// The button's DialogResult is Retry, so a click closes the dialog with Retry; this
        /// handler only clears the inherited confirmation flag first.
        /// </summary>
        private void button_Refresh_Click(object sender, EventArgs e)
        {
            m_bConfirmDlgClosing = false;
        }

        private void productTitle_MouseClick(object sender, System.EventArgs e)
        {
            // Only a Control has a Name to read the row prefix from.
            if (!(sender is System.Windows.Forms.Control)) { return; }

            try
            {
                // E.g. "Row4_richTextBox_Title" gives the prefix "Row4", which matches the
                // checkbox named "Row4_ProdSelectCheckbox_<id>".
                string[] strColumnIDs = ((System.Windows.Forms.Control)sender).Name.Split('_');
                string strControlPrefix = strColumnIDs[0];

                foreach (System.Windows.Forms.Control smctCtrl in tableLayoutPanel_ProductList.Controls)
                {
                    if (smctCtrl is IPCheckBox && smctCtrl.Name.StartsWith(strControlPrefix + "_ProdSelectCheckbox_"))
                    {
                        IPCheckBox smctCheckbox = (IPCheckBox)smctCtrl;
                        // A disabled checkbox is never toggled by a title click.
                        if (smctCheckbox.Enabled == false) continue;
                        else
                        {
                            if (smctCheckbox.Checked == true) smctCheckbox.Checked = false;
                            else smctCheckbox.Checked = true;
                        }
                    }
                }
            }
            catch
            {
            }
        }

        private void linkLabel_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
        {
            // Determine which link was clicked within the LinkLabel.
            System.Windows.Forms.LinkLabel.Link link = e.Link;
            
            // Marking the link visited changes its colour even when the URL turns out to be
            // unusable.
            link.Visited = true; // Change the color of the link text by setting the LinkVisited property to true.
            
            // Only a trimmed absolute http or https URL is opened; anything else, including an
            // empty one, shows a message.
            string targetURL = link.LinkData as string;
            Uri targetUri;
            if (string.IsNullOrEmpty(targetURL) == true
                || Uri.TryCreate(targetURL.Trim(), UriKind.Absolute, out targetUri) == false
                || (targetUri.Scheme != Uri.UriSchemeHttp && targetUri.Scheme != Uri.UriSchemeHttps))
            {
                MessageBox.Show("Release Notes documentation for this product is not available at this time.");
                return;
            }

            // Hands the URL to the shell, which opens it in the default browser.
            Process.Start(targetUri.AbsoluteUri); // Call the Process.Start method to open the default browser with a URL
        }

        private void tableLayoutPanel_ProductList_MouseEnter(object sender, EventArgs e)
        {
            // Takes focus whenever the pointer enters the list, away from whichever control had
            // it.
            tableLayoutPanel_ProductList.Focus();
        }


        private void DlgSelectProducts_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

        private void DlgSelectProducts_KeyDown(object sender, KeyEventArgs e)
        {
            // KeyPreview is set, so the form sees F5 before the focused control does. F5 closes
            // with the same Retry result as the Refresh button, after clearing the inherited
            // closing message.
            if (e.KeyCode == System.Windows.Forms.Keys.F5)
            {
                m_strMsg_FormClosing = "";
                DialogResult = DialogResult.Retry;
                Close();
            }
        }
        
	protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);
        }

        /// <summary>
        /// Rewrites every WM_SETFOCUS message as WM_KILLFOCUS before the base RichTextBox sees it,
        /// so the box never keeps focus or shows a caret.
        /// </summary>
        private class ViewOnlyRichTextBox : RichTextBox
        {
            private const int WM_SETFOCUS = 0x0007;
            private const int WM_KILLFOCUS = 0x0008;

            protected override void WndProc(ref Message m)
            {
                // Other messages pass through unchanged.
                if (m.Msg == WM_SETFOCUS)
                    m.Msg = WM_KILLFOCUS;
                base.WndProc(ref m);
            }
        }
    }
}
