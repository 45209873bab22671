/*
 * Builds and updates one product's row in the download-and-install dialog: a product name, a
 * rounded progress bar, and a small status table with a percent label, a status caption and a
 * result icon. The ProgressType, Progress, ProductState, StatusCaption and StatusIcon properties
 * only store values, and Refresh pushes them to the child controls. In Refresh, the progress type
 * picks the bar colours and percent text, and the product state picks the caption font and colour
 * and makes finished rows show 100%. DlgDownloadAndInstallProgressThread drives the same Progress
 * setter and Refresh from a worker loop while an install runs.
 */
using System;
using System.Windows;
using System.Windows.Forms;
using System.Drawing;
using Forms = System.Windows.Forms;

namespace Priveren.InstallUI {
    /** This control is the table that holds the information for each product. **/
    public class ProductProgressTable : TableLayoutPanel {
        // Const values.
        #region CONST DEFINITIONS
        private const float PROGRESSBAR_RADIUS = 5.0f;
        /// <summary>
        /// Each prefix gets the row index appended in the constructor, so the controls of different
        /// rows get distinct names.
        /// </summary>
        private const string CONTROL_NAME_PRODUCT_PANEL = "tableLayoutPanel_Product_";
        private const string CONTROL_NAME_STATUS_PANEL = "tableLayoutPanel_Status_";
        private const string CONTROL_NAME_PRODUCT_NAME_LABEL = "label_ProductName_";
        private const string CONTROL_NAME_PRODUCT_STATUS = "label_Status_";
        private const string CONTROL_NAME_PRODUCT_PERCENT_STATUS = "label_Status_";
        private const string CONTROL_NAME_PRODUCT_PROGRESS_BAR = "ProgressBar_";
        private const string CONTROL_NAME_RESULT_ICON = "picturebox_ResultIcon_";
        /// <summary>
        /// Fixed width of the left column, which holds the name and the progress bar. The right
        /// column sizes itself to the status table.
        /// </summary>
        private const int PRODUCTS_TABLE_COLUMN1_WIDTH_PIXELS = 284;
        #endregion

        #region DATA MEMBERS
        // Objects.
        private TableLayoutPanel tableLayoutPanel_Status;
        private Label label_ProductName;
        private IPProgressBar progressbar;
        private Label label_Percent;
        private Label label_Status;
        private PictureBox pictureBox_InstallResult;

        // Images.
        private Bitmap bitmap_Result;

        // Displayed elements.
        private ProductStates CurrentState;
        /// <summary>
        /// These fields back the public properties and are read only by Refresh, so a change shows
        /// on screen only after Refresh is called.
        /// </summary>
        private ProgressTypes CurrentType;
        private int iCurrentProgress;
        private string strCurrentStatus;
        #endregion

        #region GET / SET
        /// <summary>
        /// The stored text goes to the status label on the next Refresh. A null or empty value is
        /// shown as a single space.
        /// </summary>
        public string StatusCaption
        {
            get
            {
                return strCurrentStatus;
            }
            set
            {
                strCurrentStatus = value;
            }
        }
        /// <summary>
        /// Clamps to 0..100, so 150 is stored as 100 and -5 as 0. This keeps the later
        /// progressbar.Value assignment inside the bar's default range.
        /// </summary>
        public int Progress
        {
            get
            {
                return iCurrentProgress;
            }
            set
            {
                if (value < 0)
                {
                    iCurrentProgress = 0;
                }
                else if (value > 100)
                {
                    iCurrentProgress = 100;
                }
                else
                {
                    iCurrentProgress = value;
                }
            }
        }
        /// <summary>
        /// Changing the type resets progress to 0, so a switch from download to install starts the
        /// bar empty. Set Progress after ProgressType, not before.
        /// </summary>
        public ProductProgressTable.ProgressTypes ProgressType {
            get {
                return CurrentType;
            }
            set {
                CurrentType = value;
                iCurrentProgress = 0;
            }
        }
        public ProductProgressTable.ProductStates ProductState
        {
            get
            {
                return CurrentState;
            }
            set
            {
                CurrentState = value;
            }
        }
        /// <summary>
        /// Refresh shows this bitmap, and it disposes it when the state is queued, downloading or
        /// installing. A bitmap passed here should therefore not be used elsewhere afterwards.
        /// </summary>
        public Bitmap StatusIcon
        {
            get
            {
                return bitmap_Result;
            }
            set
            {
                bitmap_Result = value;
            }
        }
        #endregion

