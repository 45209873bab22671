/*
 * Turns a text description of selectable products into a scrollable, indented list of selection
 * rows, and reports the user's choices when the form closes. The caller fills the public string
 * fields and TreeSelectionType, then calls InitDialogInstance. That call parses m_strProductsInfo
 * into m_ProductData and builds one SelectProductLayoutPanel per product inside
 * SelectProductsPanel. Rows are linked to parent and child rows under an invisible root panel, so
 * selection changes can spread along the tree. On closing, each product row adds an "ID=0" or
 * "ID=1" entry to m_strReturnData.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgSelectProducts3 : Dlg_Template
    {
        /// <summary>
        /// Chooses how check-box rows pass changes along the tree in
        /// SelectProductLayoutPanel.SelectionChanged. With Type1, checking a row checks its parent
        /// and unchecking clears its children. With Type2, checking a row checks its children. None
        /// passes nothing on.
        /// </summary>
        public enum SelectionType
        {
            None,
            Type1,
            Type2
        }
        /// <summary>
        /// One parsed product section. It is stored only when both strID and strTitle are
        /// non-empty. strParentID links it to the product with that ID, and an empty value makes it
        /// a top-level row.
        /// </summary>
        public struct structProduct
        {
            public string strID;
            public string strParentID;
            public bool bSelected;
            public bool bEnabled;
            public bool bRadioButton;
            public string strTitle;
            public string strTitleLinkText;
            public string strTitleURL;
            public string strIcon;
            public string strDescription;
            public string strDescriptionLinkText;
            public string strDescriptionURL;
            public int nLevel;
        }

        public string m_strExplanation;
        public string m_strExplanation2;
        public string m_strProductsInfo;
        public string m_strReturnData;
        /// <summary>
        /// Holds products in the order their sections appear in m_strProductsInfo; the tree is
        /// rebuilt from this flat list by matching strParentID against strID.
        /// </summary>
        private List<structProduct> m_ProductData;

        /// <summary>
        /// Copied onto the root panel in InitDialogInstance and from there onto every row, so it
        /// must be set before that call.
        /// </summary>
        public SelectionType TreeSelectionType;

        public DlgSelectProducts3() : base()
        {
            InitializeComponent();

            m_strExplanation = "";
            m_strExplanation2 = "";
            m_strProductsInfo = "";
            m_strReturnData = "";
            m_ProductData = new List<structProduct>();

            TreeSelectionType = SelectionType.None;

            // The designer's styles are replaced with one auto-sized column and no rows, because
            // CreatePanelStructure appends one row per product; AutoScroll covers lists taller
            // than the panel.
            SelectProductsPanel.AutoScroll = true;
            SelectProductsPanel.Controls.Clear();
            SelectProductsPanel.ColumnStyles.Clear();
            SelectProductsPanel.RowStyles.Clear();
            SelectProductsPanel.BorderStyle = BorderStyle.FixedSingle;
            SelectProductsPanel.ColumnCount = 1;
            SelectProductsPanel.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            SelectProductsPanel.RowCount = 0;
        }

        /// <summary>
        /// Must be called after the public fields are set. It returns 0 whether or not the product
        /// text parsed.
        /// </summary>
        public int InitDialogInstance()
        {
            int nRetCode = 0;

            InitTemplateDialogInstance();

            ParseProductInfo();

            linkExplanation.Text = m_strExplanation;

            linkExplanation2.Text = m_strExplanation2;
            if (string.IsNullOrEmpty(m_strExplanation2))
            {
                linkExplanation2.Visible = false;
            }

            SelectProductsPanel.SuspendLayout();

            // The root panel is never added to the form. It only carries TreeSelectionType down to
            // the rows and collects the top-level rows as its children, which lets top-level radio
            // buttons exclude one another.
            var TopPanel = new SelectProductLayoutPanel();
            TopPanel.TreeSelectionType = TreeSelectionType;
            if (m_ProductData.Count > 0)
            {
                // Top-level products are those with a null or empty strParentID; children are
                // found inside CreatePanelStructure. A product whose strParentID names no listed
                // ID is never shown.
                IEnumerable<structProduct> query = from queryProd in m_ProductData
                                                   where (queryProd.strParentID == null || queryProd.strParentID.Length == 0)
                                                   select queryProd;
                CreatePanelStructure(TopPanel, query, 0);
            }

            SelectProductsPanel.ResumeLayout();

            return nRetCode;
        }

        /// <summary>
        /// Reads INI-style text in which a line starting with "[" closes the current section and
        /// each other line is a Field=Value pair, with field names compared case-insensitively.
        /// Returns false for empty input or after an exception; sections stored before the
        /// exception stay in m_ProductData.
        /// </summary>
        private bool ParseProductInfo()
        {
            int nPos;
            string strField;
            string strContent;

            strField = "";
            strContent = "";

            if (string.IsNullOrEmpty(m_strProductsInfo))
            {
                return false;
            }

            try
            {
                var ProductInfoLines = m_strProductsInfo.Split(new char[] {'\r', '\n'}, StringSplitOptions.RemoveEmptyEntries);

                structProduct NewProduct;
                NewProduct.strID = "";
                NewProduct.bEnabled = true;
                NewProduct.bSelected = false;
                NewProduct.strTitle = "";
                NewProduct.strTitleLinkText = "";
                NewProduct.strTitleURL = "";
                NewProduct.strIcon = "";
                NewProduct.strDescription = "";
                NewProduct.strDescriptionLinkText = "";
                NewProduct.strDescriptionURL = "";
                NewProduct.strParentID = "";
                NewProduct.bRadioButton = false;
                NewProduct.nLevel = 0;
                foreach (var NewLine in ProductInfoLines)
                {
                    strField = "";
                    strContent = "";
                    if (NewLine.StartsWith("[")) //new item
                    {
                        // A section missing ID or Title is not stored and its fields are not
                        // reset, so values already read carry over into the next section.
                        if (NewProduct.strID.Length > 0 && NewProduct.strTitle.Length > 0) //insert old item
                        {
                            m_ProductData.Add(NewProduct);

                            NewProduct.strID = "";
                            NewProduct.bEnabled = true;
                            NewProduct.bSelected = false;
                            NewProduct.strTitle = "";
                            NewProduct.strTitleLinkText = "";
                            NewProduct.strTitleURL = "";
                            NewProduct.strIcon = "";
                            NewProduct.strDescription = "";
                            NewProduct.strDescriptionLinkText = "";
                            NewProduct.strDescriptionURL = "";
                            NewProduct.strParentID = "";
                            NewProduct.bRadioButton = false;
                            NewProduct.nLevel = 0;
                        }
                    }
                    else
                    {
                        // A line without "=" is read as a field with empty content, and a line
                        // starting with "=" sets nothing. For flags only the content "0" means
                        // false, so "Selected" alone or "Selected=yes" both select the product.
                        nPos = NewLine.IndexOf("=");
                        if (nPos < 0)
                        {
                            strField = NewLine;
                            strContent = "";
                        }
                        else if (nPos > 0)
                        {
                            strField = NewLine.Substring(0, nPos);
                            if (NewLine.Length > nPos + 1)
                            {
                                strContent = NewLine.Substring(nPos + 1);
                            }
                            // A fixed marker sequence inside a value becomes a CRLF line break,
                            // which lets one input line carry a multi-line value.
                            strContent = strContent.Replace("@@Pp~~pP@@", "\r\n");
                        }

                        if (String.Compare(strField, "ID", true) == 0)
                        {
                            NewProduct.strID = strContent;
                        }
                        if (String.Compare(strField, "RadioButtonEnabled", true) == 0)
                        {
                            if (String.Compare(strContent, "0", true) == 0)
                            {
                                NewProduct.bRadioButton = false;
                            }
                            else
                            {
                                NewProduct.bRadioButton = true;
                            }
                        }
                        if (String.Compare(strField, "Selected", true) == 0)
                        {
                            if (String.Compare(strContent, "0", true) == 0)
                            {
                                NewProduct.bSelected = false;
                            }
                            else
                            {
                                NewProduct.bSelected = true;
                            }
                        }
                        if (String.Compare(strField, "Enabled", true) == 0)
                        {
                            if (String.Compare(strContent, "0", true) == 0)
                            {
                                NewProduct.bEnabled = false;
                            }
                            else
                            {
                                NewProduct.bEnabled = true;
                            }
                        }
                        if (String.Compare(strField, "Title", true) == 0)
                        {
                            NewProduct.strTitle = strContent;
                        }
                        if (String.Compare(strField, "TitleLinkText", true) == 0)
                        {
                            NewProduct.strTitleLinkText = strContent;
                        }
                        if (String.Compare(strField, "TitleLinkURL", true) == 0)
                        {
                            NewProduct.strTitleURL = strContent;
                        }
                        if (String.Compare(strField, "Icon", true) == 0)
                        {
                            NewProduct.strIcon = strContent;
                        }
                        if (String.Compare(strField, "Description", true) == 0)
                        {
                            NewProduct.strDescription = strContent;
                        }
                        if (String.Compare(strField, "DescriptionLinkText", true) == 0)
                        {
                            NewProduct.strDescriptionLinkText = strContent;
                        }
                        if (String.Compare(strField, "DescriptionLinkURL", true) == 0)
                        {
                            NewProduct.strDescriptionURL = strContent;
                        }
                        if (String.Compare(strField, "ParentID", true) == 0)
                        {
                            NewProduct.strParentID = strContent;
                        }
                    }
                }
                // The last section has no following "[" line, so it is stored here under the same
                // ID and Title rule.
                if (NewProduct.strID.Length > 0 && NewProduct.strTitle.Length > 0) //insert old item
                {
                    m_ProductData.Add(NewProduct);
                }
            }
            catch (Exception exc)
            {
                m_strErrorMsg += ("Exception occurred while reading product info data:\r\n" + exc.ToString() + "\r\n");
                MessageBox.Show(m_strErrorMsg);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Adds each product in query as a new row, then recurses into that product's children
        /// before the next sibling, so rows appear in depth-first order. For root A with children B
        /// and C, the rows are A, B, C, a blank label closing the B/C group, then a blank label
        /// closing the root group.
        /// </summary>
        private void CreatePanelStructure(SelectProductLayoutPanel Panel, IEnumerable<structProduct> query,
            int nPixelOffset)
        {
            Label TempLabel;

            foreach (var product in query)
            {
                var ProductPanel = new SelectProductLayoutPanel(product, nPixelOffset);

                //add Product panel to DlgSelectProduct panel
                SelectProductsPanel.RowCount++;
                SelectProductsPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                SelectProductsPanel.Controls.Add(ProductPanel, 0, -1);

                //add to parent & set parent & type for child
                if (Panel != null)
                {
                    // Children take TreeSelectionType from their parent panel, so the value set on
                    // the root reaches every level.
                    ProductPanel.m_ParentProduct = Panel;
                    ProductPanel.TreeSelectionType = Panel.TreeSelectionType;

                    if (Panel.m_listChildProduct != null)
                    {
                        Panel.m_listChildProduct.Add(ProductPanel);
                    }
                }

                // Children are matched by exact, case-sensitive comparison of strParentID with
                // this product's strID. The count decides whether to recurse, so childless
                // products add no closing blank row.
                IEnumerable<structProduct> res = m_ProductData.Where(queryProd=>queryProd.strParentID.Equals(product.strID));
                int nCount = m_ProductData.Count(queryProd => queryProd.strParentID.Equals(product.strID));

                if (nCount > 0)
                {
                    // The children's offset comes from where this row's title label sits, so each
                    // level is indented under its parent's title.
                    CreatePanelStructure(ProductPanel, res, ProductPanel.GetOffset());
                }
            }

            SelectProductsPanel.RowCount++;
            SelectProductsPanel.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            TempLabel = new Label();
            SelectProductsPanel.Controls.Add(TempLabel, 0, -1);
        }

        /// <summary>
        /// Builds m_strReturnData from the rows in display order and skips the blank labels. For
        /// rows A checked, B unchecked and C checked, the result is "A=1;B=0;C=1". The root panel
        /// is not among the controls and adds nothing.
        /// </summary>
        private void DlgSelectProducts3_FormClosing(object sender, FormClosingEventArgs e)
        {
            string strResult = "";

            foreach (Control control in SelectProductsPanel.Controls)
            {
                if (control is SelectProductLayoutPanel)
                {
                    SelectProductLayoutPanel product = (SelectProductLayoutPanel) control;

                    if(string.IsNullOrEmpty(strResult))
                    {
                        strResult = product.GetResult();
                    }
                    else
                    {
                        strResult = strResult + ";" + product.GetResult();
                    }
                }
            }

            m_strReturnData = strResult;
        }
    }
}
