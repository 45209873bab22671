/*
 * An installer page that asks for a serial number, with up to three check-box options, two HTML
 * link captions, an optional drop-down and a footer. The public m_ fields carry both input and
 * output. InitDialogInstance copies them onto the controls and hides any control whose caption is
 * empty, so the fields must be set before it runs. While the page is open, the click handlers keep
 * Option 2 and Option 3 mutually exclusive. When Option 1 is exclusive, checking it locks out the
 * serial box and the other two options. On closing, the serial text, the three check states and
 * the drop-down choice are copied back into the same fields.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    /// <summary>
    /// button_Back, button_Next, linkLabel_Cancel and InitTemplateDialogInstance come from
    /// Dlg_Template; this page only restyles, reorders or clicks them.
    /// </summary>
    public class DlgSerialNumber2 : Dlg_Template
    {
        /// <summary>
        /// Threshold for the Shown handler: the serial box gets focus only while its text is
        /// shorter than this.
        /// </summary>
        private const int SERIAL_NUM_LENGTH = 15;
        private const int UAP_LENGTH = 8;

        public string m_strExplanation;

        public string m_strTextbox1Caption;

        public string m_strButton1Caption;

        /// <summary>
        /// An empty caption hides its check box and forces it unchecked.
        /// </summary>
        public string m_strOption1Caption;
        public string m_strOption2Caption;
        public string m_strOption3Caption;

        public string m_strHyperlink1Caption;
        public string m_strHyperlink2Caption;
        /// <summary>
        /// An empty caption hides both the drop-down and its label.
        /// </summary>
        public string m_strComboBox_DropdownCaption;
        public List<string> m_listCombobox;

        /// <summary>
        /// Input is the item to preselect; output is the chosen item, updated on close only when
        /// the drop-down is visible and has a selection.
        /// </summary>
        public string m_strSelection;

        public string m_strOptionsHeader;

        public string m_strFooter;

        /// <summary>
        /// Prefills the serial box, and after closing holds its final text.
        /// </summary>
        public string m_strSerialNumber;
        public bool m_bOption1;
        public bool m_bOption2;
        public bool m_bOption3;
        public bool m_bDisableTextbox1;
        /// <summary>
        /// When true and Option 1 is shown, checking Option 1 disables the serial box and clears
        /// and disables Options 2 and 3.
        /// </summary>
        public bool m_bOption1IsExclusive;
        /// <summary>
        /// Both flags are set true together, only by a '#next' link in Hyperlink2; nothing here
        /// clears them after the constructor.
        /// </summary>
        public Boolean m_Hyperlink2ClicksNext;
        public Boolean m_Hyperlink2Clicked;

        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Explanation;
        private IPLabel label_Textbox1Caption;
        private IPTextBox textBox_SerialNumber;
        private IPCheckBox checkBox_Option1;
        private IPLabel linkLabel_Hyperlink1;
        private IPLabel linkLabel_Hyperlink2;
        private IPLabel label_OptionsHeader;
        private IPCheckBox checkBox_Option2;
        private IPCheckBox checkBox_Option3;
        private IPLabel linkLabel_Footer;
        private IPLabel label_Dropdown;
        private ComboBox comboBox_Dropdown;

        /// <summary>
        /// Gives the string fields that InitDialogInstance reads an empty value, since it calls
        /// .Length on them and a null would throw.
        /// </summary>
        public DlgSerialNumber2()
        {
            InitializeComponent();
            this.m_strExplanation = "";
            this.m_strTextbox1Caption = "";
            this.m_strOption1Caption = "";
            this.m_strOption2Caption = "";
            this.m_strOption3Caption = "";
            this.m_strHyperlink1Caption = "";
            this.m_strHyperlink2Caption = "";
            this.m_strComboBox_DropdownCaption = "";
            this.m_listCombobox = new List<string>();
            this.m_strSelection = "";
            this.m_strOptionsHeader = "";
            this.m_strFooter = "";
            this.m_strSerialNumber = "";
            this.m_bOption1 = false;
            this.m_bOption2 = false;
            this.m_bOption3 = false;
            this.m_bDisableTextbox1 = false;
            this.m_bOption1IsExclusive = false;
			this.m_Hyperlink2ClicksNext = false;
			this.m_Hyperlink2Clicked = false;
		}

        /// <summary>
        /// Runs the template's own setup first, then copies the fields onto the controls; returns 0
        /// on every path.
        /// </summary>
        public int InitDialogInstance()
        {
            int result = 0;
            InitTemplateDialogInstance();
            this.label_Explanation.Text = m_strExplanation;

            this.label_Textbox1Caption.Text = m_strTextbox1Caption;
            this.textBox_SerialNumber.Text = m_strSerialNumber;
            // This only ever disables; the exclusive Option 1 block below can enable the box
            // again.
            if (m_bDisableTextbox1)
            {
                this.textBox_SerialNumber.Enabled = false;
            }

            if (m_strOption1Caption.Length == 0)
            {
                this.checkBox_Option1.Checked = false;
                this.checkBox_Option1.Visible = false;
				// A hidden Option 1 cannot be clicked, so exclusivity is dropped to keep the
				// serial box and Options 2 and 3 usable.
				m_bOption1IsExclusive = false;
            }
            else
            {
                this.checkBox_Option1.Text = m_strOption1Caption;
                this.checkBox_Option1.Checked = m_bOption1;
            }

            this.linkLabel_Hyperlink1.Text = m_strHyperlink1Caption;
            if (m_strHyperlink1Caption.Length == 0)
            {
                this.linkLabel_Hyperlink1.Visible = false;
            }
            // Wires this page's handler ahead of the label's default link handler, so a '#next'
            // link can cancel navigation before the default handler would open it.
            linkLabel_Hyperlink2.SetCustomLinkHandler(new System.Windows.Forms.WebBrowserNavigatingEventHandler(this.linkLabel_Hyperlink2_LinkClicked));
            this.linkLabel_Hyperlink2.Text = m_strHyperlink2Caption;
            if (m_strHyperlink2Caption.Length == 0)
            {
                this.linkLabel_Hyperlink2.Visible = false;
            }

            if (m_strComboBox_DropdownCaption.Length == 0)
            {
                this.label_Dropdown.Visible = false;
                this.comboBox_Dropdown.Visible = false;
            }
            else
            {
                this.label_Dropdown.Text = m_strComboBox_DropdownCaption;
                foreach (string option in m_listCombobox)
                {
                    // Empty entries in m_listCombobox are skipped.
                    if (option.Length > 0)
                    {
                        this.comboBox_Dropdown.Items.Add(option);
                    }
                }
                // Applied after the items are added, because SelectedItem only selects a value
                // that matches an item; a value not in the list leaves the fresh combo unselected.
                if (m_strSelection.Length > 0)
                {
                    this.comboBox_Dropdown.SelectedItem = m_strSelection;
                }
            }

            this.label_OptionsHeader.Text = m_strOptionsHeader;

            if (m_strOption2Caption.Length == 0)
            {
                this.checkBox_Option2.Checked = false;
                this.checkBox_Option2.Visible = false;
            }
            else
            {
                this.checkBox_Option2.Text = m_strOption2Caption;
                this.checkBox_Option2.Checked = m_bOption2;
            }

            if (m_strOption3Caption.Length == 0)
            {
                this.checkBox_Option3.Checked = false;
                this.checkBox_Option3.Visible = false;
            }
            else
            {
                this.checkBox_Option3.Text = m_strOption3Caption;
                this.checkBox_Option3.Checked = m_bOption3;
            }

            // If both come in checked, Option 2 wins: with m_bOption2 and m_bOption3 both true,
            // the first test clears Option 3, so the second test finds it unchecked.
            if (checkBox_Option2.Visible && checkBox_Option3.Visible)
            {
                if (checkBox_Option2.Checked)
                {
                    checkBox_Option3.Checked = false;
                }
                if (checkBox_Option3.Checked)
                {
                    checkBox_Option2.Checked = false;
                }
            }

            this.linkLabel_Footer.Text = m_strFooter;
            // Gives the initial state the same lock-out a click on Option 1 would produce. When
            // Option 1 is unchecked, this enables the serial box even if m_bDisableTextbox1 was
            // set.
            if (m_bOption1IsExclusive)
            {
                if (this.checkBox_Option1.Checked)
                {
                    textBox_SerialNumber.Enabled = false;
                    checkBox_Option2.Checked = false;
                    checkBox_Option2.Enabled = false;
                    checkBox_Option3.Checked = false;
                    checkBox_Option3.Enabled = false;
                }
                else
                {
                    textBox_SerialNumber.Enabled = true;
                    checkBox_Option2.Enabled = true;
                    checkBox_Option3.Enabled = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Runs on every close, whichever control closed the form. m_strSelection keeps its input
        /// value unless the drop-down is visible and has a selected item.
        /// </summary>
        private void DlgSerialNumber_FormClosing(object sender, FormClosingEventArgs e)
        {
            this.m_strSerialNumber = textBox_SerialNumber.Text;
            m_bOption1 = checkBox_Option1.Checked;
            m_bOption2 = checkBox_Option2.Checked;
            m_bOption3 = checkBox_Option3.Checked;
            if (comboBox_Dropdown.Visible)
            {
                if (comboBox_Dropdown.SelectedItem != null)
                {
                    m_strSelection = comboBox_Dropdown.SelectedItem.ToString();
                }
            }
        }

        private void DlgSerialNumber_Shown(object sender, System.EventArgs e)
        {
            // An empty or short enabled box gets focus; a prefilled 15-character serial does not.
            if ((textBox_SerialNumber.Text.Length < SERIAL_NUM_LENGTH) && textBox_SerialNumber.Enabled)
            {
                textBox_SerialNumber.Focus();
            }
        }

        /// <summary>
        /// A CheckBox toggles Checked before raising Click, so this reads the new state.
        /// </summary>
        private void checkBox_Option1_Click(object sender, EventArgs e)
        {
            if (checkBox_Option1.Checked)
            {
                m_bOption1 = true;
                if (m_bOption1IsExclusive)
                {
                    this.textBox_SerialNumber.Enabled = false;
                    this.checkBox_Option2.Checked = false;
                    this.checkBox_Option2.Enabled = false;
                    this.checkBox_Option3.Checked = false;
                    this.checkBox_Option3.Enabled = false;
                }
            }
            else
            {
                m_bOption1 = false;
                if (m_bOption1IsExclusive)
                {
                    this.textBox_SerialNumber.Enabled = true;
                    this.checkBox_Option2.Enabled = true;
                    this.checkBox_Option3.Enabled = true;
                }
            }
        }

        /// <summary>
        /// Keeps m_bOption2 in step with the box. Checking it clears Option 3 and its field, while
        /// unchecking leaves Option 3 alone, so both may end up unchecked.
        /// </summary>
        private void checkBox_Option2_Click(object sender, EventArgs e)
        {
            if (this.checkBox_Option2.Checked)
            {
                m_bOption2 = true;
            }
            else
            {
                m_bOption2 = false;
            }
            if (checkBox_Option2.Checked)
            {
                checkBox_Option3.Checked = false;
                m_bOption3 = false;
            }
        }

        /// <summary>
        /// Mirror of the Option 2 handler with the roles swapped.
        /// </summary>
        private void checkBox_Option3_Click(object sender, EventArgs e)
        {
            if (this.checkBox_Option3.Checked)
            {
                m_bOption3 = true;
            }
            else
            {
                m_bOption3 = false;
            }
            if (checkBox_Option3.Checked)
            {
                checkBox_Option2.Checked = false;
                m_bOption2 = false;
            }
        }

		/// <summary>
		/// Runs before the label's OnLink. A URL containing '#next' records the click, presses Next
		/// and cancels the navigation; OnLink skips cancelled events, so such a link opens nothing.
		/// Other URLs fall through to OnLink, and any exception here is discarded.
		/// </summary>
		private void linkLabel_Hyperlink2_LinkClicked(object sender, WebBrowserNavigatingEventArgs e)
		{
			if (e.Url.ToString().Length > 0
				&& !e.Url.ToString().Equals("about:blank")) {
				try
				{
					if (e.Url.ToString().Contains("#next"))
					{
						m_Hyperlink2ClicksNext = true;
						m_Hyperlink2Clicked = true;
						button_Next.PerformClick();
						e.Cancel = true;
					}
				}
				catch (Exception)
				{
				}
			}
		}

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds and places the controls and hooks the Click, FormClosing and Shown handlers. Each
        /// SetChildIndex(…, 0) brings its control to the front, so the last one called,
        /// label_Dropdown, ends up topmost.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.label_Textbox1Caption = new IPLabel();
            this.textBox_SerialNumber = new IPTextBox();
            this.checkBox_Option1 = new IPCheckBox();
            this.linkLabel_Hyperlink1 = new IPLabel();
            this.linkLabel_Hyperlink2 = new IPLabel();
            this.label_OptionsHeader = new IPLabel();
            this.checkBox_Option2 = new IPCheckBox();
            this.checkBox_Option3 = new IPCheckBox();
            this.linkLabel_Footer = new IPLabel();
            this.label_Dropdown = new IPLabel();
            this.comboBox_Dropdown = new ComboBox();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain bold";
            this.label_Explanation.Location = new Point(225, 113);
            this.label_Explanation.Margin = new Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new Size(513, 20);
            this.label_Explanation.TabIndex = 28;
            // 
            // label_Textbox1Caption
            // 
            this.label_Textbox1Caption.AllowWebBrowserDrop = false;
            this.label_Textbox1Caption.CSSClass = "font12 colormain bold";
            this.label_Textbox1Caption.Location = new Point(225, 174);
            this.label_Textbox1Caption.Margin = new Padding(0);
            this.label_Textbox1Caption.Name = "label_Textbox1Caption";
            this.label_Textbox1Caption.Size = new Size(513, 15);
            this.label_Textbox1Caption.TabIndex = 29;
            // 
            // textBox_SerialNumber
            // 
            this.textBox_SerialNumber.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.textBox_SerialNumber.ForeColor = Color.FromArgb(79, 80, 81);
            this.textBox_SerialNumber.IPUseCustom = false;
            this.textBox_SerialNumber.Location = new Point(225, 195);
            this.textBox_SerialNumber.MaxLength = 64;
            this.textBox_SerialNumber.Name = "textBox_SerialNumber";
            this.textBox_SerialNumber.Size = new Size(513, 21);
            this.textBox_SerialNumber.TabIndex = 4;
            // 
            // checkBox_Option1
            // 
            this.checkBox_Option1.AutoSize = true;
            this.checkBox_Option1.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.checkBox_Option1.ForeColor = Color.FromArgb(79, 80, 81);
            this.checkBox_Option1.IPUseCustom = false;
            this.checkBox_Option1.Location = new Point(225, 144);
            this.checkBox_Option1.Name = "checkBox_Option1";
            this.checkBox_Option1.Size = new Size(72, 19);
            this.checkBox_Option1.TabIndex = 6;
            this.checkBox_Option1.Text = "Option 1";
            this.checkBox_Option1.UseVisualStyleBackColor = true;
            this.checkBox_Option1.Click += new EventHandler(this.checkBox_Option1_Click);
            // 
            // linkLabel_Hyperlink1
            // 
            this.linkLabel_Hyperlink1.CSSClass = "font12 colormain";
            this.linkLabel_Hyperlink1.Location = new Point(225, 231);
            this.linkLabel_Hyperlink1.Margin = new Padding(0);
            this.linkLabel_Hyperlink1.Name = "linkLabel_Hyperlink1";
            this.linkLabel_Hyperlink1.Size = new Size(450, 15);
            this.linkLabel_Hyperlink1.TabIndex = 7;
            // 
            // linkLabel_Hyperlink2
            // 
            this.linkLabel_Hyperlink2.CSSClass = "font12 colormain";
            this.linkLabel_Hyperlink2.Location = new Point(225, 256);
            this.linkLabel_Hyperlink2.Margin = new Padding(0);
            this.linkLabel_Hyperlink2.Name = "linkLabel_Hyperlink2";
            this.linkLabel_Hyperlink2.Size = new Size(450, 15);
            this.linkLabel_Hyperlink2.TabIndex = 8;
            // 
            // label_OptionsHeader
            // 
            this.label_OptionsHeader.AllowWebBrowserDrop = false;
            this.label_OptionsHeader.CSSClass = "font14 colormain";
            this.label_OptionsHeader.Location = new Point(225, 325);
            this.label_OptionsHeader.Margin = new Padding(0);
            this.label_OptionsHeader.Name = "label_OptionsHeader";
            this.label_OptionsHeader.Size = new Size(513, 40);
            this.label_OptionsHeader.TabIndex = 35;
            // 
            // checkBox_Option2
            // 
            this.checkBox_Option2.AutoSize = true;
            this.checkBox_Option2.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.checkBox_Option2.ForeColor = Color.FromArgb(79, 80, 81);
            this.checkBox_Option2.IPUseCustom = false;
            this.checkBox_Option2.Location = new Point(225, 375);
            this.checkBox_Option2.Name = "checkBox_Option2";
            this.checkBox_Option2.Size = new Size(72, 19);
            this.checkBox_Option2.TabIndex = 9;
            this.checkBox_Option2.Text = "Option 2";
            this.checkBox_Option2.UseVisualStyleBackColor = true;
            this.checkBox_Option2.Click += new EventHandler(this.checkBox_Option2_Click);
            // 
            // checkBox_Option3
            // 
            this.checkBox_Option3.AutoSize = true;
            this.checkBox_Option3.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            this.checkBox_Option3.ForeColor = Color.FromArgb(79, 80, 81);
            this.checkBox_Option3.IPUseCustom = false;
            this.checkBox_Option3.Location = new Point(225, 405);
            this.checkBox_Option3.Name = "checkBox_Option3";
            this.checkBox_Option3.Size = new Size(72, 19);
            this.checkBox_Option3.TabIndex = 10;
            this.checkBox_Option3.Text = "Option 3";
            this.checkBox_Option3.UseVisualStyleBackColor = true;
            this.checkBox_Option3.Click += new EventHandler(this.checkBox_Option3_Click);
            // 
            // linkLabel_Footer
            // 
            this.linkLabel_Footer.CSSClass = "font12 colormain";
            this.linkLabel_Footer.Location = new Point(225, 435);
            this.linkLabel_Footer.Margin = new Padding(0);
            this.linkLabel_Footer.Name = "linkLabel_Footer";
            this.linkLabel_Footer.Size = new Size(513, 60);
            this.linkLabel_Footer.TabIndex = 11;
            // 
            // label_Dropdown
            // 
            this.label_Dropdown.CSSClass = "font12 colormain bold";
            this.label_Dropdown.Location = new Point(225, 290);
            this.label_Dropdown.Margin = new Padding(0);
            this.label_Dropdown.Name = "label_Dropdown";
            this.label_Dropdown.Size = new Size(108, 15);
            this.label_Dropdown.TabIndex = 36;
            // 
            // comboBox_Dropdown
            // 
            this.comboBox_Dropdown.ForeColor = Color.FromArgb(79, 80, 81);
            this.comboBox_Dropdown.FormattingEnabled = true;
            this.comboBox_Dropdown.Location = new Point(225, 317);
            this.comboBox_Dropdown.Name = "comboBox_Dropdown";
            this.comboBox_Dropdown.Size = new Size(250, 23);
            this.comboBox_Dropdown.TabIndex = 37;
            // 
            // DlgSerialNumber2
            // 
            this.ClientSize = new Size(758, 560);
            this.Controls.Add(this.label_Dropdown);
            this.Controls.Add(this.linkLabel_Footer);
            this.Controls.Add(this.checkBox_Option3);
            this.Controls.Add(this.checkBox_Option2);
            this.Controls.Add(this.label_OptionsHeader);
            this.Controls.Add(this.linkLabel_Hyperlink2);
            this.Controls.Add(this.linkLabel_Hyperlink1);
            this.Controls.Add(this.checkBox_Option1);
            this.Controls.Add(this.textBox_SerialNumber);
            this.Controls.Add(this.label_Textbox1Caption);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.comboBox_Dropdown);
            this.Name = "DlgSerialNumber2";
            this.FormClosing += new FormClosingEventHandler(this.DlgSerialNumber_FormClosing);
            this.Shown += new EventHandler(this.DlgSerialNumber_Shown);
            this.Controls.SetChildIndex(this.comboBox_Dropdown, 0);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
            this.Controls.SetChildIndex(this.textBox_SerialNumber, 0);
            this.Controls.SetChildIndex(this.checkBox_Option1, 0);
            this.Controls.SetChildIndex(this.linkLabel_Hyperlink1, 0);
            this.Controls.SetChildIndex(this.linkLabel_Hyperlink2, 0);
            this.Controls.SetChildIndex(this.label_OptionsHeader, 0);
            this.Controls.SetChildIndex(this.checkBox_Option2, 0);
            this.Controls.SetChildIndex(this.checkBox_Option3, 0);
            this.Controls.SetChildIndex(this.linkLabel_Footer, 0);
            this.Controls.SetChildIndex(this.label_Dropdown, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