        #region CONTROL FONTS
        // UI - Fonts.
        private Font fontProductName = new Font("Tahoma", (float)12, FontStyle.Bold, GraphicsUnit.Pixel, (byte)0);
        private Font fontInitialStatus = new Font("Tahoma", (float)11, FontStyle.Italic, GraphicsUnit.Pixel, (byte)0);
        private Font fontStatus = new Font("Tahoma", (float)11, FontStyle.Regular, GraphicsUnit.Pixel, (byte)0);
        private Font fontFinalStatus = new Font("Tahoma", (float)11, FontStyle.Bold, GraphicsUnit.Pixel, (byte)0);
        private Font fontPercentStatus = new Font("Tahoma", (float)11, FontStyle.Italic, GraphicsUnit.Pixel, (byte)0);
        #endregion

        #region CONTROL COLORS
        // UI - Colors.
        private Color progressBarBorderColor = Color.FromArgb(255, 175, 184, 188);
        private Color progressBarInitialColor = Color.FromArgb(255, 192, 203, 206);
        private Color progressBarInstallColor = Color.FromArgb(255, 113, 174, 58);
        private Color progressBarDownloadColor = Color.FromArgb(255, 44, 177, 198);
        private Color progressBarBackColor = Color.FromArgb(255, 222, 233, 236);
        private Color statusDefaultColor = Color.FromArgb(255, 65, 80, 81);
        private Color statusInitialColor = Color.FromArgb(255, 134, 142, 147);
        private Color statusFailedColor = Color.FromArgb(255, 237, 87, 62);
        #endregion

