/*
 * Builds one row of a product-selection tree: a check box or radio button, an optional icon and a
 * title/description block, laid out left to right in a single-row TableLayoutPanel. Rows are
 * linked into a tree through the public parent and child fields, and a change to one row's
 * selection is pushed to related rows according to TreeSelectionType. Radio rows report to their
 * parent, which updates the siblings with their handlers detached so the change does not bounce
 * back. GetResult turns the current state into an "ID=1" or "ID=0" string.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public class SelectProductLayoutPanel : TableLayoutPanel
    {
        /// <summary>
        /// Holds the product data passed to the second constructor; the parameterless constructor
        /// never sets it.
        /// </summary>
        private DlgSelectProducts3.structProduct m_ProductInfo;
        /// <summary>
        /// The tree links are public and are never filled here, so whoever builds the rows must set
        /// the children and parent before selection changes can spread.
        /// </summary>
        public List<SelectProductLayoutPanel> m_listChildProduct;
        public SelectProductLayoutPanel m_ParentProduct;
        /// <summary>
        /// One delegate instance is kept so that DisableEvent can remove exactly the handler the
        /// constructor added; it stays null for the parameterless root panel.
        /// </summary>
        private EventHandler OnClick;

        /// <summary>
        /// Chooses how a check box change spreads: Type1 checks the parent on check and clears the
        /// children on uncheck, Type2 checks all children on check, and None does nothing.
        /// </summary>
        public DlgSelectProducts3.SelectionType TreeSelectionType { get; set; }

        private const string CONTROL_NAME_SELECTPRODUCT_PANEL = "ProductPanel_";
        private const string CONTROL_NAME_SELECTPRODUCT_TEXTPANEL = "TextPanel_";
        private const string CONTROL_NAME_SELECTPRODUCT_SELECTION = "Selection_";
        private const string CONTROL_NAME_SELECTPRODUCT_ICON = "Icon_";
        private const string CONTROL_NAME_SELECTPRODUCT_TITLE = "Title_";
        private const string CONTROL_NAME_SELECTPRODUCT_DESCRIPTION = "Desc_";

        //Control
        private LinkLabel labelDesc;
        private LinkLabel labelTitle;
        private Control Selection;
        private Label Icon;
        private TableLayoutPanel TextPanel;

        /// <summary>
        /// Sizes are in pixels (GraphicsUnit.Pixel), not points, so the text does not scale with
        /// the display DPI.
        /// </summary>
        private System.Drawing.Font fontTitle = new Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel, 0);
        private System.Drawing.Font fontDescription = new Font("Tahoma", 11, FontStyle.Regular, GraphicsUnit.Pixel, 0);

        private System.Drawing.Color colorTitle = Color.FromArgb(255, 0, 0, 0);
        private System.Drawing.Color colorDescription = Color.FromArgb(255, 65, 80, 81);
        private System.Drawing.Color colorLink = Color.FromArgb(26, 130, 144);

        /// <summary>
        /// Reads or writes the Checked state of whichever control this row holds; a row without a
        /// selection control reads false and ignores writes. Writing fires CheckedChanged if the
        /// handler is attached, so the tree rules run on the target row too.
        /// </summary>
        public bool SetSelection
        {
            get
            {
                if (Selection is IPCheckBox)
                {
                    return (((IPCheckBox)Selection).Checked);
                }
                else if (Selection is IPRadioButton)
                {
                    return (((IPRadioButton)Selection).Checked);
                }

                return false;
            }

            set
            {
                if (Selection is IPCheckBox)
                {
                    ((IPCheckBox)Selection).Checked = value;
                }

                if (Selection is IPRadioButton)
                {
                    ((IPRadioButton)Selection).Checked = value;
                }
            }
        }

        /// <summary>
        /// Returns the title's screen X minus 2 pixels, for example 120 when the title sits at
        /// screen X 122. It needs a title label, which exists only when strTitle is non-empty.
        /// </summary>
        public int GetOffset()
        {
            return ((labelTitle.Parent.PointToScreen(labelTitle.Location).X) - 2);
        }

        /// <summary>
        /// Builds "ID=" plus "1" or "0" from the control state, for example "Office=1" for a
        /// checked row. A row with no selection control gets nothing after the "=".
        /// </summary>
        public string GetResult()
        {
            string strInfo = "";

            strInfo = m_ProductInfo.strID + "=";
            if (Selection is IPCheckBox)
            {
                if (((IPCheckBox)Selection).Checked)
                {
                    strInfo = strInfo + "1";
                }
                else
                {
                    strInfo = strInfo + "0";
                }
            }
            if (Selection is IPRadioButton)
            {
                if (((IPRadioButton)Selection).Checked)
                {
                    strInfo = strInfo + "1";
                }
                else
                {
                    strInfo = strInfo + "0";
                }
            }

            return strInfo;
        }

        /// <summary>
        /// Creates the empty, auto-sized top container named "ProductPanel_Top". It has no
        /// selection control, so SetSelection, GetResult and the event methods have nothing to act
        /// on here.
        /// </summary>
        public SelectProductLayoutPanel()
        {
            m_listChildProduct = new List<SelectProductLayoutPanel>();

            TreeSelectionType = DlgSelectProducts3.SelectionType.None;

            this.SuspendLayout();
            this.Name = CONTROL_NAME_SELECTPRODUCT_PANEL + "Top";
            this.AutoSize = true;
            this.Size = new System.Drawing.Size();
            this.Dock = DockStyle.Left;
            this.Margin = new Padding(0, 0, 0, 0);

            this.ColumnCount = 1;
            this.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));

            this.ResumeLayout();
        }

        /// <summary>
        /// Builds a product row. Cells are added in a fixed order: the selection control in column
        /// 0, then the icon, then the text panel, and ColumnCount grows by one for each optional
        /// cell.
        /// </summary>
        public SelectProductLayoutPanel(DlgSelectProducts3.structProduct Product, int nOffset)
        {
            m_listChildProduct = new List<SelectProductLayoutPanel>();
            m_ProductInfo = Product;

            this.SuspendLayout();
            this.Name = CONTROL_NAME_SELECTPRODUCT_PANEL + m_ProductInfo.strID;
            this.AutoSize = true;
            this.Size = new System.Drawing.Size();
            this.Dock = DockStyle.Left;
            this.Margin = new Padding(0, 3, 0, 0);

            this.ColumnCount = 1;
            this.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));

            // The icon counts only when a path is given and the image loads; a failed load is
            // swallowed, and the label is then never added.
            bool bIconExisted = true;
            if(!string.IsNullOrEmpty(m_ProductInfo.strIcon))
            {
                Icon = new Label();
                Icon.Name = CONTROL_NAME_SELECTPRODUCT_ICON + m_ProductInfo.strID;
                Icon.Margin = new Padding(0, 0, 2, 0);
                Icon.ImageAlign = ContentAlignment.MiddleLeft;
                // Kept hidden until the selection control has been added, so the icon takes the
                // next column after it.
                Icon.Visible = false;
                try
                {
                    Icon.Image = Image.FromFile(m_ProductInfo.strIcon);
                }
                catch
                {
                    bIconExisted = false;
                }
            }
            else
            {
                bIconExisted = false;
            }

            // Created before either control is built, so the same delegate is both attached here
            // and detached later.
            OnClick = new EventHandler(this.SelectionChanged);
            if (m_ProductInfo.bRadioButton)
            {
                Selection = new IPRadioButton();
                var radioButton = (IPRadioButton) Selection;
                radioButton.Name = CONTROL_NAME_SELECTPRODUCT_SELECTION + m_ProductInfo.strID;
                radioButton.Text = "";
                radioButton.Checked = m_ProductInfo.bSelected;
                radioButton.Enabled = m_ProductInfo.bEnabled;
                radioButton.Dock = DockStyle.Fill;
                radioButton.CheckAlign = ContentAlignment.TopLeft;
                // With an icon, the box is centered vertically against the image; without one it
                // sits at the top, level with the title line.
                if (bIconExisted ==true)
                {
                    radioButton.CheckAlign = ContentAlignment.MiddleLeft;
                }

                radioButton.Size = new System.Drawing.Size();
                radioButton.AutoSize = true;
                radioButton.TabStop = true;
                radioButton.CheckedChanged += this.OnClick;
                this.Controls.Add(radioButton, 0, 0);
            }
            else
            {
                Selection = new IPCheckBox();
                var checkBox = (IPCheckBox) Selection;
                checkBox.Name = CONTROL_NAME_SELECTPRODUCT_SELECTION + m_ProductInfo.strID;
                checkBox.Text = "";
                checkBox.Checked = m_ProductInfo.bSelected;
                checkBox.Enabled = m_ProductInfo.bEnabled;
                checkBox.Dock = DockStyle.Fill;
                checkBox.CheckAlign = ContentAlignment.TopLeft;
                if (bIconExisted == true)
                {
                    checkBox.CheckAlign = ContentAlignment.MiddleLeft;
                }

                checkBox.Size = new System.Drawing.Size();
                // nOffset indents only check boxes; radio rows ignore it.
                checkBox.Padding = new Padding(nOffset, 0, 0, 0);
                checkBox.AutoSize = true;
                checkBox.TabStop = true;
                checkBox.CheckedChanged += this.OnClick;
                this.Controls.Add(checkBox, 0, 0);
            }

            if (bIconExisted == true)
            {
                Icon.Visible = true;
                Icon.Size = new Size(Icon.Image.Width + 2, Icon.Image.Height + 2);
                Icon.Click += new EventHandler(this.IconClicked);

                this.ColumnCount++;
                this.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
                // Column -1 lets the TableLayoutPanel put the icon in the next free cell of row 0,
                // after the selection control.
                this.Controls.Add(Icon, -1, 0);
            }

            // The description is built only inside this block, so a product with a description but
            // no title shows no text at all.
            if (!string.IsNullOrEmpty(m_ProductInfo.strTitle))
            {
                this.labelTitle = new System.Windows.Forms.LinkLabel();
                labelTitle.Name = CONTROL_NAME_SELECTPRODUCT_TITLE + m_ProductInfo.strID;
                labelTitle.Size = new System.Drawing.Size();
                labelTitle.AutoSize = true;
                labelTitle.Margin = new System.Windows.Forms.Padding(0, 2, 0, 0);
                labelTitle.TextAlign = ContentAlignment.MiddleLeft;
                labelTitle.Font = fontTitle;
                labelTitle.ForeColor = colorTitle;
                // Clicking the label text toggles the selection only when the text holds no link,
                // so clicking a link does not also change the selection.
                if(string.IsNullOrEmpty(m_ProductInfo.strTitleLinkText))
                {
                    labelTitle.Click += new EventHandler(this.LabelClicked);
                }
                UIUtils.SetLinkLabel(labelTitle, m_ProductInfo.strTitle, m_ProductInfo.strTitleLinkText, m_ProductInfo.strTitleURL);
                labelTitle.LinkColor = colorLink;
                // The link color and click handler are set after UIUtils.SetLinkLabel has filled
                // in the text and link.
                labelTitle.LinkClicked += new LinkLabelLinkClickedEventHandler(LinkClicked);

                if (!string.IsNullOrEmpty(m_ProductInfo.strDescription))
                {
                    this.labelDesc = new System.Windows.Forms.LinkLabel();
                    labelDesc.Name = CONTROL_NAME_SELECTPRODUCT_DESCRIPTION + m_ProductInfo.strID;
                    labelDesc.Size = new System.Drawing.Size();
                    labelDesc.AutoSize = true;
                    labelDesc.Margin = new System.Windows.Forms.Padding(0, 0, 2, 2);
                    labelDesc.TextAlign = ContentAlignment.MiddleLeft;
                    labelDesc.Font = fontDescription;
                    labelDesc.ForeColor = colorDescription;
                    if (string.IsNullOrEmpty(m_ProductInfo.strDescriptionLinkText))
                    {
                        labelDesc.Click += new EventHandler(this.LabelClicked);
                    }
                    UIUtils.SetLinkLabel(labelDesc, m_ProductInfo.strDescription + " ", m_ProductInfo.strDescriptionLinkText, m_ProductInfo.strDescriptionURL);
                    labelDesc.LinkColor = colorLink;
                    labelDesc.LinkClicked += new LinkLabelLinkClickedEventHandler(LinkClicked);
                }

                this.TextPanel = new System.Windows.Forms.TableLayoutPanel();
                this.TextPanel.Name = CONTROL_NAME_SELECTPRODUCT_TEXTPANEL + m_ProductInfo.strID;
                this.TextPanel.ColumnCount = 1;
                this.TextPanel.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
                this.TextPanel.Dock = DockStyle.None;
                this.TextPanel.Size = new System.Drawing.Size();
                this.TextPanel.AutoSize = true;
                this.TextPanel.Margin = new System.Windows.Forms.Padding(0, 0, 0, 0);
                // Title and description split the height 50/50 when both exist; a title alone
                // takes the whole single row.
                if (this.labelDesc != null)
                {
                    this.TextPanel.RowCount = 2;
                    this.TextPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50));
                    this.TextPanel.Controls.Add(labelTitle, 0, 0);
                    this.TextPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 50));
                    this.TextPanel.Controls.Add(labelDesc, 0, 1);
                }
                else
                {
                    this.TextPanel.RowCount = 1;
                    this.TextPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
                    this.TextPanel.Controls.Add(labelTitle, 0, 0);
                }

                this.ColumnCount++;
                this.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
                this.Controls.Add(this.TextPanel, -1, 0);
            }

            // Refresh runs while layout is still suspended; ResumeLayout then does the pending
            // layout pass.
            this.Refresh();

            this.ResumeLayout();
        }

        /// <summary>
        /// Detaches the CheckedChanged handler so SetSelection can be written without running the
        /// tree rules. Each call must be paired with one EnableEvent, because calling EnableEvent
        /// twice attaches the handler twice.
        /// </summary>
        public void DisableEvent()
        {
            if (OnClick != null)
            {
                if (Selection is IPCheckBox)
                {
                    ((IPCheckBox)Selection).CheckedChanged -= OnClick;
                }
                if (Selection is IPRadioButton)
                {
                    ((IPRadioButton)Selection).CheckedChanged -= OnClick;
                }
            }
        }

        public void EnableEvent()
        {
            if (OnClick != null)
            {
                if (Selection is IPCheckBox)
                {
                    ((IPCheckBox)Selection).CheckedChanged += OnClick;
                }
                if (Selection is IPRadioButton)
                {
                    ((IPRadioButton)Selection).CheckedChanged += OnClick;
                }
            }
        }

        /// <summary>
        /// Runs on every CheckedChanged, both checking and unchecking. Writes to a parent or child
        /// go through SetSelection, which fires that row's own handler, so a rule can spread
        /// several levels. For example, checking a Type1 grandchild checks its parent, and that
        /// parent's handler then checks the grandparent.
        /// </summary>
        private void SelectionChanged(object sender, EventArgs e)
        {
            if(Selection is IPCheckBox)
            {
                IPCheckBox checkBox = (IPCheckBox)Selection;

                switch(TreeSelectionType)
                {
                    case DlgSelectProducts3.SelectionType.Type1:
                        if(checkBox.Checked)
                        {
                            if (m_ParentProduct != null)
                            {
                                m_ParentProduct.SetSelection = true;
                            }
                        }
                        else
                        {
                            if (m_listChildProduct.Count > 0)
                            {
                                foreach (var product in m_listChildProduct)
                                {
                                    product.SetSelection = false;
                                }
                            }
                        }
                        break;
                    case DlgSelectProducts3.SelectionType.Type2:
                        break;
                    default:
                        break;
                }

                // Type2 is handled here and not in the switch: checking the row checks every
                // child, while unchecking leaves the children as they are.
                if(TreeSelectionType == DlgSelectProducts3.SelectionType.Type2)
                {
                    if (checkBox.Checked)
                    {
                        if (m_listChildProduct.Count > 0)
                        {
                            foreach (var product in m_listChildProduct)
                            {
                                product.SetSelection = true;
                            }
                        }
                    }
                }
            }

            // A radio row passes the inverse of its state to the parent. Checking it makes the
            // parent clear the sibling rows, and unchecking it makes the parent set them.
            if(Selection is IPRadioButton)
            {
                IPRadioButton radioButton = (IPRadioButton)Selection;
                if (m_ParentProduct != null)
                {
                    m_ParentProduct.RadioSelectionChanged(m_ProductInfo.strID, !(radioButton.Checked));
                }
            }
        }

        /// <summary>
        /// Writes bValue to every child except the one whose ID is strID. Each child's handler is
        /// detached around the write so the child does not call back into this parent and start
        /// another round. Failures for any single child are swallowed so the loop reaches the rest.
        /// </summary>
        private void RadioSelectionChanged(string strID, bool bValue)
        {
            if (m_listChildProduct.Count > 0)
            {
                foreach (var product in m_listChildProduct)
                {
                    try
                    {
                        string strIDChild = "";
                        try
                        {
                            strIDChild = product.m_ProductInfo.strID;
                        }
                        catch
                        {
                            strIDChild = "";
                        }

                        if (strIDChild != strID)
                        {
                            product.DisableEvent();
                            product.SetSelection = bValue;
                            product.EnableEvent();
                        }
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// The icon behaves like the label text, so clicking it toggles the selection the same way.
        /// </summary>
        private void IconClicked(object sender, EventArgs e)
        {
            LabelClicked(sender, e);
        }

        /// <summary>
        /// Only enabled controls react. A check box is flipped and its parent checked, even when
        /// the flip clears it. A radio button is always set to checked, so its siblings are
        /// cleared.
        /// </summary>
        private void LabelClicked(object sender, EventArgs e)
        {

            if (Selection is IPCheckBox)
            {
                IPCheckBox checkBox = (IPCheckBox)Selection;
                if(checkBox.Enabled)
                {
                    checkBox.Checked = !checkBox.Checked;
                    if (m_ParentProduct != null)
                    {
                        m_ParentProduct.SetSelection = true;
                    }
                    // The Checked change above has already fired CheckedChanged through OnClick
                    // while the handler is attached; the tree rules are then also run directly
                    // here.
                    SelectionChanged(sender, e);
                }
            }

            if (Selection is IPRadioButton)
            {
                IPRadioButton radioButton = (IPRadioButton)Selection;
                if(radioButton.Enabled)
                {
                    radioButton.Checked = true;
                    if (m_ParentProduct != null)
                    {
                        // After the assignment above, !Checked is false, so the parent clears
                        // every sibling radio row.
                        m_ParentProduct.RadioSelectionChanged(m_ProductInfo.strID, !(radioButton.Checked));
                    }
                    SelectionChanged(sender, e);
                }
            }
        }

        /// <summary>
        /// Opens the link data only when it is a string starting with "www" or "http"; other link
        /// data is ignored. A failure to start the process is shown to the user in a message box
        /// with the full exception text and does not propagate.
        /// </summary>
        private void LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            var link = e.Link.LinkData as string;
            if (link != null && (link.StartsWith("www") || link.StartsWith("http")))
            {
                try
                {
                    System.Diagnostics.Process.Start(link);
                }
                catch (Exception exc)
                {
                    MessageBox.Show("An error occurred while attempting to open '" + link + "':\r\n" + exc.ToString());
                }
            }
        }
    }
}
