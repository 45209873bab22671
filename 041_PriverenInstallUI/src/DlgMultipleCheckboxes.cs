/*
 * Shows a wizard page with a scrollable list of checkboxes built from data, and returns the IDs
 * the user left checked. The caller first fills m_strExplanation and m_strCheckboxesInfo, and may
 * also fill m_strSelectedCheckboxes. m_strCheckboxesInfo is INI-like text with an [init] section
 * and one bracketed section per checkbox. InitDialogInstance parses this text into
 * m_listCheckboxes and builds one table row per checkbox. Each checkbox can list other checkbox
 * IDs whose clicks change its own checked or enabled state; UpdateCheckboxStates applies these
 * rules once after the table is built and again on each mouse click. On closing, the checked IDs
 * are written back to m_strSelectedCheckboxes as a pipe-delimited string.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Priveren.InstallUI
{
    /// <summary>
    /// Uses button_Next and m_strErrorMsg from Dlg_Template, along with InitTemplateDialogInstance,
    /// which InitDialogInstance calls before any work done here.
    /// </summary>
    public class DlgMultipleCheckboxes : Dlg_Template
    {
        #region Definition
        /// <summary>
        /// Holds one parsed checkbox section. Because it is a struct, adding it to m_listCheckboxes
        /// stores a copy. ParseInputInfo therefore reuses one local instance as a builder for every
        /// section and resets it after each commit.
        /// </summary>
        private struct structCheckboxInfoItem
        {
            /// <summary>
            /// Compared case-sensitively against the IDs in other items' rule lists. It is also
            /// placed at the end of the checkbox control name, and the rules and the result read it
            /// back from there.
            /// </summary>
            public string   strID;
            /// <summary>
            /// Set to true only by the value True, in any case. A section without this key produces
            /// a disabled checkbox.
            /// </summary>
            public bool     bInitiallyEnabled;
            /// <summary>
            /// A section is kept only when both this caption and strID are non-empty.
            /// </summary>
            public string   strCaption;
            public bool     bBold;
            public bool     bItalic;
            /// <summary>
            /// The eight rule lists hold IDs of other checkboxes and act on this item's own
            /// checkbox. The first word is what happens to this box; the second is the state the
            /// named box was clicked into. For example, astrUncheckedWithChecked = {"a"} on item b
            /// unchecks b when a is checked. Null means the item has no such rule.
            /// </summary>
            public string[] astrCheckedWithChecked;
            public string[] astrCheckedWithUnchecked;
            public string[] astrUncheckedWithChecked;
            public string[] astrUncheckedWithUnchecked;
            public string[] astrDisabledWithChecked;
            public string[] astrDisabledWithUnchecked;
            public string[] astrEnabledWithChecked;
            public string[] astrEnabledWithUnchecked;
        }
        #endregion

        #region Constants
        /// <summary>
        /// Keys of the [init] section, matched case-insensitively. Each one turns its flag on only
        /// when the value is True.
        /// </summary>
        private const string INIT_SECTION_ADD_ROW_SEPARATORS = "AddRowSeparators";
        private const string INIT_SECTION_SELECTION_REQUIRED = "SelectionRequired";

        /// <summary>
        /// Keys of a checkbox section, matched case-insensitively against the text before the first
        /// '=' on a line.
        /// </summary>
        private const string CHECKBOX_ID = "ID";
        private const string CHECKBOX_INITIALLY_ENABLED = "InitiallyEnabled";
        private const string CHECKBOX_CAPTION = "Caption";
        private const string CHECKBOX_CAPTION_STYLE_BOLD = "Bold";
        private const string CHECKBOX_CAPTION_STYLE_ITALIC = "Italic";
        private const string CHECKBOX_CHECKED_WITH_CHECKED = "CheckedWithChecked";
        private const string CHECKBOX_CHECKED_WITH_UNCHECKED = "CheckedWithUnchecked";
        private const string CHECKBOX_UNCHECKED_WITH_CHECKED = "UncheckedWithChecked";
        private const string CHECKBOX_UNCHECKED_WITH_UNCHECKED = "UncheckedWithUnchecked";
        private const string CHECKBOX_DISABLED_WITH_CHECKED = "DisabledWithChecked";
        private const string CHECKBOX_DISABLED_WITH_UNCHECKED = "DisabledWithUnchecked";
        private const string CHECKBOX_ENABLED_WITH_CHECKED = "EnabledWithChecked";
        private const string CHECKBOX_ENABLED_WITH_UNCHECKED = "EnabledWithUnchecked";
        #endregion

        #region Variables
        /// <summary>
        /// When true, a thin sunken label row is inserted between consecutive checkbox rows.
        /// </summary>
        private bool                                        bAddRowSeparators;
        /// <summary>
        /// When true, Next is enabled only while at least one checkbox is checked. When false, this
        /// class never touches Next.
        /// </summary>
        private bool                                        bSelectionRequired;
        /// <summary>
        /// The list order is both the display order and the tab order of the checkboxes.
        /// </summary>
        private List<structCheckboxInfoItem>                m_listCheckboxes;

        /// <summary>
        /// Text placed in label_Explanation above the list.
        /// </summary>
        public string                                       m_strExplanation;
        /// <summary>
        /// Raw input text that ParseInputInfo reads.
        /// </summary>
        public string                                       m_strCheckboxesInfo;
        /// <summary>
        /// Used in both directions. Before InitDialogInstance it holds IDs to pre-check, written as
        /// |id1|id2|. After the form closes it holds the checked IDs in the same form, or an empty
        /// string when none are checked.
        /// </summary>
        public string                                       m_strSelectedCheckboxes;

        private System.ComponentModel.IContainer            components;
        private IPLabel                                     label_Explanation;
        private System.Windows.Forms.TableLayoutPanel       tableLayoutPanel_CheckboxList;
        #endregion

        #region Ctor/Dtor/File Handling
        /// <summary>
        /// Only sets defaults. The public strings must be assigned before InitDialogInstance is
        /// called.
        /// </summary>
        public DlgMultipleCheckboxes()
        {
            InitializeComponent();

            this.bAddRowSeparators = false;
            this.bSelectionRequired = false;
            this.m_listCheckboxes = new List<structCheckboxInfoItem>();
            
            this.m_strExplanation = "";
            this.m_strCheckboxesInfo = "";

            this.m_strSelectedCheckboxes = "";
        }

        /// <summary>
        /// Returns false on empty input or when an exception is caught, and true otherwise. New
        /// items are appended to m_listCheckboxes, which is not cleared here. When nothing valid is
        /// parsed, SetCheckboxListTable shows its missing-info label.
        /// </summary>
        private bool ParseInputInfo()
        {
            if (String.IsNullOrEmpty(this.m_strCheckboxesInfo))
            {
                return false;
            }

            // Splitting on both CR and LF and dropping empty entries handles CRLF and LF line
            // endings the same way and skips blank lines.
            string[] aInputInfoLines = this.m_strCheckboxesInfo.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            // Lines that appear before any section header leave both flags false, so they are
            // ignored.
            bool bInitSection = false;
            bool bCheckboxSection = false;
            int iSectionIndex = 0;
            int iLoadedCheckboxCounter = 0;
            string strName = "";
            string strValues = "";

            try
            {
                // Every field is assigned up front because a struct local must be definitely
                // assigned before it can be copied into the list.
                structCheckboxInfoItem oParsingCheckboxItem;
                oParsingCheckboxItem.strID = "";
                oParsingCheckboxItem.bInitiallyEnabled = false;
                oParsingCheckboxItem.strCaption = "";
                oParsingCheckboxItem.bBold = false;
                oParsingCheckboxItem.bItalic = false;
                oParsingCheckboxItem.astrCheckedWithChecked = null;
                oParsingCheckboxItem.astrCheckedWithUnchecked = null;
                oParsingCheckboxItem.astrUncheckedWithChecked = null;
                oParsingCheckboxItem.astrUncheckedWithUnchecked = null;
                oParsingCheckboxItem.astrDisabledWithChecked = null;
                oParsingCheckboxItem.astrDisabledWithUnchecked = null;
                oParsingCheckboxItem.astrEnabledWithChecked = null;
                oParsingCheckboxItem.astrEnabledWithUnchecked = null;

                foreach (string strLine in aInputInfoLines)
                {
                    strName = "";
                    strValues = "";

                    // Any line starting with '[' is a header. [init], in any case, selects the
                    // settings section; any other bracketed text starts a new checkbox section,
                    // whatever its name.
                    if (strLine.StartsWith("["))
                    {
                        if (String.Compare(strLine, "[init]", true) == 0)
                        {
                            bInitSection = true;
                            bCheckboxSection = false;
                            continue;
                        }
                        else
                        {
                            bInitSection = false;
                            bCheckboxSection = true;

                            iSectionIndex++;

                            // A section is committed only when the next header arrives, and only
                            // if it has both an ID and a caption. If either is empty, nothing is
                            // added and the fields are not reset here, so the partly filled values
                            // become the starting values of the next section.
                            if ((oParsingCheckboxItem.strID.Length > 0)
                                && (oParsingCheckboxItem.strCaption.Length > 0))
                            {
                                this.m_listCheckboxes.Add(oParsingCheckboxItem);

                                iLoadedCheckboxCounter++;

                                oParsingCheckboxItem.strID = "";
                                oParsingCheckboxItem.bInitiallyEnabled = false;
                                oParsingCheckboxItem.strCaption = "";
                                oParsingCheckboxItem.bBold = false;
                                oParsingCheckboxItem.bItalic = false;
                                oParsingCheckboxItem.astrCheckedWithChecked = null;
                                oParsingCheckboxItem.astrCheckedWithUnchecked = null;
                                oParsingCheckboxItem.astrUncheckedWithChecked = null;
                                oParsingCheckboxItem.astrUncheckedWithUnchecked = null;
                                oParsingCheckboxItem.astrDisabledWithChecked = null;
                                oParsingCheckboxItem.astrDisabledWithUnchecked = null;
                                oParsingCheckboxItem.astrEnabledWithChecked = null;
                                oParsingCheckboxItem.astrEnabledWithUnchecked = null;
                            }
                        }
                    }
                    else
                    {
                        // Only the first '=' splits the line, so a value may itself contain '='.
                        // With no '=', the whole line is the name and the value is empty. With '='
                        // first, both stay empty and no key matches. Nothing is trimmed, so "ID =
                        // a" gives the name "ID ", which matches no key.
                        int iEqualPosition = strLine.IndexOf("=");
                        if (iEqualPosition < 0)
                        {
                            strName = strLine;
                            strValues = "";
                        }
                        else if (iEqualPosition != 0)
                        {
                            strName = strLine.Substring(0, iEqualPosition);
                            // A line ending in '=' leaves the value empty.
                            if (strLine.Length > (iEqualPosition + 1))
                            {
                                strValues = strLine.Substring(iEqualPosition + 1);
                            }
                        }

                        if (bInitSection)
                        {
                            // The two settings are checked independently. Any value other than
                            // True leaves the flag unchanged.
                            if ((String.Compare(strName, INIT_SECTION_ADD_ROW_SEPARATORS, true) == 0)
                                && (String.Compare(strValues, "True", true) == 0))
                            {
                                this.bAddRowSeparators = true;
                            }

                            if ((String.Compare(strName, INIT_SECTION_SELECTION_REQUIRED, true) == 0)
                                && (String.Compare(strValues, "True", true) == 0))
                            {
                                this.bSelectionRequired = true;
                            }
                        }

                        if (bCheckboxSection)
                        {
                            // When a key repeats within a section, the last line wins, because
                            // each match simply overwrites the field.
                            if (String.Compare(strName, CHECKBOX_ID, true) == 0)
                            {
                                oParsingCheckboxItem.strID = strValues;
                            }

                            if (String.Compare(strName, CHECKBOX_INITIALLY_ENABLED, true) == 0)
                            {
                                if (String.Compare(strValues, "True", true) == 0)
                                {
                                    oParsingCheckboxItem.bInitiallyEnabled = true;
                                }
                                else
                                {
                                    oParsingCheckboxItem.bInitiallyEnabled = false;
                                }
                            }

                            if (String.Compare(strName, CHECKBOX_CAPTION, true) == 0)
                            {
                                oParsingCheckboxItem.strCaption = strValues;
                            }

                            if (String.Compare(strName, CHECKBOX_CAPTION_STYLE_BOLD, true) == 0)
                            {
                                if (String.Compare(strValues, "True", true) == 0)
                                {
                                    oParsingCheckboxItem.bBold = true;
                                }
                                else
                                {
                                    oParsingCheckboxItem.bBold = false;
                                }
                            }

                            if (String.Compare(strName, CHECKBOX_CAPTION_STYLE_ITALIC, true) == 0)
                            {
                                if (String.Compare(strValues, "True", true) == 0)
                                {
                                    oParsingCheckboxItem.bItalic = true;
                                }
                                else
                                {
                                    oParsingCheckboxItem.bItalic = false;
                                }
                            }

                            // Rule lists are split on commas and empty entries are dropped, but
                            // entries are not trimmed. "a, b" yields "a" and " b", and " b"
                            // matches only an ID written with the same leading space.
                            if (String.Compare(strName, CHECKBOX_CHECKED_WITH_CHECKED, true) == 0)
                            {
                                string[] aCheckboxCheckedWithCheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrCheckedWithChecked = aCheckboxCheckedWithCheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_CHECKED_WITH_UNCHECKED, true) == 0)
                            {
                                string[] aCheckboxCheckedWithUncheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrCheckedWithUnchecked = aCheckboxCheckedWithUncheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_UNCHECKED_WITH_CHECKED, true) == 0)
                            {
                                string[] aCheckboxUncheckedWithCheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrUncheckedWithChecked = aCheckboxUncheckedWithCheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_UNCHECKED_WITH_UNCHECKED, true) == 0)
                            {
                                string[] aCheckboxUncheckedWithUncheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrUncheckedWithUnchecked = aCheckboxUncheckedWithUncheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_DISABLED_WITH_CHECKED, true) == 0)
                            {
                                string[] aCheckboxDisabledWithCheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrDisabledWithChecked = aCheckboxDisabledWithCheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_DISABLED_WITH_UNCHECKED, true) == 0)
                            {
                                string[] aCheckboxDisabledWithUncheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrDisabledWithUnchecked = aCheckboxDisabledWithUncheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_ENABLED_WITH_CHECKED, true) == 0)
                            {
                                string[] aCheckboxEnabledWithCheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrEnabledWithChecked = aCheckboxEnabledWithCheckedItems;
                            }

                            if (String.Compare(strName, CHECKBOX_ENABLED_WITH_UNCHECKED, true) == 0)
                            {
                                string[] aCheckboxEnabledWithUncheckedItems = strValues.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                                oParsingCheckboxItem.astrEnabledWithUnchecked = aCheckboxEnabledWithUncheckedItems;
                            }
                        }
                    }
                }

                // Handle the last item.
                if ((oParsingCheckboxItem.strID.Length > 0)
                    && (oParsingCheckboxItem.strCaption.Length > 0))
                {
                    // The final section has no following header, so it is committed here under the
                    // same ID-and-caption rule.
                    this.m_listCheckboxes.Add(oParsingCheckboxItem);

                    iLoadedCheckboxCounter++;
                }
            }
            catch (Exception exThreadAbortException)
            {
                // The error text is appended to the inherited message and shown at once.
                // Checkboxes committed before the failure stay in the list.
                this.m_strErrorMsg += "Exception occurred while parsing input data:\r\n" + exThreadAbortException.ToString() + "\r\n";

                MessageBox.Show(this.m_strErrorMsg);

                return false;
            }

            return true;
        }
        #endregion

        #region Transition/Progress
        /// <summary>
        /// Builds the panel rows from m_listCheckboxes, applies the dependency rules to the initial
        /// states, then updates Next. Layout is suspended for the whole build so the panel lays out
        /// once at the end.
        /// </summary>
        private void SetCheckboxListTable()
        {
            this.tableLayoutPanel_CheckboxList.SuspendLayout();

            // In both the null and the empty case, one label goes into cell 0,0 and the method
            // returns before Next is evaluated.
            if (this.m_listCheckboxes == null)
            {
                IPLabel oDisplayLabel = new IPLabel();
                oDisplayLabel.AutoSize = true;
                oDisplayLabel.Dock = DockStyle.Fill;
                oDisplayLabel.Text = "Missing input info.";
                oDisplayLabel.VerticalTextAlign = IPLabel.TextAlign.center;
                oDisplayLabel.CSSClass = "font12 colormain bold";

                tableLayoutPanel_CheckboxList.Controls.Add(oDisplayLabel, 0, 0);

                tableLayoutPanel_CheckboxList.ResumeLayout();

                return;
            }

            if (this.m_listCheckboxes.Count == 0)
            {
                IPLabel oDisplayLabel = new IPLabel();
                oDisplayLabel.AutoSize = true;
                oDisplayLabel.Dock = DockStyle.Fill;
                oDisplayLabel.Text = "Missing input info.";
                oDisplayLabel.VerticalTextAlign = IPLabel.TextAlign.center;
                oDisplayLabel.CSSClass = "font12 colormain bold";

                tableLayoutPanel_CheckboxList.Controls.Add(oDisplayLabel, 0, 0);

                tableLayoutPanel_CheckboxList.ResumeLayout();

                return;
            }

            try
            {
                // Right padding equal to the system scrollbar width keeps room for the vertical
                // scrollbar beside the checkboxes.
                tableLayoutPanel_CheckboxList.Padding = new Padding(0, 0, SystemInformation.VerticalScrollBarWidth, 0);

                tableLayoutPanel_CheckboxList.VerticalScroll.Enabled = true;
                tableLayoutPanel_CheckboxList.VerticalScroll.Visible = true;
                tableLayoutPanel_CheckboxList.HorizontalScroll.Enabled = false;
                tableLayoutPanel_CheckboxList.HorizontalScroll.Visible = false;

                // The six fixed 50-pixel rows from the designer are cleared here; every row added
                // below is AutoSize.
                tableLayoutPanel_CheckboxList.ColumnStyles.Clear();
                tableLayoutPanel_CheckboxList.ColumnCount = 1;
                tableLayoutPanel_CheckboxList.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));

                tableLayoutPanel_CheckboxList.RowStyles.Clear();
                tableLayoutPanel_CheckboxList.RowCount = 0;

                // Counts table rows, not checkboxes. With separators on, three items take rows 0,
                // 2 and 4 for checkboxes, rows 1 and 3 for separators, and row 5 for the trailing
                // empty label.
                int iCurrentRowIndex = 0;
                // Checkboxes get consecutive tab indexes in list order, starting at 4.
                int iTabIndex = 4;

                foreach (structCheckboxInfoItem oCurCheckboxInfoItem in this.m_listCheckboxes)
                {
                    // The row-index test prevents a separator above the first checkbox.
                    if ((this.bAddRowSeparators == true)
                        && (iCurrentRowIndex > 0))
                    {
                        // Add a row for row separator.
                        tableLayoutPanel_CheckboxList.RowCount += 1;
                        tableLayoutPanel_CheckboxList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                        Label curLabel_RowSeparator = new Label();
                        // Separators are plain Labels whose names lack "_Checkbox_", so every loop
                        // that looks for IPCheckBox skips them.
                        curLabel_RowSeparator.Name = "Row" + iCurrentRowIndex + "_column1separator";
                        curLabel_RowSeparator.BorderStyle = BorderStyle.Fixed3D;
                        curLabel_RowSeparator.Size = new Size(tableLayoutPanel_CheckboxList.Size.Width, 2);
                        curLabel_RowSeparator.Margin = new Padding(0);
                        curLabel_RowSeparator.Dock = DockStyle.Fill;
                        curLabel_RowSeparator.BackColor = Color.White;
                        curLabel_RowSeparator.ForeColor = SystemColors.ControlText;
                        curLabel_RowSeparator.Cursor = Cursors.Default;
                        curLabel_RowSeparator.TabStop = false;

                        tableLayoutPanel_CheckboxList.Controls.Add(curLabel_RowSeparator, 0, iCurrentRowIndex);

                        iCurrentRowIndex++;
                    }

                    // Add a row for the checkbox.
                    tableLayoutPanel_CheckboxList.RowCount += 1;
                    tableLayoutPanel_CheckboxList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                    IPCheckBox oCheckbox_CurCheckbox = new IPCheckBox();
                    // The name RowN_Checkbox_ID carries two things. The unique row prefix lets
                    // UpdateCheckboxStates tell the clicked box from the others. The ID after the
                    // last underscore is used for rule lookup and for the returned selection.
                    oCheckbox_CurCheckbox.Name = "Row" + iCurrentRowIndex + "_Checkbox_" + oCurCheckboxInfoItem.strID;
                    oCheckbox_CurCheckbox.Text = oCurCheckboxInfoItem.strCaption;
                    oCheckbox_CurCheckbox.Size = new System.Drawing.Size();
                    oCheckbox_CurCheckbox.AutoSize = true;
                    oCheckbox_CurCheckbox.Dock = DockStyle.Fill;
                    oCheckbox_CurCheckbox.Anchor = AnchorStyles.Left;
                    oCheckbox_CurCheckbox.Margin = new Padding(25, 5, 10, 5);
                    oCheckbox_CurCheckbox.TextAlign = ContentAlignment.MiddleLeft;

                    FontStyle curFontStyle = FontStyle.Regular;
                    if (oCurCheckboxInfoItem.bBold)
                    {
                        curFontStyle = curFontStyle | FontStyle.Bold;
                    }
                    if (oCurCheckboxInfoItem.bItalic)
                    {
                        curFontStyle = curFontStyle | FontStyle.Italic;
                    }
                    oCheckbox_CurCheckbox.Font = new Font("Arial", 12F, curFontStyle, GraphicsUnit.Pixel, (byte)(0));

                    // Wrapping the ID in pipes matches whole entries only. With "|ab|c|", the ID
                    // "a" is not found, so that box starts unchecked.
                    if (this.m_strSelectedCheckboxes.IndexOf("|" + oCurCheckboxInfoItem.strID + "|") < 0)
                    {
                        oCheckbox_CurCheckbox.Checked = false;
                    }
                    else
                    {
                        oCheckbox_CurCheckbox.Checked = true;
                    }

                    // A box starts disabled unless its section said InitiallyEnabled=True. Rules
                    // applied below may still change this.
                    if (oCurCheckboxInfoItem.bInitiallyEnabled)
                    {
                        oCheckbox_CurCheckbox.Enabled = true;
                    }
                    else
                    {
                        oCheckbox_CurCheckbox.Enabled = false;
                    }
                    oCheckbox_CurCheckbox.TabStop = true;
                    oCheckbox_CurCheckbox.TabIndex = iTabIndex;
                    iTabIndex++;

                    // Only MouseClick is wired up, so rules and the Next check run on mouse
                    // clicks. A toggle made with the keyboard does not raise this event.
                    oCheckbox_CurCheckbox.MouseClick += new MouseEventHandler(checkBox_CurCheckbox_MouseClick);

                    tableLayoutPanel_CheckboxList.Controls.Add(oCheckbox_CurCheckbox, 0, iCurrentRowIndex);

                    iCurrentRowIndex++;
                }

                // Add an empty row to make some space at the end.
                tableLayoutPanel_CheckboxList.RowCount += 1;
                tableLayoutPanel_CheckboxList.RowStyles.Add(new RowStyle(SizeType.AutoSize));

                Label curLabel_EmptyLabel = new Label();
                curLabel_EmptyLabel.Name = "Row" + iCurrentRowIndex + "_Empty";
                curLabel_EmptyLabel.AutoSize = true;
                curLabel_EmptyLabel.Dock = DockStyle.Fill;
                curLabel_EmptyLabel.Size = new System.Drawing.Size();
                curLabel_EmptyLabel.Font = new Font("Arial", 8F, FontStyle.Regular, GraphicsUnit.Pixel, ((byte)(0)));
                curLabel_EmptyLabel.Text = " ";
                curLabel_EmptyLabel.TextAlign = ContentAlignment.MiddleLeft;
                curLabel_EmptyLabel.TabStop = false;

                tableLayoutPanel_CheckboxList.Controls.Add(curLabel_EmptyLabel, 0, iCurrentRowIndex);

                iCurrentRowIndex++;
            }
            catch (Exception exThreadAbortException)
            {
                // A failure here is recorded but not shown. The rule pass and the Next update
                // below still run over whatever controls were already added.
                this.m_strErrorMsg += "Exception occurred while loading data into checkbox list table:\r\n" + exThreadAbortException.ToString() + "\r\n";
            }

            // Handle initial check state of all empty fields to make sure that the list is current according to above processing.
            foreach (Control curControl in this.tableLayoutPanel_CheckboxList.Controls)
            {
                // Make sure a checkbox is being handled.
                if (curControl is IPCheckBox)
                {
                    IPCheckBox curCheckbox = (IPCheckBox)curControl;
                    // Each checkbox is treated as if it had just been clicked, in Controls order,
                    // so its starting state drives the rules of the others. A later box's rules
                    // can override changes made for an earlier one. Changes made here raise no
                    // MouseClick, so they do not cascade further.
                    this.UpdateCheckboxStates(curCheckbox);
                }
            }

            this.UpdateNextButtonState();

            this.tableLayoutPanel_CheckboxList.ResumeLayout();

            this.PerformLayout();
        }

        /// <summary>
        /// Checked boxes are counted whether or not they are enabled. Example: with
        /// SelectionRequired on and only a disabled box checked, Next is still enabled.
        /// </summary>
        private void UpdateNextButtonState()
        {
            if (this.bSelectionRequired == true)
            {
                int iCheckedCheckboxes = 0;
                foreach (Control curControl in this.tableLayoutPanel_CheckboxList.Controls)
                {
                    // Make sure a checkbox is being handled.
                    if (curControl is IPCheckBox)
                    {
                        if (((IPCheckBox)curControl).Checked)
                        {
                            iCheckedCheckboxes++;
                        }
                    }
                }

                if (iCheckedCheckboxes == 0)
                {
                    button_Next.Enabled = false;
                }
                else
                {
                    button_Next.Enabled = true;
                }
            }
        }

        /// <summary>
        /// For every checkbox other than the clicked one, applies that box's rules that name the
        /// clicked box's ID. Any exception is caught and dropped, so states already changed stay as
        /// they are.
        /// </summary>
        private void UpdateCheckboxStates(IPCheckBox clickedCheckbox)
        {
            this.tableLayoutPanel_CheckboxList.SuspendLayout();

            try
            {
                // For the name Row3_Checkbox_b, element 0 is "Row3" and the last element is "b".
                // An ID containing '_' yields only the text after its final underscore.
                string[] aCheckboxNameElements = clickedCheckbox.Name.Split(new char[] { '_' });
                // Get the name of the clicked checkbox.
                string sClickedCheckboxName = aCheckboxNameElements[0];
                // Get the ID of the clicked checkbox.
                string sClickedCheckboxID = aCheckboxNameElements[aCheckboxNameElements.Length - 1];

                foreach (Control curControl in this.tableLayoutPanel_CheckboxList.Controls)
                {
                    // Make sure a checkbox is being handled.
                    if (curControl is IPCheckBox)
                    {
                        IPCheckBox curCheckbox = (IPCheckBox)curControl;

                        string[] aCurrentNameElements = curCheckbox.Name.Split(new char[] { '_' });
                        // Get the name of the current checkbox.
                        string sCurrentCheckboxName = aCurrentNameElements[0];
                        // Get the ID of the current checkbox.
                        string sCurrentCheckboxID = aCurrentNameElements[aCurrentNameElements.Length - 1];

                        // If it's not the checkbox the user clicked on, then do something, otherwise leave it alone
                        if (String.Compare(sClickedCheckboxName, sCurrentCheckboxName, true) != 0)
                        {
                            // Looks up the rule lists of the box being updated, not of the clicked
                            // box, using a case-sensitive ID compare. If several items share that
                            // ID, the rules of every match are applied.
                            foreach (structCheckboxInfoItem oCurCheckboxInfoItem in this.m_listCheckboxes)
                            {
                                if (String.Compare(oCurCheckboxInfoItem.strID, sCurrentCheckboxID) == 0)
                                {
                                    // If the user clicked this checkbox and it is now checked.
                                    if (clickedCheckbox.Checked)
                                    {
                                        // If this checkbox should be checked when currentCheckbox is checked.
                                        if (oCurCheckboxInfoItem.astrCheckedWithChecked != null)
                                        {
                                            // Within one branch, the check rule runs before the
                                            // uncheck rule, and disable runs before enable. If
                                            // both lists of a pair name the clicked ID, unchecked
                                            // and enabled win.
                                            foreach (string curID in oCurCheckboxInfoItem.astrCheckedWithChecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Checked = true;
                                                }
                                            }
                                        }
                                        // If this checkbox should be unchecked when currentCheckbox is checked.
                                        if (oCurCheckboxInfoItem.astrUncheckedWithChecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrUncheckedWithChecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Checked = false;
                                                }
                                            }
                                        }
                                        // If this checkbox should be disabled when currentCheckbox is checked.
                                        if (oCurCheckboxInfoItem.astrDisabledWithChecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrDisabledWithChecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Enabled = false;
                                                }
                                            }
                                        }
                                        // If this checkbox should be enabled when currentCheckbox is checked.
                                        if (oCurCheckboxInfoItem.astrEnabledWithChecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrEnabledWithChecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Enabled = true;
                                                }
                                            }
                                        }
                                    }
                                    // If the user clicked this checkbox and it is now unchecked.
                                    else
                                    {
                                        // If this checkbox should be checked when currentCheckbox is unchecked.
                                        if (oCurCheckboxInfoItem.astrCheckedWithUnchecked != null)
                                        {
                                            // The unchecked branch uses separate lists. For
                                            // example, if item b has only DisabledWithChecked=a,
                                            // checking a disables b, and unchecking a leaves b
                                            // disabled unless b also has EnabledWithUnchecked=a.
                                            foreach (string curID in oCurCheckboxInfoItem.astrCheckedWithUnchecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Checked = true;
                                                }
                                            }
                                        }
                                        // If this checkbox should be unchecked when currentCheckbox is unchecked.
                                        if (oCurCheckboxInfoItem.astrUncheckedWithUnchecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrUncheckedWithUnchecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Checked = false;
                                                }
                                            }
                                        }
                                        // If this checkbox should be disabled when currentCheckbox is unchecked.
                                        if (oCurCheckboxInfoItem.astrDisabledWithUnchecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrDisabledWithUnchecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Enabled = false;
                                                }
                                            }
                                        }
                                        // If this checkbox should be enabled when currentCheckbox is unchecked.
                                        if (oCurCheckboxInfoItem.astrEnabledWithUnchecked != null)
                                        {
                                            foreach (string curID in oCurCheckboxInfoItem.astrEnabledWithUnchecked)
                                            {
                                                if (String.Compare(curID, sClickedCheckboxID) == 0)
                                                {
                                                    curCheckbox.Enabled = true;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch
            {
                ;
            }

            this.tableLayoutPanel_CheckboxList.ResumeLayout();
        }
        #endregion

        #region Process Flow
        /// <summary>
        /// The call order matters: parsing fills the list and the flags that SetCheckboxListTable
        /// reads, together with m_strSelectedCheckboxes. Always returns 0, and the result of
        /// ParseInputInfo is not passed on.
        /// </summary>
        public Int32 InitDialogInstance()
        {
            Int32 iReturn = 0;

            InitTemplateDialogInstance();

            ParseInputInfo();

            this.label_Explanation.Text = this.m_strExplanation;

            SetCheckboxListTable();

            return iReturn;
        }

        /// <summary>
        /// Runs on any close of the form and replaces m_strSelectedCheckboxes with the checked IDs
        /// in table order. Example: with a and c checked, the result is "|a|c|"; with nothing
        /// checked, it is an empty string.
        /// </summary>
        private void DlgMultipleCheckboxes_FormClosing(object sender, FormClosingEventArgs e)
        {
            this.m_strSelectedCheckboxes = "";

            try
            {
                foreach (Control curControl in this.tableLayoutPanel_CheckboxList.Controls)
                {
                    // Make sure a checkbox is being handled.
                    if (curControl is IPCheckBox)
                    {
                        // The "> 0" test holds for every checkbox name built here, because the Row
                        // prefix comes before "_Checkbox_". Boxes that are checked but disabled
                        // are still included.
                        if ((curControl.Name.IndexOf("_Checkbox_") > 0) && (((IPCheckBox)curControl).Checked))
                        {
                            string[] aCheckboxNameElements = curControl.Name.Split(new char[] { '_' });
                            this.m_strSelectedCheckboxes += "|" + aCheckboxNameElements[aCheckboxNameElements.Length - 1];
                        }
                    }
                }
                // The closing pipe is added only after at least one ID, so an empty selection
                // stays an empty string and every entry is pipe-bounded on both sides.
                if (this.m_strSelectedCheckboxes.Length > 0)
                {
                    this.m_strSelectedCheckboxes += "|";
                }
            }
            catch (Exception exThreadAbortException)
            {
                this.m_strErrorMsg += "Exception occurred while processing return data:\r\n" + exThreadAbortException.ToString() + "\r\n";
            }
        }

        /// <summary>
        /// Moves keyboard focus to the panel whenever the mouse pointer enters it.
        /// </summary>
        private void tableLayoutPanel_CheckboxList_MouseEnter(object sender, EventArgs e)
        {
            this.tableLayoutPanel_CheckboxList.Focus();
        }

        /// <summary>
        /// Ignores senders that are not IPCheckBox. Rules run before the Next update so the checked
        /// count reflects changes made by the rules.
        /// </summary>
        private void checkBox_CurCheckbox_MouseClick(object sender, MouseEventArgs e)
        {
            if (!(sender is Control))
            {
                return;
            }

            Control curControl = (Control)sender;
            if (!(curControl is IPCheckBox))
            {
                return;
            }

            IPCheckBox curCheckbox = (IPCheckBox)curControl;
            this.UpdateCheckboxStates(curCheckbox);
            this.UpdateNextButtonState();
        }
        #endregion

        #region UI Handling
        /// <summary>
        /// Disposes designer components when disposing is true, then lets the base form release its
        /// own resources.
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
        /// Designer layout. Positions the explanation label and the scrollable single-column panel,
        /// wires MouseEnter and FormClosing, and moves both new controls to the front of the
        /// z-order. The six fixed rows set here are replaced by SetCheckboxListTable.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.tableLayoutPanel_CheckboxList = new System.Windows.Forms.TableLayoutPanel();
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
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 110);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 80);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_CheckboxList
            // 
            this.tableLayoutPanel_CheckboxList.AutoScroll = true;
            this.tableLayoutPanel_CheckboxList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.tableLayoutPanel_CheckboxList.ColumnCount = 1;
            this.tableLayoutPanel_CheckboxList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.tableLayoutPanel_CheckboxList.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.tableLayoutPanel_CheckboxList.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.tableLayoutPanel_CheckboxList.Location = new System.Drawing.Point(225, 198);
            this.tableLayoutPanel_CheckboxList.Name = "tableLayoutPanel_CheckboxList";
            this.tableLayoutPanel_CheckboxList.RowCount = 6;
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_CheckboxList.Size = new System.Drawing.Size(513, 285);
            this.tableLayoutPanel_CheckboxList.TabIndex = 29;
            this.tableLayoutPanel_CheckboxList.MouseEnter += new System.EventHandler(this.tableLayoutPanel_CheckboxList_MouseEnter);
            // 
            // DlgMultipleCheckboxes
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.tableLayoutPanel_CheckboxList);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgMultipleCheckboxes";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgMultipleCheckboxes_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_CheckboxList, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