        #region PUBLIC SECTION
        /// <summary>
        /// Refresh treats QUEUED, DOWNLOADING and INSTALLING as in progress, and INSTALLED,
        /// DOWNLOADED and FAILED as final. CANCELLED is in neither group, so it leaves the caption
        /// font, colour and icon as they were.
        /// </summary>
        public enum ProductStates {
            STATE_QUEUED = 0,
            STATE_DOWNLOADING,
            STATE_DOWNLOADED,
            STATE_INSTALLING,
            STATE_INSTALLED,
            STATE_CANCELLED,
            STATE_FAILED
        }
        /// <summary>
        /// TYPE_INITIAL draws the bar in one flat colour and does not touch the percent text.
        /// DOWNLOAD and INSTALL colour the fill and show the percentage.
        /// </summary>
        public enum ProgressTypes {
            TYPE_INITIAL = 0,
            TYPE_DOWNLOAD,
            TYPE_INSTALL
        }
        /// <summary>
        /// Lays out two columns: the name at column 0 row 0, the bar at column 0 row 1, and the
        /// status table at column 1 row 1. iCurRowIndex is used only to make the control names
        /// unique. Layout stays suspended while the children are added.
        /// </summary>
        public ProductProgressTable(int iCurRowIndex, 
                                    string strProductName = "", 
                                    string strInitialStatus = "") {

            // Handle empty strings.
            if (string.IsNullOrEmpty(strProductName)) {
                strProductName = " ";
            }
            if (string.IsNullOrEmpty(strInitialStatus)) {
                strInitialStatus = " ";
            }

            // Set some initial page settings.
            SuspendLayout();
            this.Name = CONTROL_NAME_PRODUCT_PANEL + iCurRowIndex;
            AutoSize = true;
            Size = new System.Drawing.Size();
            Dock = DockStyle.Fill;
            ColumnCount = 2;
            ColumnStyles.Add(new ColumnStyle(Forms.SizeType.Absolute, PRODUCTS_TABLE_COLUMN1_WIDTH_PIXELS));
            ColumnStyles.Add(new ColumnStyle(Forms.SizeType.AutoSize));
            RowCount = 2;
            RowStyles.Add(new RowStyle(Forms.SizeType.AutoSize));
            TabStop = false;

            // Product name label
            label_ProductName = new Label();
            label_ProductName.Name = CONTROL_NAME_PRODUCT_NAME_LABEL + iCurRowIndex;
            label_ProductName.AutoSize = true;
            label_ProductName.Dock = DockStyle.Fill;
            label_ProductName.Size = new System.Drawing.Size();
            label_ProductName.Margin = new System.Windows.Forms.Padding(0, 6, 5, 6);
            label_ProductName.Font = fontProductName;
            label_ProductName.Text = strProductName;
            label_ProductName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            label_ProductName.TabStop = false;
            Controls.Add(label_ProductName, 0, 0);

            // Progress bar control.
            progressbar = new IPProgressBar();
            progressbar.Name = CONTROL_NAME_PRODUCT_PROGRESS_BAR + iCurRowIndex;
            progressbar.AutoSize = true;
            progressbar.Dock = DockStyle.Top;
            progressbar.Size = new System.Drawing.Size();
            progressbar.Font = fontInitialStatus;
            progressbar.Text = strInitialStatus;
            progressbar.Style = Forms.ProgressBarStyle.Continuous;
            // Disabled so the bar does not react to input; it only displays.
            progressbar.Enabled = false;
            progressbar.Height = 15;
            progressbar.TabStop = false;
            // With a bar 15 pixels high, a radius of 5 is below the clamp in
            // CreateRoundedRectangle, so it is used as given.
            progressbar.Radius = PROGRESSBAR_RADIUS;
            Controls.Add(progressbar, 0, 1);

            // Create the status table.
            tableLayoutPanel_Status = new TableLayoutPanel();
            tableLayoutPanel_Status.Name = CONTROL_NAME_STATUS_PANEL + iCurRowIndex;
            tableLayoutPanel_Status.AutoSize = true;
            tableLayoutPanel_Status.Size = new System.Drawing.Size();
            tableLayoutPanel_Status.Dock = DockStyle.Fill;
            tableLayoutPanel_Status.ColumnCount = 3;
            tableLayoutPanel_Status.ColumnStyles.Add(new ColumnStyle(Forms.SizeType.AutoSize));
            tableLayoutPanel_Status.ColumnStyles.Add(new ColumnStyle(Forms.SizeType.AutoSize));
            tableLayoutPanel_Status.ColumnStyles.Add(new ColumnStyle(Forms.SizeType.AutoSize));
            tableLayoutPanel_Status.RowCount = 1;
            tableLayoutPanel_Status.RowStyles.Add(new RowStyle(Forms.SizeType.AutoSize));
            tableLayoutPanel_Status.TabStop = false;

            // Percent status label.
            label_Percent = new Label();
            label_Percent.Name = CONTROL_NAME_PRODUCT_PERCENT_STATUS + iCurRowIndex;
            label_Percent.AutoSize = true;
            label_Percent.Dock = DockStyle.Top;
            label_Percent.Size = new System.Drawing.Size();
            label_Percent.Margin = new System.Windows.Forms.Padding(0, 0, 3, 3);
            label_Percent.Font = fontPercentStatus;
            label_Percent.Text = "";
            label_Percent.TextAlign = ContentAlignment.TopLeft;
            label_Percent.TabStop = false;
            label_Percent.ForeColor = statusInitialColor;
            tableLayoutPanel_Status.Controls.Add(label_Percent, 0, 0);

            // Status label.
            label_Status = new Label();
            label_Status.Name = CONTROL_NAME_PRODUCT_STATUS + iCurRowIndex;
            label_Status.AutoSize = true;
            label_Status.Dock = DockStyle.Top;
            label_Status.Size = new System.Drawing.Size();
            label_Status.Margin = new System.Windows.Forms.Padding(0, 0, 3, 3);
            label_Status.Font = fontInitialStatus;
            label_Status.Text = strInitialStatus;
            label_Status.TextAlign = ContentAlignment.TopLeft;
            label_Status.TabStop = false;
            tableLayoutPanel_Status.Controls.Add(label_Status, 1, 0);
            
            // Result image.
            pictureBox_InstallResult = new PictureBox();
            pictureBox_InstallResult.Name = CONTROL_NAME_RESULT_ICON + iCurRowIndex;
            pictureBox_InstallResult.AutoSize = false;
            // Fixed 24 by 24 box. With ImageLayout.None the bitmap is drawn at its own size from
            // the top-left corner, and anything larger is cropped.
            pictureBox_InstallResult.Size = new Size(24, 24);
            pictureBox_InstallResult.Dock = DockStyle.Left;
            pictureBox_InstallResult.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
            pictureBox_InstallResult.TabIndex = 0;
            pictureBox_InstallResult.TabStop = false;
            pictureBox_InstallResult.BackgroundImageLayout = ImageLayout.None;
            pictureBox_InstallResult.BackgroundImage = null;
            tableLayoutPanel_Status.Controls.Add(pictureBox_InstallResult, 2, 0);

            // Add the table to this control.
            Controls.Add(tableLayoutPanel_Status, 1, 1);

            // Initialize the values.
            this.CurrentState = ProductStates.STATE_QUEUED;
            CurrentType = ProgressTypes.TYPE_INITIAL;
            iCurrentProgress = 0;
            strCurrentStatus = strInitialStatus;
            bitmap_Result = null;

            // Refresh's own SuspendLayout/ResumeLayout pair nests inside the constructor's pair,
            // so layout runs once, at the final ResumeLayout.
            Refresh();
            ResumeLayout();
        }
        /// <summary>
        /// Pushes the stored fields to the child controls in three guarded stages: bar colours and
        /// value, then caption text, font, colour and icon, then the base repaint. Each stage has
        /// its own catch, so a failure in one does not stop the next. iCurrentProgress is never
        /// changed here, so for finished states the stored value can differ from what the bar
        /// shows.
        /// </summary>
        public override void Refresh() {

            SuspendLayout();

            // Update the progress bar.
            try {

                // Set it back to a default first.
                progressbar.BackColor = progressBarBackColor;
                progressbar.BorderColor = progressBarBorderColor;

                // The initial type paints fill, back and border in the same colour, so the bar
                // looks empty whatever its value.
                if (CurrentType == ProgressTypes.TYPE_INITIAL) {
                    progressbar.ForeColor = progressBarInitialColor;
                    progressbar.BackColor = progressBarInitialColor;
                    progressbar.BorderColor = progressBarInitialColor;
                }
                else if (CurrentType == ProgressTypes.TYPE_DOWNLOAD) {
                    progressbar.ForeColor = progressBarDownloadColor;
                    label_Percent.Text = iCurrentProgress.ToString() + "%";
                }
                else if (CurrentType == ProgressTypes.TYPE_INSTALL) {
                    progressbar.ForeColor = progressBarInstallColor;
                    label_Percent.Text = iCurrentProgress.ToString() + "%";
                }

                // The value is already limited to 0..100 by the Progress setter and the reset in
                // ProgressType.
                progressbar.Value = iCurrentProgress;
            }
            catch { }

            // Update the status.
            try {

                // First put a placeholder in so we don't trigger the catch below.
                if (string.IsNullOrEmpty(strCurrentStatus)) {
                    label_Status.Text = " ";
                }
                else {
                    label_Status.Text = strCurrentStatus;
                }

                // For in-progress states the old result bitmap is disposed, so the picture box is
                // cleared at the end of this block.
                if (ProductState == ProductStates.STATE_QUEUED
                    || ProductState == ProductStates.STATE_INSTALLING
                    || ProductState == ProductStates.STATE_DOWNLOADING) {

                    // Dispose of the old bitmap.
                    if (bitmap_Result != null) {
                        bitmap_Result.Dispose();
                        bitmap_Result = null;
                    }

                    // Set when things are still in progress.
                    if (ProductState == ProductStates.STATE_QUEUED) {
                        label_Status.Font = fontInitialStatus;
                        label_Status.ForeColor = statusInitialColor;
                    }
                    else {
                        label_Status.Font = fontStatus;
                        label_Status.ForeColor = statusDefaultColor;
                    }
                }
                else if (ProductState == ProductStates.STATE_INSTALLED
                    || ProductState == ProductStates.STATE_DOWNLOADED
                    || ProductState == ProductStates.STATE_FAILED) {

                    // All three final states use the bold caption font.
                    label_Status.Font = fontFinalStatus;

                    // Make sure the progress is at 100% so we're not stuck at something lower if we're finished.
                    if (iCurrentProgress < 100) {

                        // Smack it to 100.
                        progressbar.Value = 100;
                        // Only the bar and the label are set to 100, and iCurrentProgress keeps
                        // its lower value, so every later Refresh repeats this step. A failed row
                        // is also filled to 100%, in the colour of its download or install type.
                        label_Percent.Text = "100%";
                    }

                    if (ProductState == ProductStates.STATE_INSTALLED) {
                        // The caption colour follows the outcome: the install colour, the download
                        // colour, or the failed colour.
                        label_Status.ForeColor = progressBarInstallColor;
                    }
                    if (ProductState == ProductStates.STATE_DOWNLOADED) {
                        label_Status.ForeColor = progressBarDownloadColor;
                    }
                    if (ProductState == ProductStates.STATE_FAILED) {
                        label_Status.ForeColor = statusFailedColor;
                    }
                }

                // This runs even when bitmap_Result is null, which clears the icon. A cancelled
                // row keeps whatever bitmap is current.
                pictureBox_InstallResult.BackgroundImage = bitmap_Result;
            }
            catch { }

            try {
                // base.Refresh invalidates this panel and its children and repaints them at once.
                base.Refresh();
                ResumeLayout();
            }
            catch { }
        }
        #endregion
    }
}
