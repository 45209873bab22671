/*
 * Shows the results of a prerequisite check as a table and lets the user continue, go back,
 * revalidate or cancel. The caller sets the public m_str fields, and InitDialogInstance reads
 * them: it parses m_strPrereqInfo into items, builds one row of icon, title and status per item,
 * and loads the first item's detail page into the embedded browser. Pressing on any cell of a row
 * highlights that row and loads that item's Description file, or a temporary fallback page written
 * during init. Closing asks for confirmation unless Next, Back or Revalidate cleared
 * bConfirmDlgClosing, and then deletes the fallback page. Problems are collected as text in
 * m_strErrorMsg for the caller to read afterwards.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Priveren.InstallUI
{
    // This dialog shows the results of the prerequisite validation and lets the user go on, go back or revalidate.
    public class DlgPrereq_Old : Form
    {
        /// <summary>
        /// Unknown means no recognised Type value was seen for a section; the parser drops such
        /// items, so the table only receives the other four kinds.
        /// </summary>
        private enum PrereqItemType { Unknown, Error, Warning, Info, Success }

        /// <summary>
        /// Being a struct, each List.Add stores a copy of the current parse state, which is why the
        /// parser can reset and reuse a single local for the next section.
        /// </summary>
        private struct structPrereqInfoItem
        {
            /// <summary>
            /// One-based position of the item in the list; it matches the "RowN" prefix given to
            /// that item's table cells, which the click handler uses to find the item.
            /// </summary>
            public int iID;
            public PrereqItemType Type;
            public String Title;
            public String Status;
            /// <summary>
            /// Read as a file path: when that file exists it is loaded into the detail browser for
            /// the item.
            /// </summary>
            public String Description;
        }

        /// <summary>
        /// True at start and after a Cancel click, so the close prompt appears; the Next, Back and
        /// Revalidate clicks set it false so their closes skip the prompt.
        /// </summary>
        private bool bConfirmDlgClosing;
        /// <summary>
        /// Temp fallback page path, null until InitDialogInstance runs; File.Exists returns false
        /// for null, so the close handler copes with a form that was never initialised.
        /// </summary>
        private String strErrorPage;
        private List<structPrereqInfoItem> listPrereqItems;
        /// <summary>
        /// These three flags are only ever set to true, by the [init] section of the parsed text;
        /// InitDialogInstance then disables the matching buttons.
        /// </summary>
        public bool bDisableNextButton;
        public bool bDisableBackButton;
        public bool bDisableRevalidateButton;
        /// <summary>
        /// Grows by appending exception text; the close handler replaces an empty value with "No
        /// errors." so the caller can tell the two cases apart.
        /// </summary>
        public String m_strErrorMsg;

        public String m_strWindowTitle;
        public String m_strDlgInstanceID;
        public String m_strOverallStatus;
        public String m_strHeader;
        public String m_strExplanation;
        /// <summary>
        /// Line-based text: an [init] section with Enable*Button keys, then any other bracketed
        /// header opening an item section with Title, Type, Status and Description keys.
        /// </summary>
        public String m_strPrereqInfo;

        public DlgPrereq_Old()
        {
            InitializeComponent();
            bConfirmDlgClosing = true;
            bDisableNextButton = false;
            bDisableBackButton = false;
            bDisableRevalidateButton = false;
            m_strErrorMsg = "";
              
        }
        
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x02000000;  // WS_EX_COMPOSITED; double-buffering covers the entire form
                return cp;
            }
        }

        /// <summary>
        /// Appends parsed items to listItems and returns false on null or empty input or on an
        /// exception; otherwise it returns true, even when no section produced an item. Example:
        /// "[init]\nEnableNextButton=false\n[a]\nTitle=Disk\nType=Error\n[b]\nTitle=RAM\nType=success"
        /// disables Next and yields Disk with iID 1 and RAM with iID 2.
        /// </summary>
        private bool ParsePrereqInfo(String strInputData, ref List<structPrereqInfoItem> listItems)
        {
            int iTemp;
            structPrereqInfoItem thisItem;

            if (String.IsNullOrEmpty(strInputData))
            {
                return false;
            }

            try
            {
                // Splitting on both CR and LF with empty entries removed means CRLF pairs and
                // blank lines produce no lines; lines are not trimmed, so a leading space stops a
                // header from being recognised.
                String[] lines = strInputData.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
                
                bool bInitSection = false;
                bool bItemSection = false;
                String strKey = "";
                String strValue = "";

                // initialize a data item
                thisItem.iID = -1;
                // Every field is assigned before the loop because a local struct must be
                // definitely assigned before it can be copied into the list.
                thisItem.Title = "";
                thisItem.Type = PrereqItemType.Unknown;
                thisItem.Status = "";
                thisItem.Description = "";

                // Counts committed items and is the basis for the one-based iID.
                int iItemCount = 0;
                
                foreach (String line in lines)
                {
                    // Cleared per line so a line starting with "=" leaves an empty key that
                    // matches none of the known keys.
                    strKey = "";
                    strValue = "";

                    // look for new data entry
                    if (line.StartsWith("["))
                    {
                        // are we done with an entry? if so, store the contents of the entry
                        if (String.Compare(line, "[init]", true) == 0)
                        {
                            // The header comparison ignores case, so "[INIT]" also opens the init
                            // section. An [init] header does not commit a pending item; it stays
                            // pending until the next item header or the end of the input.
                            bInitSection = true;
                            bItemSection = false;

                        }
                        else
                        {
                            bInitSection = false;
                            bItemSection = true;

                            // A pending item is stored only when it has a recognised Type and a
                            // non-empty Title; otherwise it is not reset, and its fields carry
                            // into the next section.
                            if (thisItem.Type != PrereqItemType.Unknown && thisItem.Title.Length > 0)
                            {
                                thisItem.iID = iItemCount + 1;
                                listItems.Add(thisItem);
                                iItemCount++;

                                // initialize a data item
                                thisItem.Title = "";
                                thisItem.Type = PrereqItemType.Unknown;
                                thisItem.Status = "";
                                thisItem.Description = "";
                            }
                        }
                    }
                    else // entry line, parse key and value(s)
                    {
                        // Only the first "=" splits the line, so later ones stay in the value:
                        // "Description=C:\a=b.htm" gives key "Description" and value "C:\a=b.htm".
                        iTemp = line.IndexOf("=");
                        if (iTemp < 0)
                        {
                            strKey = line; // take whole line as a key
                            strValue = ""; // return an empty value
                        }
                        else if (iTemp == 0)
                        {
                            // ignore this weirdness
                        }
                        else
                        {
                            strKey = line.Substring(0, iTemp);

                            // For "Key=" nothing follows the "=", so the value stays empty.
                            if (line.Length > iTemp + 1)
                            {
                                strValue = line.Substring(iTemp + 1);
                            }
                        }

                        // parse key/value pairs
                        // if in init section
                        if (bInitSection)
                        {
                            // Only an explicit "False", in any case, disables a button; any other
                            // value or a missing key leaves the flag unchanged.
                            if (String.Compare(strKey, "EnableNextButton", true) == 0
                                && String.Compare(strValue, "False", true) == 0)
                            {
                                bDisableNextButton = true;
                            }

                            if (String.Compare(strKey, "EnableBackButton", true) == 0
                                && String.Compare(strValue, "False", true) == 0)
                            {
                                bDisableBackButton = true;
                            }

                            if (String.Compare(strKey, "EnableRevalidateButton", true) == 0
                                && String.Compare(strValue, "False", true) == 0)
                            {
                                bDisableRevalidateButton = true;
                            }
                        }

                        // if in item section
                        if (bItemSection)
                        {
                            // Keys are case-insensitive, and a repeated key in the same section
                            // overwrites the earlier value.
                            if (String.Compare(strKey, "Title", true) == 0)
                            {
                                thisItem.Title = strValue;
                            }

                            if (String.Compare(strKey, "Type", true) == 0)
                            {
                                // An unrecognised Type value leaves Type as it was, so a section
                                // with only such values keeps Unknown and is dropped.
                                if (String.Compare(strValue, "Error", true) == 0) { thisItem.Type = PrereqItemType.Error; }
                                if (String.Compare(strValue, "Warning", true) == 0) { thisItem.Type = PrereqItemType.Warning; }
                                if (String.Compare(strValue, "Info", true) == 0 || String.Compare(strValue, "Information", true) == 0) { thisItem.Type = PrereqItemType.Info; }
                                if (String.Compare(strValue, "Success", true) == 0) { thisItem.Type = PrereqItemType.Success; }
                            }

                            if (String.Compare(strKey, "Status", true) == 0)
                            {
                                thisItem.Status = strValue;
                            }

                            if (String.Compare(strKey, "Description", true) == 0)
                            {
                                thisItem.Description = strValue;
                            }
                        }
                    }
                }

                // add in the last item
                if (thisItem.Type != PrereqItemType.Unknown && thisItem.Title.Length > 0)
                {
                    // Commits normally happen only when a following header is seen, so without
                    // this check the final section would be lost.
                    thisItem.iID = iItemCount + 1;
                    listItems.Add(thisItem);
                }
            }
            catch (Exception e)
            {
                // Items added before the exception stay in listItems, but the false return keeps
                // InitDialogInstance from building the table.
                m_strErrorMsg = m_strErrorMsg + "Exception occurred while reading prereq data:\r\n" + e.ToString() + "\r\n";
                return false;
            }

			return true;
		}
		
        /// <summary>
        /// Returns 1 only when building the table throws, and 0 otherwise; parse failures and a
        /// failed fallback page are only logged in m_strErrorMsg. It reads the public fields, so
        /// those are set before this call.
        /// </summary>
        public int InitDialogInstance()
        {
            int iReturn = 0;

            this.Text = m_strWindowTitle;
            label_DlgID.Size = new Size(0, 0); // the control is now hidden; if you decide to show it again, remove this line and the size in its constructor
            label_DlgID.Text = m_strDlgInstanceID;

            // These comparisons are exact and case-sensitive. success, info and warning all show
            // passed_64, error shows failed_64, and any other value keeps the designer's
            // passed_64.
            if (m_strOverallStatus == "success")  { pictureBox_OverallStatusIcon.BackgroundImage = Properties.Resources.passed_64; }
            if (m_strOverallStatus == "info")     { pictureBox_OverallStatusIcon.BackgroundImage = Properties.Resources.passed_64; }
            if (m_strOverallStatus == "warning")  { pictureBox_OverallStatusIcon.BackgroundImage = Properties.Resources.passed_64; }
            if (m_strOverallStatus == "error")    { pictureBox_OverallStatusIcon.BackgroundImage = Properties.Resources.failed_64; }

            label_Header.Text = m_strHeader;
            label_Explanation.Text = m_strExplanation;
            tableLayoutPanel_Items.VerticalScroll.Enabled = true;
            tableLayoutPanel_Items.AutoScroll = true;
            label_Column2Header.Text = "Prerequisite";
            label_Column3Header.Text = "Status";

            // parse the prereq data
            listPrereqItems = new List<structPrereqInfoItem>();
            // The table is built only when parsing succeeded and produced at least one item;
            // otherwise just the header row remains.
            if (ParsePrereqInfo(m_strPrereqInfo, ref listPrereqItems) && listPrereqItems.Count > 0)
            {
                try
                {
                    // set up the table
                    tableLayoutPanel_Items.RowCount = listPrereqItems.Count;
                    tableLayoutPanel_Items.RowStyles.Add(new RowStyle(SizeType.Absolute, 30));
                    tableLayoutPanel_Items.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                    tableLayoutPanel_Items.VerticalScroll.Enabled = true;
                    tableLayoutPanel_Items.HorizontalScroll.Enabled = false; // too many strange artifacts
                    tableLayoutPanel_Items.HorizontalScroll.Visible = false;

                    // add data
                    int iRowCounter = 1;
                    // Rows start at 1 because row 0 holds the column header labels. Since iID is
                    // also list position plus one, row N holds the item whose iID is N.
                    foreach (structPrereqInfoItem item in listPrereqItems)
                    {
                        // add controls and data for a row
                        PictureBox pictureBox_Icon = new PictureBox();
                        // The "RowN_" prefix lets the click handler map a cell back to its item by
                        // splitting the name on '_'.
                        pictureBox_Icon.Name = String.Concat("Row", iRowCounter, "_pictureBox_Icon");
                        pictureBox_Icon.Size = new Size(28, 28);
                        pictureBox_Icon.Margin = new Padding(0);
                        pictureBox_Icon.Dock = DockStyle.Fill;
                        
                        if (item.Type == PrereqItemType.Error)   { pictureBox_Icon.BackgroundImage = Properties.Resources.error_24; }
                        else if (item.Type == PrereqItemType.Warning) { pictureBox_Icon.BackgroundImage = Properties.Resources.warning_24; }
                        else if (item.Type == PrereqItemType.Info)    { pictureBox_Icon.BackgroundImage = Properties.Resources.info_24; }
                        else if (item.Type == PrereqItemType.Success) { pictureBox_Icon.BackgroundImage = Properties.Resources.success_24; }
                        else { pictureBox_Icon.BackgroundImage = Properties.Resources.error_24; } // this should never happen

                        pictureBox_Icon.BackgroundImageLayout = ImageLayout.Center;
                        pictureBox_Icon.Cursor = Cursors.Hand;
                        // All three cells of a row share one MouseDown handler, so a press
                        // anywhere in the row selects it.
                        pictureBox_Icon.MouseDown += new System.Windows.Forms.MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                        tableLayoutPanel_Items.Controls.Add(pictureBox_Icon, 0, iRowCounter);

                        Label label_Title = new Label();
                        label_Title.Name = String.Concat("Row", iRowCounter, "_label_Title");
                        label_Title.Size = new System.Drawing.Size();
                        label_Title.AutoSize = true;
                        label_Title.Margin = new System.Windows.Forms.Padding(0);
                        label_Title.Dock = System.Windows.Forms.DockStyle.Fill;
                        label_Title.Text = item.Title;
                        label_Title.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                        label_Title.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                        label_Title.Cursor = Cursors.Hand;
                        label_Title.MouseDown += new System.Windows.Forms.MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                        // Only the title cell gets the hover underline effect.
                        label_Title.MouseEnter += new System.EventHandler(label_TableCell_MouseEnter);
                        label_Title.MouseLeave += new System.EventHandler(label_TableCell_MouseLeave);
                        tableLayoutPanel_Items.Controls.Add(label_Title, 1, iRowCounter);

                        Label label_Status = new Label();
                        label_Status.Name = String.Concat("Row", iRowCounter, "_label_Status");
                        label_Status.Size = new System.Drawing.Size();
                        label_Status.AutoSize = true;
                        label_Status.Margin = new System.Windows.Forms.Padding(0);
                        label_Status.Dock = System.Windows.Forms.DockStyle.Fill;
                        label_Status.Text = item.Status;
                        label_Status.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
                        label_Status.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));

                        // Error text shows red and Warning text dark orange; Info and Success keep
                        // the default colour.
                        if (item.Type == PrereqItemType.Error)   { label_Status.ForeColor = Color.Red; }
                        if (item.Type == PrereqItemType.Warning) { label_Status.ForeColor = Color.DarkOrange; }

                        // This bold font replaces the regular font assigned a few lines above.
                        Font font = new Font("Microsoft Sans Serif", 8.25F);
                        label_Status.Font = new Font(font, FontStyle.Bold);
                        label_Status.Cursor = Cursors.Hand;
                        label_Status.MouseDown += new System.Windows.Forms.MouseEventHandler(tableLayoutPanel_Items_Cell_MouseDown);
                        tableLayoutPanel_Items.Controls.Add(label_Status, 2, iRowCounter);

                        iRowCounter++;
                    } // end foreach item in list
                } // end try
                catch (Exception e)
                {
                    m_strErrorMsg = m_strErrorMsg + "Exception occurred while loading data into status table:\r\n" + e.ToString() + "\r\n";
                    iReturn = 1;
                }
            } // end if (items found)
            
            // create a blank web page for the detail panel
            try
            {
                // A fixed file name in the temp folder, overwritten on every init (append is
                // false) and deleted when the dialog closes.
                strErrorPage = Path.Combine(Path.GetTempPath(), "tempErrorPage.html");
                StreamWriter tmp_errorpage = new StreamWriter(strErrorPage, false, Encoding.UTF8);
                tmp_errorpage.WriteLine("<HTML><HEAD></HEAD><BODY><P>Details not available</P></BODY></HTML>");
                tmp_errorpage.Close();
            }
            catch (Exception e)
            {
                m_strErrorMsg = m_strErrorMsg + "Exception occurred while creating error page:\r\n" + e.ToString() + "\r\n";
            }

            // set button status
            if (bDisableNextButton) { button_Next.Enabled = false; }
            // Buttons whose flag is false keep their designer state, which is enabled.
            if (bDisableBackButton) { button_Back.Enabled = false; }
            if (bDisableRevalidateButton) { button_Revalidate.Enabled = false; }

            // highlight the first row
            foreach (Control item in tableLayoutPanel_Items.Controls)
            {
                // Row 1 is the first item's row; row 0 holds the headers. With no items, no
                // control sits in row 1 and nothing is highlighted.
                if (tableLayoutPanel_Items.GetRow(item) == 1) { item.BackColor = Color.LightBlue; }
            }

            // load the details web page for the first item
            if (listPrereqItems.Count > 0)
            {
                // Description is expected to be an absolute path to an existing file, from which
                // the Uri builds a file URI.
                if (!String.IsNullOrEmpty(listPrereqItems[0].Description) && File.Exists(listPrereqItems[0].Description))
                {
                    Uri uriDetailPage = new Uri(listPrereqItems[0].Description);
                    webBrowser_DetailInfo.Navigate(uriDetailPage);
                }
                else if (!String.IsNullOrEmpty(strErrorPage) && File.Exists(strErrorPage))
                {
                    Uri uriErrorPage = new Uri(strErrorPage);
                    webBrowser_DetailInfo.Navigate(uriErrorPage);
                }
            }
            
            // return an error code if there was a problem
            return iReturn;
        }

        /// <summary>
        /// Empty handler wired to the Shown event by the designer.
        /// </summary>
        private void DlgPrereq_Shown(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// The prompt appears whenever bConfirmDlgClosing is true, which covers the Cancel button,
        /// the Esc key (CancelButton) and the title-bar close. Answering No sets e.Cancel and keeps
        /// the dialog open.
        /// </summary>
        private void DlgPrereq_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (bConfirmDlgClosing)
            {
                String strMsg = "Are you sure you want to cancel?";
                if (MessageBox.Show(this, strMsg, "Installation Question", MessageBoxButtons.YesNo) == DialogResult.No)
                {
                    e.Cancel = true;
                }
                else
                {
                    e.Cancel = false;
                }
            }

            // Cleanup runs only when the close actually proceeds.
            if (!(e.Cancel))
            {
                try
                {
                    if (File.Exists(strErrorPage)) { File.Delete(strErrorPage); }
                }
                catch (Exception ex)
                {
                    m_strErrorMsg = m_strErrorMsg + "Exception occurred while deleting error page:\r\n" + ex.ToString() + "\r\n";
                }

                if (m_strErrorMsg.Length == 0)
                {
                    m_strErrorMsg = "No errors.";
                }
            }
        }

        /// <summary>
        /// Next carries DialogResult.OK, so the click closes the modal dialog; clearing the flag
        /// here, before FormClosing fires, skips the prompt. Back and Revalidate below follow the
        /// same pattern.
        /// </summary>
        private void button_Next_Click(object sender, EventArgs e)
        {
            bConfirmDlgClosing = false;
        }

        private void button_Back_Click(object sender, EventArgs e)
        {
            bConfirmDlgClosing = false;
        }

        /// <summary>
        /// Set back to true so closing through Cancel is always confirmed.
        /// </summary>
        private void button_Cancel_Click(object sender, EventArgs e)
        {
            bConfirmDlgClosing = true;
        }

        private void button_Revalidate_Click(object sender, EventArgs e)
        {
            bConfirmDlgClosing = false;
        }

        /// <summary>
        /// The following four handlers are empty and exist only because the designer wires them.
        /// </summary>
        private void tableLayoutPanel_Items_Click(object sender, EventArgs e)
        {

        }

        private void tableLayoutPanel_Items_MouseDown(object sender, MouseEventArgs e)
        {

        }

        private void DlgPrereq_MouseDown(object sender, MouseEventArgs e)
        {

        }

        private void label_Column2Header_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Moves the row highlight to the pressed cell's row and loads that row's detail page,
        /// falling back to the temp page when the item has no existing file.
        /// </summary>
        private void tableLayoutPanel_Items_Cell_MouseDown(object sender, MouseEventArgs e)
        {
            if (sender is System.Windows.Forms.Control)
            {
                // Layout is suspended while many cell colours change at once.
                tableLayoutPanel_Items.SuspendLayout();

                try
                {
                    System.Windows.Forms.Control thisCell = (System.Windows.Forms.Control)sender;

                    // clear current highlights
                    foreach (Control item in tableLayoutPanel_Items.Controls)
                    {
                        // Every row except header row 0 goes back to white before the new row is
                        // coloured.
                        if (tableLayoutPanel_Items.GetRow(item) > 0) { item.BackColor = Color.White; }
                    }

                    // get row of selected item so that we can select all cells in the row
                    int iRow = tableLayoutPanel_Items.GetRow(thisCell);
                    foreach (Control item in tableLayoutPanel_Items.Controls)
                    {
                        if (tableLayoutPanel_Items.GetRow(item) == iRow) { item.BackColor = Color.LightBlue; }
                    }

                    // find the item that matches the row code
                    String strDetailsPage = "";
                    // tokens[0] is the "RowN" part of the cell name. When no item matches,
                    // strDetailsPage stays empty and the fallback page is shown.
                    String[] tokens = thisCell.Name.Split(new char[] { '_' });
                    foreach (structPrereqInfoItem item in listPrereqItems)
                    {
                        if (String.Compare(tokens[0], "Row" + item.iID.ToString(), true) == 0) { strDetailsPage = item.Description; }
                    }

                    // load the web page
                    if (!String.IsNullOrEmpty(strDetailsPage) && File.Exists(strDetailsPage))
                    {
                        Uri uriDetailPage = new Uri(strDetailsPage);
                        webBrowser_DetailInfo.Navigate(uriDetailPage);
                    }
                    else if (!String.IsNullOrEmpty(strErrorPage) && File.Exists(strErrorPage))
                    {
                        Uri uriErrorPage = new Uri(strErrorPage);
                        webBrowser_DetailInfo.Navigate(uriErrorPage);
                    }
                }
                catch (Exception ex)
                {
                    // The exception detail is dropped; only a generic line is added to
                    // m_strErrorMsg.
                    ex.ToString();
                    m_strErrorMsg += "Exception occurred while handling mouse down event.\r\n";
                }

                // Placed after the catch, so layout resumes even when the handler failed.
                tableLayoutPanel_Items.ResumeLayout();
            }
        }

        /// <summary>
        /// Hover effect for title cells: blue underlined text, undone by the MouseLeave handler
        /// below.
        /// </summary>
        private void label_TableCell_MouseEnter(object sender, EventArgs e)
        {
            if (sender is System.Windows.Forms.Control)
            {
                System.Windows.Forms.Control thisCell = (System.Windows.Forms.Control)sender;
                thisCell.SuspendLayout();
                thisCell.ForeColor = Color.Blue;
                thisCell.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                thisCell.ResumeLayout(true); // have to force first one to update before setting second, because this removes square focus frame

            }
        }

        /// <summary>
        /// Restores black regular text, undoing the hover effect.
        /// </summary>
        private void label_TableCell_MouseLeave(object sender, EventArgs e)
        {
            if (sender is System.Windows.Forms.Control)
            {
                System.Windows.Forms.Control thisCell = (System.Windows.Forms.Control)sender;
                thisCell.SuspendLayout();
                thisCell.ForeColor = Color.Black;
                thisCell.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
                thisCell.ResumeLayout(true); // have to force first one to update before setting second, because this removes square focus frame
            }
        }

        /// <summary>
        /// components is never assigned in this class, so only base.Dispose does any work.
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

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DlgPrereq_Old));
            this.button_Cancel = new System.Windows.Forms.Button();
            this.button_Next = new System.Windows.Forms.Button();
            this.button_Back = new System.Windows.Forms.Button();
            this.button_Revalidate = new System.Windows.Forms.Button();
            this.label_Header = new System.Windows.Forms.Label();
            this.pictureBox_OverallStatusIcon = new System.Windows.Forms.PictureBox();
            this.pictureBox_BottomGraphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_RightGraphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_TopRightGraphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_LeftGraphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_TopGraphic = new System.Windows.Forms.PictureBox();
            this.label_Explanation = new System.Windows.Forms.Label();
            this.tableLayoutPanel_Items = new System.Windows.Forms.TableLayoutPanel();
            this.label_Column3Header = new System.Windows.Forms.Label();
            this.label_Column1Header = new System.Windows.Forms.Label();
            this.label_Column2Header = new System.Windows.Forms.Label();
            this.webBrowser_DetailInfo = new System.Windows.Forms.WebBrowser();
            this.panel_WebBrowser = new System.Windows.Forms.Panel();
            this.panel_Table = new System.Windows.Forms.Panel();
            this.label_DlgID = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_OverallStatusIcon)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_BottomGraphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_RightGraphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TopRightGraphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_LeftGraphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TopGraphic)).BeginInit();
            this.tableLayoutPanel_Items.SuspendLayout();
            this.panel_WebBrowser.SuspendLayout();
            this.panel_Table.SuspendLayout();
            this.SuspendLayout();
            // 
            // button_Cancel
            // 
            this.button_Cancel.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.button_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.button_Cancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_Cancel.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_Cancel.Location = new System.Drawing.Point(716, 570);
            this.button_Cancel.Name = "button_Cancel";
            this.button_Cancel.Size = new System.Drawing.Size(75, 23);
            this.button_Cancel.TabIndex = 3;
            this.button_Cancel.Text = "Cancel";
            this.button_Cancel.UseVisualStyleBackColor = false;
            this.button_Cancel.Click += new System.EventHandler(this.button_Cancel_Click);
            // 
            // button_Next
            // 
            this.button_Next.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.button_Next.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_Next.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_Next.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_Next.Location = new System.Drawing.Point(441, 570);
            this.button_Next.Name = "button_Next";
            this.button_Next.Size = new System.Drawing.Size(75, 23);
            this.button_Next.TabIndex = 1;
            this.button_Next.Text = "Next >";
            this.button_Next.UseVisualStyleBackColor = false;
            this.button_Next.Click += new System.EventHandler(this.button_Next_Click);
            // 
            // button_Back
            // 
            this.button_Back.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.button_Back.DialogResult = System.Windows.Forms.DialogResult.Ignore;
            this.button_Back.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_Back.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_Back.Location = new System.Drawing.Point(357, 570);
            this.button_Back.Name = "button_Back";
            this.button_Back.Size = new System.Drawing.Size(75, 23);
            this.button_Back.TabIndex = 4;
            this.button_Back.Text = "< Back";
            this.button_Back.UseVisualStyleBackColor = false;
            this.button_Back.Click += new System.EventHandler(this.button_Back_Click);
            // 
            // button_Revalidate
            // 
            this.button_Revalidate.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.button_Revalidate.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.button_Revalidate.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_Revalidate.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_Revalidate.Location = new System.Drawing.Point(578, 570);
            this.button_Revalidate.Name = "button_Revalidate";
            this.button_Revalidate.Size = new System.Drawing.Size(75, 23);
            this.button_Revalidate.TabIndex = 2;
            this.button_Revalidate.Text = "Revalidate";
            this.button_Revalidate.UseVisualStyleBackColor = false;
            this.button_Revalidate.Click += new System.EventHandler(this.button_Revalidate_Click);
            // 
            // label_Header
            // 
            this.label_Header.Font = new System.Drawing.Font("Microsoft Sans Serif", 14F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_Header.Location = new System.Drawing.Point(275, 110);
            this.label_Header.Name = "label_Header";
            this.label_Header.Size = new System.Drawing.Size(493, 30);
            this.label_Header.TabIndex = 6;
            this.label_Header.Text = "Heading";
            // 
            // pictureBox_OverallStatusIcon
            // 
            this.pictureBox_OverallStatusIcon.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.passed_64;
            this.pictureBox_OverallStatusIcon.Location = new System.Drawing.Point(200, 110);
            this.pictureBox_OverallStatusIcon.Name = "pictureBox_OverallStatusIcon";
            this.pictureBox_OverallStatusIcon.Size = new System.Drawing.Size(64, 64);
            this.pictureBox_OverallStatusIcon.TabIndex = 7;
            this.pictureBox_OverallStatusIcon.TabStop = false;
            // 
            // pictureBox_BottomGraphic
            // 
            this.pictureBox_BottomGraphic.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_BottomGraphic.BackgroundImage")));
            this.pictureBox_BottomGraphic.Location = new System.Drawing.Point(0, 562);
            this.pictureBox_BottomGraphic.Name = "pictureBox_BottomGraphic";
            this.pictureBox_BottomGraphic.Size = new System.Drawing.Size(822, 42);
            this.pictureBox_BottomGraphic.TabIndex = 4;
            this.pictureBox_BottomGraphic.TabStop = false;
            // 
            // pictureBox_RightGraphic
            // 
            this.pictureBox_RightGraphic.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_RightGraphic.BackgroundImage")));
            this.pictureBox_RightGraphic.Location = new System.Drawing.Point(774, 97);
            this.pictureBox_RightGraphic.Name = "pictureBox_RightGraphic";
            this.pictureBox_RightGraphic.Size = new System.Drawing.Size(48, 465);
            this.pictureBox_RightGraphic.TabIndex = 3;
            this.pictureBox_RightGraphic.TabStop = false;
            // 
            // pictureBox_TopRightGraphic
            // 
            this.pictureBox_TopRightGraphic.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_TopRightGraphic.BackgroundImage")));
            this.pictureBox_TopRightGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pictureBox_TopRightGraphic.Location = new System.Drawing.Point(188, 44);
            this.pictureBox_TopRightGraphic.Name = "pictureBox_TopRightGraphic";
            this.pictureBox_TopRightGraphic.Size = new System.Drawing.Size(634, 53);
            this.pictureBox_TopRightGraphic.TabIndex = 2;
            this.pictureBox_TopRightGraphic.TabStop = false;
            // 
            // pictureBox_LeftGraphic
            // 
            this.pictureBox_LeftGraphic.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_LeftGraphic.BackgroundImage")));
            this.pictureBox_LeftGraphic.Location = new System.Drawing.Point(0, 44);
            this.pictureBox_LeftGraphic.Margin = new System.Windows.Forms.Padding(0);
            this.pictureBox_LeftGraphic.Name = "pictureBox_LeftGraphic";
            this.pictureBox_LeftGraphic.Size = new System.Drawing.Size(188, 518);
            this.pictureBox_LeftGraphic.TabIndex = 1;
            this.pictureBox_LeftGraphic.TabStop = false;
            // 
            // pictureBox_TopGraphic
            // 
            this.pictureBox_TopGraphic.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
            this.pictureBox_TopGraphic.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("pictureBox_TopGraphic.BackgroundImage")));
            this.pictureBox_TopGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.pictureBox_TopGraphic.InitialImage = null;
            this.pictureBox_TopGraphic.Location = new System.Drawing.Point(0, 0);
            this.pictureBox_TopGraphic.Margin = new System.Windows.Forms.Padding(0);
            this.pictureBox_TopGraphic.Name = "pictureBox_TopGraphic";
            this.pictureBox_TopGraphic.Size = new System.Drawing.Size(822, 44);
            this.pictureBox_TopGraphic.TabIndex = 0;
            this.pictureBox_TopGraphic.TabStop = false;
            // 
            // label_Explanation
            // 
            this.label_Explanation.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_Explanation.Location = new System.Drawing.Point(275, 148);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(493, 47);
            this.label_Explanation.TabIndex = 8;
            this.label_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_Items
            // 
            this.tableLayoutPanel_Items.AutoScroll = true;
            this.tableLayoutPanel_Items.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Single;
            this.tableLayoutPanel_Items.ColumnCount = 3;
            this.tableLayoutPanel_Items.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 32F));
            this.tableLayoutPanel_Items.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 360F));
            this.tableLayoutPanel_Items.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 169F));
            this.tableLayoutPanel_Items.Controls.Add(this.label_Column3Header, 2, 0);
            this.tableLayoutPanel_Items.Controls.Add(this.label_Column1Header, 0, 0);
            this.tableLayoutPanel_Items.Controls.Add(this.label_Column2Header, 1, 0);
            this.tableLayoutPanel_Items.Cursor = System.Windows.Forms.Cursors.Default;
            this.tableLayoutPanel_Items.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanel_Items.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanel_Items.Name = "tableLayoutPanel_Items";
            this.tableLayoutPanel_Items.RowCount = 2;
            this.tableLayoutPanel_Items.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_Items.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel_Items.Size = new System.Drawing.Size(563, 228);
            this.tableLayoutPanel_Items.TabIndex = 5;
            this.tableLayoutPanel_Items.TabStop = true;
            this.tableLayoutPanel_Items.Click += new System.EventHandler(this.tableLayoutPanel_Items_Click);
            this.tableLayoutPanel_Items.MouseDown += new System.Windows.Forms.MouseEventHandler(this.tableLayoutPanel_Items_MouseDown);
            // 
            // label_Column3Header
            // 
            this.label_Column3Header.BackColor = System.Drawing.SystemColors.Control;
            this.label_Column3Header.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_Column3Header.Location = new System.Drawing.Point(395, 1);
            this.label_Column3Header.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column3Header.Name = "label_Column3Header";
            this.label_Column3Header.Size = new System.Drawing.Size(167, 20);
            this.label_Column3Header.TabIndex = 1;
            this.label_Column3Header.Text = "Column Header";
            this.label_Column3Header.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label_Column1Header
            // 
            this.label_Column1Header.BackColor = System.Drawing.SystemColors.Control;
            this.label_Column1Header.Location = new System.Drawing.Point(1, 1);
            this.label_Column1Header.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column1Header.Name = "label_Column1Header";
            this.label_Column1Header.Size = new System.Drawing.Size(32, 20);
            this.label_Column1Header.TabIndex = 2;
            // 
            // label_Column2Header
            // 
            this.label_Column2Header.BackColor = System.Drawing.SystemColors.Control;
            this.label_Column2Header.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_Column2Header.Location = new System.Drawing.Point(34, 1);
            this.label_Column2Header.Margin = new System.Windows.Forms.Padding(0);
            this.label_Column2Header.Name = "label_Column2Header";
            this.label_Column2Header.Size = new System.Drawing.Size(360, 20);
            this.label_Column2Header.TabIndex = 0;
            this.label_Column2Header.Text = "Column Header";
            this.label_Column2Header.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // webBrowser_DetailInfo
            // 
            this.webBrowser_DetailInfo.AllowWebBrowserDrop = false;
            this.webBrowser_DetailInfo.Dock = System.Windows.Forms.DockStyle.Fill;
            this.webBrowser_DetailInfo.Location = new System.Drawing.Point(0, 0);
            this.webBrowser_DetailInfo.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser_DetailInfo.Name = "webBrowser_DetailInfo";
            this.webBrowser_DetailInfo.ScriptErrorsSuppressed = true;
            this.webBrowser_DetailInfo.Size = new System.Drawing.Size(563, 118);
            this.webBrowser_DetailInfo.TabIndex = 9;
            this.webBrowser_DetailInfo.Url = new System.Uri("", System.UriKind.Relative);
            this.webBrowser_DetailInfo.WebBrowserShortcutsEnabled = false;
            // 
            // panel_WebBrowser
            // 
            this.panel_WebBrowser.Anchor = System.Windows.Forms.AnchorStyles.None;
            this.panel_WebBrowser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_WebBrowser.Controls.Add(this.webBrowser_DetailInfo);
            this.panel_WebBrowser.Location = new System.Drawing.Point(200, 435);
            this.panel_WebBrowser.Name = "panel_WebBrowser";
            this.panel_WebBrowser.Size = new System.Drawing.Size(565, 120);
            this.panel_WebBrowser.TabIndex = 10;
            // 
            // panel_Table
            // 
            this.panel_Table.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panel_Table.Controls.Add(this.tableLayoutPanel_Items);
            this.panel_Table.Location = new System.Drawing.Point(200, 200);
            this.panel_Table.Name = "panel_Table";
            this.panel_Table.Size = new System.Drawing.Size(565, 230);
            this.panel_Table.TabIndex = 11;
            // 
            // label_DlgID
            // 
            this.label_DlgID.Location = new System.Drawing.Point(10, 570);
            this.label_DlgID.Name = "label_DlgID";
            this.label_DlgID.Size = new System.Drawing.Size(150, 20);
            this.label_DlgID.TabIndex = 13;
            this.label_DlgID.Text = "Dialog ID for automation";
            // 
            // DlgPrereq_Old
            // 
            this.AcceptButton = this.button_Next;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.button_Cancel;
            this.ClientSize = new System.Drawing.Size(822, 605);
            this.Controls.Add(this.label_DlgID);
            this.Controls.Add(this.panel_Table);
            this.Controls.Add(this.panel_WebBrowser);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.pictureBox_OverallStatusIcon);
            this.Controls.Add(this.label_Header);
            this.Controls.Add(this.button_Revalidate);
            this.Controls.Add(this.button_Back);
            this.Controls.Add(this.button_Next);
            this.Controls.Add(this.button_Cancel);
            this.Controls.Add(this.pictureBox_BottomGraphic);
            this.Controls.Add(this.pictureBox_RightGraphic);
            this.Controls.Add(this.pictureBox_TopRightGraphic);
            this.Controls.Add(this.pictureBox_LeftGraphic);
            this.Controls.Add(this.pictureBox_TopGraphic);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DlgPrereq_Old";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Priveren InstallUtilsCs dialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgPrereq_FormClosing);
            this.Shown += new System.EventHandler(this.DlgPrereq_Shown);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.DlgPrereq_MouseDown);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_OverallStatusIcon)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_BottomGraphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_RightGraphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TopRightGraphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_LeftGraphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_TopGraphic)).EndInit();
            this.tableLayoutPanel_Items.ResumeLayout(false);
            this.panel_WebBrowser.ResumeLayout(false);
            this.panel_Table.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.ComponentModel.IContainer components;
        private PictureBox pictureBox_TopGraphic;
        private PictureBox pictureBox_LeftGraphic;
        private PictureBox pictureBox_TopRightGraphic;
        private PictureBox pictureBox_RightGraphic;
        private PictureBox pictureBox_BottomGraphic;
        private Button button_Cancel;
        private Button button_Next;
        private Button button_Back;
        private Button button_Revalidate;
        private Label label_Header;
        private PictureBox pictureBox_OverallStatusIcon;
        private Label label_Explanation;
        /// <summary>
        /// Row 0 holds the three header labels; item rows start at row 1 in columns of 32, 360 and
        /// 169 pixels.
        /// </summary>
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_Items;
        private System.Windows.Forms.Label label_Column2Header;
        private System.Windows.Forms.Label label_Column3Header;
        private System.Windows.Forms.Label label_Column1Header;
        /// <summary>
        /// Shows the detail page of the selected item or the fallback page.
        /// </summary>
        private System.Windows.Forms.WebBrowser webBrowser_DetailInfo;
        private System.Windows.Forms.Panel panel_WebBrowser;
        private System.Windows.Forms.Panel panel_Table;
        /// <summary>
        /// Sized to zero at init, which hides it while its Text still carries m_strDlgInstanceID.
        /// </summary>
        private Label label_DlgID;
    }
}
