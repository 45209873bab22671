/*
 * Shows a progress page for several products being downloaded and installed, driven by status
 * messages that another process sends to the window. The host sets the public fields and calls
 * InitDialogInstance. That call parses m_strProductsInfo into m_listProducts, builds one
 * ProductProgressTable row per product, and records each product's row in m_listIDsAndRows.
 * WM_COPYDATA messages then reach ProcessCopyDataMsg, which decodes pipe-delimited key=value
 * pairs, finds the product row by ID and moves it through download and install states. The Cancel
 * link runs ProcessCancellation, which marks unstarted products and then their dependants as
 * cancelled, may write a notify file, and hides cancelling.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.Threading;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI
{
    public partial class DlgDownloadAndInstallProgress2 : Dlg_Template
    {
        /// <summary>
        /// One product parsed from a bracketed section of m_strProductsInfo; every field starts
        /// empty and holds the raw text after '=' on its key line.
        /// </summary>
        private struct structProductInfoItem
        {
            /// <summary>
            /// Matched case-insensitively against the ProductID of incoming messages and against
            /// other products' CancelledWith; an entry is kept only if both this and strName are
            /// non-empty.
            /// </summary>
            public string strID;
            public string strName;
            public string strDownloadSize;
            /// <summary>
            /// Passed to the ProductProgressTable created for this product in SetProductListTable.
            /// </summary>
            public string strInitialStatus;
            /// <summary>
            /// ID of another product. While this is set, the product is skipped in the first
            /// cancellation pass and is cancelled only if that other product ends up cancelled.
            /// </summary>
            public string strCancelledWith;
        }
        /// <summary>
        /// Filled by ParseProductInfo in section order; its Count is the total that
        /// ProductsCanBeCancelled compares install counts against.
        /// </summary>
        private List<structProductInfoItem> m_listProducts = null;

        /// <summary>
        /// Links a product to the table row holding its ProductProgressTable, so messages and
        /// cancellation can go from ID to row and from row to product.
        /// </summary>
        private struct structProductInfoAndRow
        {
            public int iRow;
            public structProductInfoItem ProductInfo;
        }
        /// <summary>
        /// Appended by SetProductListTable; product rows start at 1 because row 0 holds the
        /// separator. Every lookup scans it linearly and keeps the last match.
        /// </summary>
        private List<structProductInfoAndRow> m_listIDsAndRows = null;

        //////////////////////////////////////////////////
        // Constants
        //

        //
        // Constants shared by control names
        //
        private const string CONTROL_NAME_PRODUCT_PANEL = "tableLayoutPanel_Product_";
        private const string CONTROL_NAME_PRODUCT_NAME_LABEL = "label_ProductName_";
        /// <summary>
        /// Names given to the icon and label that SetCurrentStatus recreates in
        /// tableLayoutPanel_CurStatus.
        /// </summary>
        private const string CONTROL_NAME_CURRENT_STATUS_ICON = "pictureBox_CurrentStatus";
        private const string CONTROL_NAME_CURRENT_STATUS_LABEL = "label_CurrentStatus"; 

        //
        // Constants for on-the-fly adding product status controls
        //

        // Product table where Product title and tableLayout row for progress in the same cell 
        private const string CONTROL_NAME_PRODUCT_NAME_PANEL = "tableLayoutPanel_ProductName_";
        private const string CONTROL_NAME_PRODUCT_CURRENT_STEP_LABEL = "label_ProductCurrentStep_";
        private const string CONTROL_NAME_PRODUCT_DOWNLOAD_SIZE = "label_DownloadSize_";
        private const string CONTROL_NAME_PRODUCT_INITIAL_PROGRESS_STATUS = "label_InitialProgressStatus_";

        private const string CONTROL_NAME_PRODUCT_PROGRESS_PANEL = "tableLayoutPanel_ProductProgress_";
        private const string CONTROL_NAME_DOWNLOAD_PROGRESS_BAR = "progressBar_Download_";
        private const string CONTROL_NAME_PROGRESS_SEPARATOR = "label_ProgressSeparator_";
        private const string CONTROL_NAME_INSTALL_PROGRESS_BAR = "progressBar_Install_";
        private const string CONTROL_NAME_INSTALL_PROGRESS_LABEL = "label_InstallProgress_";
        private const string CONTROL_NAME_DOWNLOAD_END_LABEL = "label_DownloadFinished_";
        private const string CONTROL_NAME_INSTALL_RESULT_PANEL = "tableLayoutPanel_InstallResult_";
        private const string CONTROL_NAME_INSTALL_RESULT_ICON = "pictureBox_InstallResult_";
        private const string CONTROL_NAME_INSTALL_RESULT_LABEL = "label_InstallResult_";

        //////////////////////////////////////////////////
        // Variables of UI based on external data
        //

        // One guaranteed display
        private IPLabel label_Explanation;

        // Single line at ProductStatus section
        private TableLayoutPanel tableLayoutPanel_CurStatus;
        /// <summary>
        /// Given in pixels rather than points; also the base for the bold font of the empty-list
        /// message.
        /// </summary>
        private Font fontOverallStatus = new Font("Tahoma", 12, FontStyle.Italic, GraphicsUnit.Pixel, 0);
        /// <summary>
        /// Gray text color for the non-highlighted status line; alpha 255 makes it opaque.
        /// </summary>
        private Color colorOverallStatus = Color.FromArgb(255, 134, 142, 147);

        // Multiple lines at ProductList section
        private TableLayoutPanel tableLayoutPanel_ProductList;

        // Variables for InitDialogInstance
        public Boolean m_bProductInstallationCancelSupported = false;
        /// <summary>
        /// Becomes label_Explanation's text in InitDialogInstance.
        /// </summary>
        public string m_strExplanation = "";
        /// <summary>
        /// Path of a file that ProcessCancellation creates, holding one empty line, after the user
        /// confirms cancelling; left empty, no file is written.
        /// </summary>
        public string m_strCancelNotifyFile = "";
        /// <summary>
        /// Lines of bracketed section headers and Key=Value pairs read by ParseProductInfo; it must
        /// be set before InitDialogInstance runs.
        /// </summary>
        public string m_strProductsInfo = "";

        public string m_strQueued = "Queued";
        /// <summary>
        /// Default captions used when a message carries no caption of its own: Downloading for
        /// DownloadBegin, Installing for InstallBegin, and Cancelled for DownloadCancel and for
        /// rows marked cancelled.
        /// </summary>
        public string m_strDownloading = "Downloading";
        public string m_strInstalling = "Installing";
        public string m_strCancelled = "Cancelled";

        //////////////////////////////////////////////////
        // Basic part
        //

        public DlgDownloadAndInstallProgress2()
        {
            // Must run first, because it creates the table panels that SetCurrentStatus at the end
            // of the constructor writes into.
            InitializeComponent();

            //////////////////////////////////////////////////
            // Generate child component list for dynamically generated products
            //
            m_listProducts = new List<structProductInfoItem>();
            // Both lists exist empty from construction, so later code can add to them or scan them
            // without null checks even if InitDialogInstance never ran.
            m_listIDsAndRows = new List<structProductInfoAndRow>();

            //////////////////////////////////////////////////
            // Initialize member variables
            //
            m_bProductInstallationCancelSupported = false;
            m_strExplanation = "";
            m_strCancelNotifyFile = "";
            m_strProductsInfo = "";

            m_strQueued = "Queued";
            m_strDownloading = "Downloading";
            m_strInstalling = "Installing";
            m_strCancelled = "Cancelled";

            // Don't remove this
            SetCurrentStatus("", false);
        }

        /// <summary>
        /// Turns m_strProductsInfo into m_listProducts. A line starting with '[' starts a new
        /// section and commits the pending product if it has both ID and Name; other lines split at
        /// the first '=' and are matched case-insensitively against five keys. For example
        /// "[A]\nID=p1\nName=Alpha\n[B]\nID=p2" adds only p1, because p2 never gets a Name. Returns
        /// false only for empty input or an exception; true does not mean any product was added.
        /// </summary>
        private Boolean ParseProductInfo()
        {
            int iPos = 0;
            int iEntry = 0;
            int iValid = 0;
            string strTag = "";
            string strData = "";

            if(string.IsNullOrEmpty(m_strProductsInfo))
            {
                return false;
            }

            try
            {
                structProductInfoItem newProductInfo;

                char[] sepChars = new char[]{'\r','\n'};
                // Splitting on both '\r' and '\n' with empty entries removed accepts CRLF and LF
                // line endings alike; lines are not trimmed, so a leading space makes a key
                // unrecognized.
                string[] ProductsInfoArr = m_strProductsInfo.Split(sepChars, StringSplitOptions.RemoveEmptyEntries);

                iEntry = 0;
                iValid = 0;

                newProductInfo.strID = "";
                newProductInfo.strName = "";
                newProductInfo.strDownloadSize = "";
                newProductInfo.strInitialStatus = "";
                newProductInfo.strCancelledWith = "";

                foreach(string strAssign in ProductsInfoArr)
                {
                    strTag = "";
                    strData = "";

                    if(strAssign.StartsWith("[")==true)
                    {
                        iEntry = iEntry + 1;

                        // A header with nothing pending, such as the first one, adds nothing; the
                        // bracketed text itself is never read.
                        if(newProductInfo.strID.Length!=0 && newProductInfo.strName.Length!=0)
                        {
                            m_listProducts.Add(newProductInfo);

                            iValid = iValid + 1;

                            newProductInfo.strID = "";
                            newProductInfo.strName = "";
                            newProductInfo.strDownloadSize = "";
                            newProductInfo.strInitialStatus = "";
                            newProductInfo.strCancelledWith = "";
                        }
                    }
                    else
                    {
                        iPos = strAssign.IndexOf("=");

                        // A line with no '=' counts as a key with an empty value, so a bare "Name"
                        // line clears strName.
                        if( iPos < 0 )
                        {
                            strTag = strAssign;
                            strData = "";
                        }
                        else if( iPos == 0 )
                        {
                            // Skip; no tag
                        }
                        else
                        {
                            // Everything before the first '=' is the key and everything after it
                            // is the value, so "Name=A=B" gives key Name and value "A=B"; a
                            // trailing '=' leaves the value empty.
                            strTag = strAssign.Substring(0, iPos);

                            if( strAssign.Length > ( iPos+1 ) )
                            {
                                strData = strAssign.Substring(iPos+1);
                            }
                            else
                            {
                                // Nothing after "="
                            }
                        }

                        // The key checks are independent ifs, and a key repeated within one
                        // section overwrites the earlier value.
                        if(0==string.Compare(strTag, "ID", true))
                        {
                            newProductInfo.strID = strData;
                        }

                        if(0==string.Compare(strTag, "Name", true))
                        {
                            newProductInfo.strName = strData;
                        }

                        if(0==string.Compare(strTag, "DownloadSize", true))
                        {
                            newProductInfo.strDownloadSize = strData;
                        }

                        if(0==string.Compare(strTag, "InitialStatus", true))
                        {
                            newProductInfo.strInitialStatus = strData;
                        }

                        if(0==string.Compare(strTag, "CancelledWith", true))
                        {
                            newProductInfo.strCancelledWith = strData;
                        }
                    }
                }

                // The last section has no following header, so it is committed here under the same
                // ID-and-Name rule.
                if(newProductInfo.strID.Length!=0 && newProductInfo.strName.Length!=0)
                {
                    m_listProducts.Add(newProductInfo);
                    iValid = iValid + 1;
                }
            }
            catch(Exception e)
            {
                // The text accumulates in the inherited m_strErrorMsg and is shown at once in a
                // message box.
                m_strErrorMsg += "Exception occurred while reading product info data:\r\n" + e.ToString() + "\r\n";

                MessageBox.Show( m_strErrorMsg );

                // Don't make it valid
                return false;
            }

            // Valid
            return true;
        }

        // Based on m_listProducts
        private void SetProductListTable()
        {
            // Rebuilds the list from scratch by clearing the panel's controls first. A null or
            // empty m_listProducts leaves a single bold "not available" label in row 0.
            tableLayoutPanel_ProductList.Controls.Clear();

            // No data or empty product info
            if(m_listProducts==null)
            {
                Label lblEmptyInfo = new Label();
                lblEmptyInfo.AutoSize = true;
                lblEmptyInfo.Dock = DockStyle.Fill;
                lblEmptyInfo.Text = "Product info is not available.";
                lblEmptyInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                lblEmptyInfo.Font = new Font(fontOverallStatus, FontStyle.Bold);

                tableLayoutPanel_ProductList.Controls.Add(lblEmptyInfo, 0, 0);

                return;
            }

            if(m_listProducts.Count==0)
            {
                Label lblEmptyInfo = new Label();
                lblEmptyInfo.AutoSize = true;
                lblEmptyInfo.Dock = DockStyle.Fill;
                lblEmptyInfo.Text = "Product info is not available.";
                lblEmptyInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                lblEmptyInfo.Font = new Font(fontOverallStatus, FontStyle.Bold);

                tableLayoutPanel_ProductList.Controls.Add(lblEmptyInfo, 0, 0);

                return;
            }

            try
            {
                // Right padding reserves room for the vertical scroll bar so product rows do not
                // sit under it once the list overflows; horizontal scrolling is switched off.
                tableLayoutPanel_ProductList.Padding = new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);
                tableLayoutPanel_ProductList.AutoScroll = true;
                tableLayoutPanel_ProductList.VerticalScroll.Enabled = true;
                tableLayoutPanel_ProductList.VerticalScroll.Visible = true;
                tableLayoutPanel_ProductList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_ProductList.HorizontalScroll.Visible = false;
                tableLayoutPanel_ProductList.ColumnStyles.Clear();
                tableLayoutPanel_ProductList.ColumnCount = 1;

                tableLayoutPanel_ProductList.RowStyles.Clear();
                // Rows and styles are reset to zero, replacing the two fixed-height designer rows,
                // so each row added below is counted and gets an AutoSize style.
                tableLayoutPanel_ProductList.RowCount = 0;

                // Row counter; separator line using label at the top
                int iSetRow = 0;

                // For products
                foreach(structProductInfoItem ProductInfo in m_listProducts)
                {
                    // Only before the first product: a 2-pixel sunken label in row 0 draws a
                    // separator line across the top of the list.
                    if(iSetRow==0)
                    {
                        tableLayoutPanel_ProductList.RowCount = tableLayoutPanel_ProductList.RowCount + 1;
                        tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                        Label lblProductSeparator = new Label();

                        lblProductSeparator.Name = "Row"+iSetRow+"_column1separator";
                        // May not be shown until set height maximum
                        lblProductSeparator.BorderStyle = BorderStyle.Fixed3D;
                        lblProductSeparator.Size = new System.Drawing.Size(tableLayoutPanel_ProductList.Size.Width-SystemInformation.VerticalScrollBarWidth, 2);
                        lblProductSeparator.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                        lblProductSeparator.Dock = System.Windows.Forms.DockStyle.Fill;

                        lblProductSeparator.BackColor = System.Drawing.Color.White;
                        lblProductSeparator.ForeColor = SystemColors.ControlText;

                        lblProductSeparator.Cursor = System.Windows.Forms.Cursors.Default;
                        lblProductSeparator.TabStop = false;

                        tableLayoutPanel_ProductList.Controls.Add( lblProductSeparator, 0, iSetRow);

                        iSetRow = iSetRow + 1;
                    }


                    tableLayoutPanel_ProductList.RowCount = tableLayoutPanel_ProductList.RowCount + 1;
                    tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    // Each product gets its own ProductProgressTable, started from its Name and
                    // InitialStatus, in the single column of the next row.
                    ProductProgressTable progress = new ProductProgressTable(iSetRow, ProductInfo.strName, ProductInfo.strInitialStatus);
                    tableLayoutPanel_ProductList.Controls.Add(progress, 0, iSetRow);

                    // Follow this row/column while receiving status message
                    structProductInfoAndRow IDAndRow;
                    IDAndRow.iRow = iSetRow;
                    IDAndRow.ProductInfo = ProductInfo;
                    // Recording the row here is what lets ProcessCopyDataMsg and
                    // ProcessCancellation find the control again by product ID; entries are only
                    // appended, never cleared.
                    m_listIDsAndRows.Add(IDAndRow);
                    
                    iSetRow = iSetRow + 1;
                }

                // A final AutoSize row holding a one-space label ends the table. With 3 products
                // the layout becomes row 0 separator, rows 1 to 3 products, row 4 this label, and
                // RowCount 5.
                tableLayoutPanel_ProductList.RowCount = tableLayoutPanel_ProductList.RowCount + 1;
                tableLayoutPanel_ProductList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                Label lblHeightAdjuster = new Label();
                lblHeightAdjuster.Name = "Row"+iSetRow+"_ProductName";
                lblHeightAdjuster.AutoSize = true;
                lblHeightAdjuster.Dock = DockStyle.Fill;
                lblHeightAdjuster.Size = new System.Drawing.Size( 0, 0 );

                lblHeightAdjuster.Font = new Font("Tahoma", 8, FontStyle.Regular, GraphicsUnit.Pixel, 0);

                lblHeightAdjuster.Text = " ";
                lblHeightAdjuster.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                lblHeightAdjuster.TabStop = false;

                tableLayoutPanel_ProductList.Controls.Add(lblHeightAdjuster, 0, iSetRow);

                iSetRow = iSetRow + 1;
            }
            catch(Exception e)
            {
                // Failures while building rows are only appended to m_strErrorMsg; no message box
                // is shown, and rows added before the failure stay.
                m_strErrorMsg += "Exception occurred while loading data into product list table:\r\n" + e.ToString() + "\r\n";
            }
        }

        
        //////////////////////////////////////////////////
        // Received data processing
        //

        private void ProcessCopyDataMsg(string strData)
        {
            // Applies one status message to the dialog; empty data is ignored.
            if(string.IsNullOrEmpty(strData))
            {
                return;
            }

            // Product list layout is suspended for the whole update; the finally block resumes it
            // even after the early returns below.
            tableLayoutPanel_ProductList.SuspendLayout();

            try
            {
                // Keys must match exactly as sent, since ParseStatusData uses the dictionary's
                // default case-sensitive comparer; the values compared below, such as StatusType,
                // ignore case.
                Dictionary<string,string> MsgData = ParseStatusData(strData);

                string strType = "";
                string strTarget = "";
                string strDetail = "";

                // Without a StatusType key nothing changes, not even the current status line.
                if(!MsgData.TryGetValue("StatusType", out strType))
                {
                    return;
                }

                // For current status
                if(MsgData.TryGetValue("DetailMsg", out strDetail))
                {
                    // DetailMsg updates the overall status line before the product lookup, so it
                    // takes effect even when ProductID is missing or unknown.
                    SetCurrentStatus( strDetail, false );
                }

                // For target row of table
                ProductProgressTable progress = null;

                // A message with no ProductID stops here, after any DetailMsg update.
                if(MsgData.TryGetValue("ProductID", out strTarget))
                {
                    int iTargetRow = -1;

                    // Linear search for ID and row pair
                    foreach(structProductInfoAndRow IDAndRow in m_listIDsAndRows)
                    {
                        // The loop does not stop at the first hit, so when IDs are duplicated the
                        // last recorded row wins.
                        if(0==string.Compare(IDAndRow.ProductInfo.strID, strTarget, true))
                        {
                            iTargetRow = IDAndRow.iRow;
                        }
                    }
                    
                    // With no match the row stays -1, and the message is dropped, either by the
                    // type check below or by the outer catch.
                    Control con = tableLayoutPanel_ProductList.GetControlFromPosition (0, iTargetRow);

                    if(con is ProductProgressTable)
                    {
                        progress = (ProductProgressTable)con;
                    }
                    // Control doen't exist
                    else
                    {
                        return;
                    }

                }
                // Not target product
                else
                {
                    return;
                }

                // None is selected
                if(progress == null)
                {
                    return;
                }
                    
                // StatusType selects at most one of the blocks below, because each compares the
                // same single value. DownloadBegin switches the row to download mode at 0 percent;
                // its caption override is read from the InstallBeginCaption key.
                if( 0==string.Compare(strType, "DownloadBegin", true) && progress != null )
                {
                    string strCaption = "";

                    if(MsgData.TryGetValue("InstallBeginCaption", out strDetail))
                    {
                        strCaption = strDetail;
                    }
                    else
                    {
                        strCaption = m_strDownloading;
                    }

                    progress.StatusCaption = strCaption;
                    progress.StatusIcon = null;
                    progress.ProgressType = ProductProgressTable.ProgressTypes.TYPE_DOWNLOAD;
                    progress.ProductState = ProductProgressTable.ProductStates.STATE_DOWNLOADING;
                    progress.Progress = 0;
                }


                if( 0==string.Compare(strType, "DownloadProgress", true) && progress != null 
                    && 
                    MsgData.TryGetValue("DownloadProgress", out strDetail) )
                {
                    try
                    {
                        // The percentage goes straight to the row's Progress. A value that is not
                        // an integer makes Convert.ToInt32 throw, and the empty catch leaves the
                        // bar unchanged.
                        int iProgress = Convert.ToInt32(strDetail);

                        progress.Progress = iProgress;
                    }
                    catch
                    {
                    }
                }

                if( 0==string.Compare(strType, "DownloadCancel", true) && progress != null )
                {
                    // On DownloadCancel only the caption changes; the row's ProductState stays as
                    // it was for the counts used in cancelling.
                    if(MsgData.TryGetValue("DownloadCancelCaption", out strDetail))
                    {
                        progress.StatusCaption = strDetail;
                    }
                    else
                    {
                        progress.StatusCaption = m_strCancelled;
                    }
                }

                if( 0==string.Compare(strType, "DownloadEnd", true) && progress != null )
                {
                    // DownloadEnd always sets STATE_DOWNLOADED, whatever the result. Success adds
                    // the blue check icon with "Downloaded"; Cancel and Fail set captions without
                    // an icon. Any other or missing result leaves the caption empty unless
                    // DownloadResultCaption supplies one, which overrides in every case.
                    string strCaption = "";
                    Bitmap bmpIcon = null;

                    if(MsgData.TryGetValue("DownloadResult", out strDetail))
                    {
                        if(0==string.Compare(strDetail, "Success", true))
                        {
                            bmpIcon = Resources.I_Complete_Blue_14px;
                            strCaption = "Downloaded";
                        }
                        if(0==string.Compare(strDetail, "Cancel", true))
                        {
                            strCaption = "Cancelled";
                        }
                        if(0==string.Compare(strDetail, "Fail", true))
                        {
                            strCaption = "Download failed";
                        }
                    }

                    if(MsgData.TryGetValue("DownloadResultCaption", out strDetail))
                    {
                        strCaption = strDetail;
                    }

                    progress.StatusCaption = strCaption;
                    progress.StatusIcon = bmpIcon;
                    progress.ProductState = ProductProgressTable.ProductStates.STATE_DOWNLOADED;
                }

                if( 0==string.Compare(strType, "InstallBegin", true) && progress != null )
                {
                    int iSeconds = 0;

                    // TimeSecs is optional; a missing, empty or non-numeric value leaves iSeconds
                    // at 0, which skips the timed progress thread below.
                    if( MsgData.TryGetValue("TimeSecs", out strDetail) && !string.IsNullOrEmpty(strDetail) )
                    {
                        try
                        {
                            iSeconds = Convert.ToInt32(strDetail);
                        }
                        catch
                        {
                            iSeconds = 0;
                        }
                    }

                    string strCaption = "";

                    if(MsgData.TryGetValue("InstallBeginCaption", out strDetail))
                    {
                        strCaption = strDetail;
                    }
                    else
                    {
                        strCaption = m_strInstalling;
                    }

                    progress.StatusCaption = strCaption;
                    progress.StatusIcon = null;
                    progress.ProgressType = ProductProgressTable.ProgressTypes.TYPE_INSTALL;
                    progress.ProductState = ProductProgressTable.ProductStates.STATE_INSTALLING;
                    progress.Progress = 0;

                    // For a positive duration a new thread runs
                    // DlgDownloadAndInstallProgressThread.StartTimedProgress with this row and the
                    // seconds, so TimeSecs=90 passes 90; the handler does not wait for that
                    // thread.
                    if(iSeconds>0)
                    {
                        Thread ProgressThread = new Thread( DlgDownloadAndInstallProgressThread.StartTimedProgress );
                        ProgressThread.Start( new DlgDownloadAndInstallProgressThread.ProgressData{ ProgressTable= progress, nTimeSeconds= iSeconds } );
                    }
                }

                if( 0==string.Compare(strType, "InstallProgress", true) && progress != null 
                    && 
                    MsgData.TryGetValue("InstallProgress", out strDetail) )
                {
                    try
                    {
                        // InstallProgress follows the same rules as DownloadProgress, feeding the
                        // same Progress property, now in install mode.
                        int iProgress = Convert.ToInt32(strDetail);

                        progress.Progress = iProgress;
                    }
                    catch
                    {
                    }
                }

                if( 0==string.Compare(strType, "InstallEnd", true) && ( progress != null ) )
                {
                    string strResult = "";
                   
                    Bitmap bmpIcon = null;

                    // These defaults apply when InstallResult is missing or unrecognized: this
                    // caption, no icon and STATE_INSTALLED.
                    string strCaption = "Unknown installation result";

                    // Only Fail moves the row to STATE_FAILED. Cancel, FinishedWithErrors and
                    // FinishedWithWarnings keep STATE_INSTALLED, so they count as finished
                    // installs when deciding whether cancelling is still possible.
                    ProductProgressTable.ProductStates iCurState = ProductProgressTable.ProductStates.STATE_INSTALLED;

                    if(MsgData.TryGetValue("InstallResult", out strResult))
                    {
                        if(0==string.Compare(strResult, "Success", true))
                        {
                            // Success is the only result that gets an icon, the green check.
                            bmpIcon = Resources.I_Complete_Green_14px;
                            strCaption = "Installed";
                        }
                        if(0==string.Compare(strResult, "FinishedWithErrors", true))
                        {
                            strCaption = "Installed with errors";
                        }
                        if(0==string.Compare(strResult, "FinishedWithWarnings", true))
                        {
                            strCaption = "Installed with warnings";
                        }
                        if(0==string.Compare(strResult, "Cancel", true))
                        {
                            strCaption = "Installation cancelled";
                        }
                        if(0==string.Compare(strResult, "Fail", true))
                        {
                            iCurState = ProductProgressTable.ProductStates.STATE_FAILED;
                            strCaption = "Installation failed";
                        }
                    }

                    // InstallResultCaption overrides whichever caption the result chose.
                    if(MsgData.TryGetValue("InstallResultCaption", out strDetail))
                    {
                        strCaption = strDetail;
                    }

                    progress.StatusCaption = strCaption;
                    progress.StatusIcon = bmpIcon;
                    progress.ProductState = iCurState;
                }

                // For invalidate
                progress.Refresh();

                // Hide cancelling once nothing is left to cancel
                if(linkLabel_Cancel.Visible && linkLabel_Cancel.Enabled)
                {
                    // Runs only while the Cancel link is still shown and enabled. When the new
                    // states leave nothing that can be cancelled, the link and the control box are
                    // hidden.
                    int iQueued = 0;
                    int iDownloadStarted = 0;
                    int iDownloadFinished = 0;
                    int iInstallStarted = 0;
                    int iInstallFinished = 0;

                    GetProductCountByStatus(
                        ref iQueued,
                        ref iDownloadStarted,
                        ref iDownloadFinished,
                        ref iInstallStarted,
                        ref iInstallFinished);

                    if( !ProductsCanBeCancelled(
                        iQueued,
                        iDownloadStarted,
                        iDownloadFinished,
                        iInstallStarted,
                        iInstallFinished) )
                    {
                        DisableCancelling();
                    }
                }
            }
            catch
            {
            }
            finally
            {
                tableLayoutPanel_ProductList.ResumeLayout();
            }
        }

        // Informatino about current state
        private void GetProductCountByStatus(
            ref int iNumQueued,
            ref int iNumDownloadStarted,
            ref int iNumDownloadFinished,
            ref int iNumInstallStarted,
            ref int iNumInstallFinished)
        {
            // The five counters are reset first, so the ref arguments need no particular value on
            // entry. Rows in STATE_CANCELLED or STATE_FAILED fall into no counter, so the totals
            // can add up to less than the product count.
            iNumQueued = 0;
            iNumDownloadStarted = 0;
            iNumDownloadFinished = 0;
            iNumInstallStarted = 0;
            iNumInstallFinished = 0;

            // For target row of table
            ProductProgressTable progress = null;

            // Every row of the product list is checked; the separator and closing label rows fail
            // the type check below and are skipped.
            for(int iTargetRow = 0 ; iTargetRow < tableLayoutPanel_ProductList.RowCount ; iTargetRow++ )
            {
                Control con = tableLayoutPanel_ProductList.GetControlFromPosition (0, iTargetRow);

                if(con is ProductProgressTable)
                {
                    progress = (ProductProgressTable)con;
                }
                // Not the figure Control
                else
                {
                    continue;
                }

                if(progress.ProductState == ProductProgressTable.ProductStates.STATE_QUEUED)
                {
                    iNumQueued = iNumQueued +1;
                }
                if(progress.ProductState == ProductProgressTable.ProductStates.STATE_INSTALLING)
                {
                    iNumInstallStarted = iNumInstallStarted +1;
                }
                if(progress.ProductState == ProductProgressTable.ProductStates.STATE_INSTALLED)
                {
                    iNumInstallFinished = iNumInstallFinished +1;
                }
                if(progress.ProductState == ProductProgressTable.ProductStates.STATE_DOWNLOADING)
                {
                    iNumDownloadStarted = iNumDownloadStarted +1;
                }
                if(progress.ProductState == ProductProgressTable.ProductStates.STATE_DOWNLOADED)
                {
                    iNumDownloadFinished =iNumDownloadFinished +1;
                }
            }
        }

        
        //////////////////////////////////////////////////
        // Process for new controls
        //

        private void SetCurrentStatus( string strCaption, Boolean bHighLight )
        {
            // Replaces the one-line status area instead of editing it: old controls are removed
            // and a new layout is built on each call.
            tableLayoutPanel_CurStatus.SuspendLayout();

            tableLayoutPanel_CurStatus.Controls.Clear();


            // Highlighted mode shows the spinner resource centered in a 30-pixel column beside
            // white text, both on the same dark blue background; plain mode is one auto-sized
            // column of gray text on white.
            if(bHighLight)
            {
                Color StatusBackColor = Color.FromArgb( 5, 63, 95 );

                tableLayoutPanel_CurStatus.ColumnStyles.Clear();
                tableLayoutPanel_CurStatus.ColumnCount = 2;
                ColumnStyle cStatus_Column1 = new ColumnStyle(SizeType.Absolute, 30);
                tableLayoutPanel_CurStatus.ColumnStyles.Add(cStatus_Column1);
                tableLayoutPanel_CurStatus.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));

                Bitmap StatusProgressImage = Resources.loading_spin_21_gif;

                PictureBox pictureStatusImg = new PictureBox();
                pictureStatusImg.Name = DlgDownloadAndInstallProgress2.CONTROL_NAME_CURRENT_STATUS_ICON;
                pictureStatusImg.AutoSize = false;
                pictureStatusImg.Size = new System.Drawing.Size(21, 21);
                pictureStatusImg.Dock = System.Windows.Forms.DockStyle.Fill;

                pictureStatusImg.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                pictureStatusImg.TabIndex = 0;
                pictureStatusImg.TabStop = false;

                pictureStatusImg.BackColor = StatusBackColor;
                pictureStatusImg.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage;
                pictureStatusImg.Image = StatusProgressImage;

                Label lblStatus = new Label();
                lblStatus.Name = DlgDownloadAndInstallProgress2.CONTROL_NAME_CURRENT_STATUS_LABEL;
                lblStatus.AutoSize = true;
                lblStatus.Dock = System.Windows.Forms.DockStyle.Fill;
                lblStatus.Size = new System.Drawing.Size(0, 0);
                lblStatus.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                lblStatus.TabStop = false;

                lblStatus.Font = this.fontOverallStatus; 

                lblStatus.BackColor = StatusBackColor;
                lblStatus.ForeColor = Color.White;

                lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                lblStatus.Text = strCaption;

                tableLayoutPanel_CurStatus.Controls.Add( pictureStatusImg, 0, 0);
                tableLayoutPanel_CurStatus.Controls.Add( lblStatus, 1, 0);
            }
            else
            {

                // Column styles are rebuilt each time because the two modes need different column
                // counts. The constructor's empty call puts the panel into this one-column layout
                // before any message arrives.
                tableLayoutPanel_CurStatus.ColumnStyles.Clear();
                tableLayoutPanel_CurStatus.ColumnCount = 1;
                tableLayoutPanel_CurStatus.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));

                Label lblStatus = new Label();
                lblStatus.Name = DlgDownloadAndInstallProgress2.CONTROL_NAME_CURRENT_STATUS_LABEL;
                lblStatus.AutoSize = true;
                lblStatus.Dock = System.Windows.Forms.DockStyle.Fill;
                lblStatus.Size = new System.Drawing.Size(0, 0);
                lblStatus.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                lblStatus.TabStop = false;

                lblStatus.Font = this.fontOverallStatus; 

                lblStatus.BackColor = Color.White;
                lblStatus.ForeColor = this.colorOverallStatus;

                lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                lblStatus.Text = strCaption;

                tableLayoutPanel_CurStatus.Controls.Add( lblStatus, 0, 0);
            }

            tableLayoutPanel_CurStatus.ResumeLayout();

        }

        /// <summary>
        /// Decides from the counts whether anything is still worth cancelling. The decision uses
        /// only the queued and install counts together with m_listProducts.Count.
        /// </summary>
        private Boolean ProductsCanBeCancelled(int iQueued, int iDownloadStarted, int iDownloadFinished, int iInstallStarted, int iInstallFinished)
        {
            // Install after all downloaded(others are cancelled)
            if( m_bProductInstallationCancelSupported )
            {
                // With per-product install cancelling supported, only finished installs end the
                // chance to cancel. For 3 products with 0 queued, 1 installing and 2 installed, 2
                // >= 3 is false, so cancelling is still offered.
                if( 0==iQueued  && iInstallFinished >= m_listProducts.Count )
                {
                    // Can't cancel
                    return false;
                }
            }
            // Install or failed in progress
            else
            {
                // Without that support an install in progress counts as done: the same 3 products
                // give 2 + 1 >= 3, so cancelling is no longer possible.
                if( 0==iQueued && ( iInstallFinished+iInstallStarted ) >= m_listProducts.Count )
                {
                    // Can't cancel
                    return false;
                }
            }

            // Can cancel
            return true;
        }

        /// <summary>
        /// True only when the row holds a ProductProgressTable in STATE_CANCELLED; any other
        /// control, an empty cell or an exception yields false.
        /// </summary>
        private Boolean ProductIsMarkedAsCancelled(int iProductTableRow)
        {
            // Should be valid product control
            try
            {
                Control con = tableLayoutPanel_ProductList.GetControlFromPosition (0, iProductTableRow);

                if( con is ProductProgressTable && ((ProductProgressTable)con).ProductState == ProductProgressTable.ProductStates.STATE_CANCELLED )
                {
                    return true;
                }
            }
            catch
            {
            }

            return false;
        }

        /// <summary>
        /// Cancels a row only if it has not reached installing. Queued, downloading and downloaded
        /// rows become STATE_CANCELLED with the m_strCancelled caption; installing, installed,
        /// failed or already cancelled rows are left alone.
        /// </summary>
        private void MarkProductStatusAsCancelled(int iProductTableRow)
        {
            // Should be valid product control
            try
            {
                Control con = tableLayoutPanel_ProductList.GetControlFromPosition (0, iProductTableRow);

                ProductProgressTable progress;

                if( con is ProductProgressTable)
                {
                    progress = (ProductProgressTable)con;

                    // Candidate for marking
                    if( progress.ProductState == ProductProgressTable.ProductStates.STATE_QUEUED
                        || progress.ProductState == ProductProgressTable.ProductStates.STATE_DOWNLOADING 
                        || progress.ProductState == ProductProgressTable.ProductStates.STATE_DOWNLOADED )
                    {   
                        progress.ProductState = ProductProgressTable.ProductStates.STATE_CANCELLED;
                        progress.StatusCaption = m_strCancelled;
                        progress.Refresh();
                    }
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Handles a click on the Cancel link. If the current counts show nothing can be cancelled,
        /// cancelling is disabled without asking. Otherwise the user must answer Yes to the
        /// m_strMsg_FormClosing question, and No leaves everything unchanged.
        /// </summary>
        private void ProcessCancellation()
        {
            // Current status
            int iQueued = 0;
            int iDownloadStarted = 0;
            int iDownloadFinished = 0;
            int iInstallStarted = 0;
            int iInstallFinished = 0;

            GetProductCountByStatus(
                ref iQueued,
                ref iDownloadStarted,
                ref iDownloadFinished,
                ref iInstallStarted,
                ref iInstallFinished);

            // To follow up processing
            Boolean isCancelled = false;

            // To see if current state can be cancelled
            if( ProductsCanBeCancelled(
                iQueued,
                iDownloadStarted,
                iDownloadFinished,
                iInstallStarted,
                iInstallFinished) )
            {
                if( MessageBox.Show(this, m_strMsg_FormClosing, m_strMsgBoxTitle_FormClosing, MessageBoxButtons.YesNo) 
                    == DialogResult.No )
                {
                    return;
                }
            }
            else
            {
                DisableCancelling();
                return;
            }

            // Mark not-started products as cancelled
            for(int iRow = 0 ; iRow < tableLayoutPanel_ProductList.RowCount ; iRow++ )
            {
                // Should be valid product control
                try
                {
                    // Rows with no entry in m_listIDsAndRows, such as the separator and the
                    // closing label, keep a default struct whose null strID makes the check below
                    // skip them.
                    structProductInfoItem ProductInfo;
                    
                    // Linear search for product after row number
                    ProductInfo = new structProductInfoItem();

                    foreach(structProductInfoAndRow IDAndRow in m_listIDsAndRows)
                    {
                        if(IDAndRow.iRow==iRow)
                        {
                            ProductInfo = IDAndRow.ProductInfo;
                        }
                    }

                    // Not empty row of control
                    if(!string.IsNullOrEmpty(ProductInfo.strID) && string.IsNullOrEmpty(ProductInfo.strCancelledWith))
                    {
                        // First pass: only products without CancelledWith are cancelled directly.
                        MarkProductStatusAsCancelled(iRow);
                    }
                }
                catch
                {
                }
            }

            // Dependant product should be cancelled if main product is cancelled
            for(int iRow = 0 ; iRow < tableLayoutPanel_ProductList.RowCount ; iRow++ )
            {
                // Should be valid product control
                try
                {
                    // This second pass runs after the first has settled every main product. A
                    // product with CancelledWith is cancelled only if its main product, found by
                    // case-insensitive ID, is now in STATE_CANCELLED. If B names A and A was
                    // queued, both end cancelled; if A was already installing, B stays as it is
                    // even when queued.
                    structProductInfoItem ProductInfo;
                    
                    // Linear search for product after row number
                    ProductInfo = new structProductInfoItem();

                    foreach(structProductInfoAndRow IDAndRow in m_listIDsAndRows)
                    {
                        if(IDAndRow.iRow==iRow)
                        {
                            ProductInfo = IDAndRow.ProductInfo;
                        }
                    }

                    // Target is dependant product
                    if( !string.IsNullOrEmpty(ProductInfo.strID) && !string.IsNullOrEmpty(ProductInfo.strCancelledWith))
                    {
                        // Find row of main product
                        int iMainProductRow = -1;

                        foreach(structProductInfoAndRow MainIDAndRow in m_listIDsAndRows)
                        {
                            if(0==string.Compare(MainIDAndRow.ProductInfo.strID, ProductInfo.strCancelledWith, true))
                            {
                                // An ID that is not in the list leaves the main row at -1, and the
                                // dependant is left untouched.
                                iMainProductRow = MainIDAndRow.iRow;
                            }
                        }

                        // to make sure
                        if( iMainProductRow >= 0 )
                        {
                            // Target main is cancelled
                            if( ProductIsMarkedAsCancelled(iMainProductRow) )
                            {
                                MarkProductStatusAsCancelled( iRow );
                            }
                        }
                    }
                }
                catch
                {
                }
            }

            // If needed
            if( !string.IsNullOrEmpty(m_strCancelNotifyFile) && !File.Exists(m_strCancelNotifyFile) )
            {
                // The file is created only when a path is set and it does not exist yet, and it
                // holds one empty line. Write errors are ignored, and cancelling is disabled
                // either way.
                try
                {
                    StreamWriter outputfile = new StreamWriter(m_strCancelNotifyFile);

                    outputfile.WriteLine("");

                    outputfile.Close();
                }
                catch
                {
                }
            }

            // After one confirmed cancellation the link is gone, so a second click cannot repeat
            // the process.
            DisableCancelling();
        }

        private void DisableCancelling()
        {
            // Both hides and disables the Cancel link, which is the condition ProcessCopyDataMsg
            // checks, and removes the window's control box.
            linkLabel_Cancel.Enabled = false;
            linkLabel_Cancel.Visible = false;
            linkLabel_Cancel.Refresh();

            ControlBox = false;
            this.Refresh();
        }

        //////////////////////////////////////////////////
        // Utility
        //

        private Dictionary<string,string> ParseStatusData(string strData)
        {
            // Decodes Key=Value pairs separated by '|', where a doubled "||" stands for a literal
            // '|' inside a value. For example
            // "StatusType=DownloadProgress|ProductID=p1|DownloadProgress=40" yields three keys,
            // and "DetailMsg=a||b" yields DetailMsg "a|b". Empty input returns an empty
            // dictionary; an exception returns whatever was collected so far.
            Dictionary<string,string> resMsgData = new Dictionary<string,string>();

            if(string.IsNullOrEmpty(strData))
            {
                return resMsgData;
            }

            try
            {
                // Use safe temporary string for real delimiter
                string strMarker = "@@W~~xH@X";

                // Escaped pipes are swapped for the marker before splitting so they do not act as
                // separators, and they are restored inside each piece below; text that already
                // contains the marker also comes out as '|'.
                strData = strData.Replace("||", strMarker);

                char[] sepChars = new char[]{'|'};

                string[] MsgArr = strData.Split(sepChars, StringSplitOptions.RemoveEmptyEntries);
                string strFromStandard;
                int iPos;

                foreach(string strStandard in MsgArr)
                {
                    // Reset for extra delimiter in the middle of value
                    strFromStandard = strStandard.Replace(strMarker, "|");

                    iPos = strFromStandard.IndexOf("=");
                    // Pieces with no '=' or starting with '=' are dropped. The value is everything
                    // after the first '=', so it may itself contain '='.
                    if( iPos > 0 )
                    {
                        string strTag = strFromStandard.Substring(0, iPos);

                        // +1 for "=" itself
                        string strData2 = strFromStandard.Substring(iPos+1);

                        // For a repeated key the first value is kept and later ones are ignored.
                        if(!resMsgData.ContainsKey(strTag))
                        {     
                            resMsgData.Add(strTag, strData2);
                        }
                    }

                } // End-of foreach(string strStandard in MsgArr)
            }
            catch
            {
            }

            return resMsgData;
        }


        /// <summary>
        /// Must be called after the public fields are set, since it reads m_strProductsInfo and
        /// m_strExplanation. Until it has built the rows, messages find no product and are dropped.
        /// It always returns 0; a failed product parse only leads to the "not available" label.
        /// </summary>
        public int InitDialogInstance()
        {
            int iRet = 0;

            // The inherited template setup runs first so the settings below override it.
            InitTemplateDialogInstance();

            // This progress page shows no navigation buttons and no title close button.
            m_bConfirmDlgClosing = false;
            TitleClose.Enabled = false;
            TitleClose.Visible = false;
            button_Next.Visible = false;
            button_Back.Visible = false;

            //////////////////////////////////////////////////
            // For HideCancelButton/DisableCancelButton as part of progress dialog
            //
            if ( m_bHideCancelButton || m_bDisableCancelButton )
            {
                // When cancelling is hidden or disabled, the closing question text is emptied.
                ControlBox = false;

                // Cannot cancel
                m_strMsg_FormClosing = "";
            }
            else
            {
                ControlBox = false;

                // Next and Back were just hidden, so this holds here and the Cancel link moves 80
                // pixels left; an x of 350, for example, becomes 270.
                if(!button_Next.Visible && !button_Back.Visible)
                {
                    int iX = linkLabel_Cancel.Location.X - 80;
                    int iY = linkLabel_Cancel.Location.Y;
                    linkLabel_Cancel.Location = new Point(iX, iY);
                    linkLabel_Cancel.AutoSize = true;
                }
            }


            //////////////////////////////////////////////////
            // Add into memory
            //


            ParseProductInfo();

            label_Explanation.Text = m_strExplanation;


            // Suspending layout while all rows are added lets the table lay out once at
            // ResumeLayout instead of after every row.
            tableLayoutPanel_ProductList.SuspendLayout();
            SetProductListTable();
            tableLayoutPanel_ProductList.ResumeLayout();

            this.PerformLayout();

            return iRet;
        }


        private void DlgDownloadAndInstallProgress_FormClosing(object sender, FormClosingEventArgs e)
        {
        }

        private void DlgDownloadAndInstallProgress_Shown(object sender, EventArgs e)
        {
        }

        protected override void WndProc(ref Message mWndMsg)
        {
            try
            {
                // 0x004A is WM_COPYDATA, whose lParam points to a COPYDATASTRUCT read here with
                // PtrToStructure. Only messages whose dwData is 25 are read, as a null-terminated
                // string at lpData, and passed to ProcessCopyDataMsg.
                if(0x004A == mWndMsg.Msg)
                {
                    DlgDownloadAndInstallConsts.CopyDataStruct cds = (DlgDownloadAndInstallConsts.CopyDataStruct)Marshal.PtrToStructure(mWndMsg.LParam, typeof(DlgDownloadAndInstallConsts.CopyDataStruct));

                    long lID = (long)cds.dwData;

                    if ( 25L == lID )
                    {
                        string sData = Marshal.PtrToStringAuto(cds.lpData);

                        ProcessCopyDataMsg(sData);
                    }
                }
            }
            catch (Exception exc)
            {
                // Errors while reading a message are swallowed. base.WndProc runs afterwards for
                // every message, including the copy-data ones handled above.
                exc.ToString();
            }

            base.WndProc(ref mWndMsg);
        }


        protected override void linkLabel_Cancel_Click(object sender, System.EventArgs e)
        {
            // The Click and LinkClicked overrides both route to ProcessCancellation.
            ProcessCancellation();
        }

        protected override void linkLabel_Cancel_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            ProcessCancellation();
        }

        /// <summary>
        /// Giving the list focus when the mouse enters lets the mouse wheel scroll it.
        /// </summary>
        private void tableLayoutPanel_ProductList_MouseEnter(object sender, EventArgs e)
        {
            // To get mouse scroll event
            tableLayoutPanel_ProductList.Focus();            
        }

        private void tableLayoutPanel_ProductList_MouseLeave(object sender, EventArgs e)
        {
        }
    }
}
