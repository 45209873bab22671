/*
 * A Windows Forms installer page that lets the user pick an option from a drop-down and shows a
 * different panel for each choice: a text panel for index 0, and three edit fields plus a checkbox
 * for index 1. The caller fills the public fields, calls InitDialogInstance to copy them into the
 * controls, and then shows the form. The selected index is written back to m_Index as soon as it
 * changes, while the edit texts and the checkbox state are copied back only when the form closes.
 * The caller then reads the results from the same public fields.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace Priveren.InstallUI {
    public class DlgValvoVexCloudStorage : Dlg_Template {

        #region Member(s)
        /// <summary>
        /// The DLG explanation text
        /// </summary>
        public string m_strExplanation;

        /// <summary>
        /// The drop-down caption
        /// </summary>
        public string m_strListBox1Caption;

        /// <summary>
        /// The Option 0 Text Caption
        /// </summary>
        public string m_strOption0Text;

        /// <summary>
        /// Edit/Textbox 1 Caption
        /// </summary>
        public string m_strTextbox1Caption;

        /// <summary>
        /// Edit/Textbox 2 Caption
        /// </summary>
        public string m_strTextbox2Caption;

        /// <summary>
        /// Edit/Textbox 3 Caption
        /// </summary>
        public string m_strTextbox3Caption;

        /// <summary>
        /// The edit field MaxLength for Edit1
        /// </summary>
        public string m_strTextbox1MaxLength;

        /// <summary>
        /// The edit field MaxLength for Edit2
        /// </summary>
        public string m_strTextbox2MaxLength;

        /// <summary>
        /// The edit field MaxLength for Edit3
        /// </summary>
        public string m_strTextbox3MaxLength;

        /// <summary>
        /// The checkbox caption
        /// </summary>
        public string m_strCheckbox1Caption;

        /// <summary>
        /// The string(s) to display in selection list
        /// </summary>
        public List<string> m_listOptions;

        /// <summary>
        /// The string to display in the Edit 1 field
        /// </summary>
        public string m_strEdit1;

        /// <summary>
        /// The string to display in the Edit 2 field
        /// </summary>
        public string m_strEdit2;

        /// <summary>
        /// The string to display in the Edit 3 field
        /// </summary>
        public string m_strEdit3;

        /// <summary>
        /// The index to display in the drop-down
        /// </summary>
        public int m_Index;

        /// <summary>
        /// Is checkbox1 checked
        /// </summary>
        public bool m_bCheckBox1;
        #endregion

        /// <summary>
        /// Constructor.
        /// </summary>
        public DlgValvoVexCloudStorage()
            : base() {
            // This call must come first, because the field defaults and InitDialogInstance both
            // rely on the controls that it creates.
            InitializeComponent();

            m_strExplanation = "";
            m_strListBox1Caption = "";
            m_strOption0Text = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strTextbox3Caption = "";
            m_strTextbox1MaxLength = "";
            m_strTextbox2MaxLength = "";
            m_strTextbox3MaxLength = "";
            m_strCheckbox1Caption = "";
            m_listOptions = new List<string>();
            m_strEdit1 = "";
            m_strEdit2 = "";
            m_strEdit3 = "";
            m_bCheckBox1 = false;
            m_Index = 0;
        }
        /// <summary>
        /// Run this after setting the public fields and before showing the form; it always returns
        /// 0.
        /// </summary>
        public int InitDialogInstance() {
            int Result = 0;
            InitTemplateDialogInstance();

            Explanation.Text = m_strExplanation;

            OptionCaption.Text = m_strListBox1Caption;

            Option0Text.Text = m_strOption0Text;

            Edit1Caption.Text = m_strTextbox1Caption;
            Edit2Caption.Text = m_strTextbox2Caption;
            Edit3Caption.Text = m_strTextbox3Caption;
            CheckBox1.Text = m_strCheckbox1Caption;
            // A text that is not a number makes Convert.ToInt32 throw, and the empty catch
            // swallows that error. A value of 0 or less is skipped too. In both cases the control
            // keeps its default MaxLength, while "64" caps the field at 64 characters.
            if (!string.IsNullOrEmpty(m_strTextbox1MaxLength)) {
                try {
                    int maxLength = Convert.ToInt32(m_strTextbox1MaxLength);
                    if (maxLength > 0) {
                        Edit1.MaxLength = maxLength;
                    }
                } catch { }
            }
            if (!string.IsNullOrEmpty(m_strTextbox2MaxLength)) {
                try {
                    int maxLength = Convert.ToInt32(m_strTextbox2MaxLength);
                    if (maxLength > 0) {
                        Edit2.MaxLength = maxLength;
                    }
                } catch { }
            }
            if (!string.IsNullOrEmpty(m_strTextbox3MaxLength)) {
                try {
                    int maxLength = Convert.ToInt32(m_strTextbox3MaxLength);
                    if (maxLength > 0) {
                        Edit3.MaxLength = maxLength;
                    }
                } catch { }
            }

            // Empty strings are skipped, which shifts the indices of the items after them. With
            // {"", "Local", "Cloud"}, "Local" becomes item 0 and "Cloud" item 1, so m_Index must
            // count only the non-empty entries.
            foreach (string s in m_listOptions) {
                if (s.Length > 0) {
                    Option.Items.Add(s);
                }
            }

            Edit1.Text = m_strEdit1;

            Edit2.Text = m_strEdit2;

            Edit3.Text = m_strEdit3;

            CheckBox1.Checked = m_bCheckBox1;

            // m_Index must be a valid index into the added items, or -1; otherwise ComboBox throws
            // ArgumentOutOfRangeException. Setting it here raises SelectedIndexChanged, which sets
            // the panel visibility for the starting choice.
            Option.SelectedIndex = m_Index;

            return Result;
        }

        /// <summary>
        /// m_Index follows every selection change while the form is open, so the caller sees the
        /// final choice without waiting for FormClosing.
        /// </summary>
        void Option_SelectedIndexChanged(object sender, EventArgs e) {

            m_Index = Option.SelectedIndex;

            // Only indices 0 and 1 switch panels. Any other index, including -1, leaves the
            // visibility from the previous selection unchanged.
            if (Option.SelectedIndex == 0) {
                panel0.Visible = true;
                panel1.Visible = false;
            }

            if (Option.SelectedIndex == 1) {
                panel0.Visible = false;
                panel1.Visible = true;
            }

        }
        /// <summary>
        /// This copy-back runs for every close, whether by Next, Back or Cancel, so the caller
        /// receives the edited values whichever way the form was left.
        /// </summary>
        void DlgValvoVexCloudStorage_FormClosing(object sender, FormClosingEventArgs e) {
            m_strEdit1 = Edit1.Text;

            m_strEdit2 = Edit2.Text;

            m_strEdit3 = Edit3.Text;

            m_bCheckBox1 = CheckBox1.Checked;
        }

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }



        private System.ComponentModel.IContainer components = null;
        private IPTextBox Edit1;
        private IPTextBox Edit2;
        private IPTextBox Edit3;
        private IPLabel Explanation;
        private System.Windows.Forms.ComboBox Option;
        private IPLabel Option0Text;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel0;

        private IPLabel OptionCaption;
        private IPLabel Edit3Caption;
        private IPLabel Edit2Caption;
        private IPLabel Edit1Caption;
        private Label label1;
        private IPCheckBox CheckBox1;

        /// <summary>
        /// Control positions and sizes come from the resource file, keyed by control name. Each
        /// SetChildIndex(…, 0) moves its control to the front in turn, so OptionCaption, set last,
        /// ends up frontmost. SuspendLayout and ResumeLayout bracket the setup so that layout is
        /// computed once at the end.
        /// </summary>
        private void InitializeComponent() {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DlgValvoVexCloudStorage));
            this.Edit1 = new Priveren.InstallUI.IPTextBox();
            this.Edit2 = new Priveren.InstallUI.IPTextBox();
            this.Edit3 = new Priveren.InstallUI.IPTextBox();
            this.Explanation = new Priveren.InstallUI.IPLabel();
            this.Option = new System.Windows.Forms.ComboBox();
            this.Option0Text = new Priveren.InstallUI.IPLabel();
            this.panel1 = new System.Windows.Forms.Panel();
            this.CheckBox1 = new Priveren.InstallUI.IPCheckBox();
            this.Edit3Caption = new Priveren.InstallUI.IPLabel();
            this.Edit2Caption = new Priveren.InstallUI.IPLabel();
            this.Edit1Caption = new Priveren.InstallUI.IPLabel();
            this.panel0 = new System.Windows.Forms.Panel();
            this.OptionCaption = new Priveren.InstallUI.IPLabel();
            this.label1 = new System.Windows.Forms.Label();
            this.panel1.SuspendLayout();
            this.panel0.SuspendLayout();
            this.SuspendLayout();
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
            this.TitleClose.FlatAppearance.BorderSize = 0;
            this.Edit1.IPUseCustom = false;
            resources.ApplyResources(this.Edit1, "Edit1");
            this.Edit1.Name = "Edit1";
            this.Edit2.IPUseCustom = false;
            resources.ApplyResources(this.Edit2, "Edit2");
            this.Edit2.Name = "Edit2";
            this.Edit3.IPUseCustom = false;
            resources.ApplyResources(this.Edit3, "Edit3");
            this.Edit3.Name = "Edit3";
            this.Explanation.AllowWebBrowserDrop = false;
            this.Explanation.CSSClass = "font12 colormain";
            this.Explanation.CSSDivClass = "";
            resources.ApplyResources(this.Explanation, "Explanation");
            this.Explanation.Name = "Explanation";
            this.Explanation.ScriptErrorsSuppressed = true;
            this.Explanation.ScrollBarsEnabled = false;
            this.Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.Option.BackColor = System.Drawing.SystemColors.Window;
            this.Option.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.Option, "Option");
            this.Option.FormattingEnabled = true;
            this.Option.Name = "Option";
            this.Option.SelectedIndexChanged += new System.EventHandler(this.Option_SelectedIndexChanged);
            this.Option0Text.AllowWebBrowserDrop = false;
            this.Option0Text.CSSClass = "font12 colormain";
            this.Option0Text.CSSDivClass = "colorcloudbackground";
            resources.ApplyResources(this.Option0Text, "Option0Text");
            this.Option0Text.Name = "Option0Text";
            this.Option0Text.ScriptErrorsSuppressed = true;
            this.Option0Text.ScrollBarsEnabled = false;
            this.Option0Text.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.panel1.BackColor = System.Drawing.Color.FromArgb(239, 242, 242);
            this.panel1.Controls.Add(this.CheckBox1);
            this.panel1.Controls.Add(this.Edit3Caption);
            this.panel1.Controls.Add(this.Edit2Caption);
            this.panel1.Controls.Add(this.Edit1Caption);
            this.panel1.Controls.Add(this.Edit1);
            this.panel1.Controls.Add(this.Edit2);
            this.panel1.Controls.Add(this.Edit3);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            this.CheckBox1.IPUseCustom = false;
            resources.ApplyResources(this.CheckBox1, "CheckBox1");
            this.CheckBox1.Name = "CheckBox1";
            this.CheckBox1.UseVisualStyleBackColor = true;
            this.Edit3Caption.AllowWebBrowserDrop = false;
            this.Edit3Caption.CSSClass = "font12 colormain bold";
            this.Edit3Caption.CSSDivClass = "colorcloudbackground";
            resources.ApplyResources(this.Edit3Caption, "Edit3Caption");
            this.Edit3Caption.Name = "Edit3Caption";
            this.Edit3Caption.ScriptErrorsSuppressed = true;
            this.Edit3Caption.ScrollBarsEnabled = false;
            this.Edit3Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.Edit2Caption.AllowWebBrowserDrop = false;
            this.Edit2Caption.CSSClass = "font12 colormain bold";
            this.Edit2Caption.CSSDivClass = "colorcloudbackground";
            resources.ApplyResources(this.Edit2Caption, "Edit2Caption");
            this.Edit2Caption.Name = "Edit2Caption";
            this.Edit2Caption.ScriptErrorsSuppressed = true;
            this.Edit2Caption.ScrollBarsEnabled = false;
            this.Edit2Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.Edit1Caption.AllowWebBrowserDrop = false;
            this.Edit1Caption.CSSClass = "font12 colormain bold";
            this.Edit1Caption.CSSDivClass = "colorcloudbackground";
            resources.ApplyResources(this.Edit1Caption, "Edit1Caption");
            this.Edit1Caption.Name = "Edit1Caption";
            this.Edit1Caption.ScriptErrorsSuppressed = true;
            this.Edit1Caption.ScrollBarsEnabled = false;
            this.Edit1Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.panel0.BackColor = System.Drawing.Color.FromArgb(239, 242, 242);
            this.panel0.Controls.Add(this.Option0Text);
            resources.ApplyResources(this.panel0, "panel0");
            this.panel0.Name = "panel0";
            this.OptionCaption.AllowWebBrowserDrop = false;
            this.OptionCaption.CSSClass = "font12 colormain bold";
            this.OptionCaption.CSSDivClass = "";
            resources.ApplyResources(this.OptionCaption, "OptionCaption");
            this.OptionCaption.Name = "OptionCaption";
            this.OptionCaption.ScriptErrorsSuppressed = true;
            this.OptionCaption.ScrollBarsEnabled = false;
            this.OptionCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            this.label1.BackColor = System.Drawing.Color.FromArgb(239, 242, 242);
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.OptionCaption);
            this.Controls.Add(this.panel1);
            this.Controls.Add(this.panel0);
            this.Controls.Add(this.Option);
            this.Controls.Add(this.Explanation);
            this.Controls.Add(this.label1);
            this.Name = "DlgValvoVexCloudStorage";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgValvoVexCloudStorage_FormClosing);
            this.Controls.SetChildIndex(this.label1, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.Explanation, 0);
            this.Controls.SetChildIndex(this.Option, 0);
            this.Controls.SetChildIndex(this.panel0, 0);
            this.Controls.SetChildIndex(this.panel1, 0);
            this.Controls.SetChildIndex(this.OptionCaption, 0);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel0.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion Component Designer generated code
    }
}
