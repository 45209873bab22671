/*
 * Installer dialog page with a serial-number textbox, up to three option checkboxes, two link
 * labels and a footer, all configured through public fields that the caller sets before calling
 * InitDialogInstance. InitDialogInstance copies those fields into the controls and hides any
 * checkbox or link whose caption is empty. The click handlers then keep Option2 and Option3
 * mutually exclusive and, when m_bOption1IsExclusive is set, let a checked Option1 disable the
 * textbox and the other two options. On closing, the textbox and checkbox states are copied back
 * into the public fields for the caller to read.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public partial class DlgSerialNumber : Dlg_Template    
    {
        /// <summary>
        /// Used only in DlgSerialNumber_Shown: the textbox takes focus while its text is shorter
        /// than this.
        /// </summary>
        private const int SERIAL_NUM_LENGTH = 15;
        private const int UAP_LENGTH = 8;

        /// <summary>
        /// These public fields are inputs read by InitDialogInstance; m_strSerialNumber and
        /// m_bOption1 to m_bOption3 are also outputs, overwritten from the controls when the form
        /// closes.
        /// </summary>
        public String m_strExplanation;
        public String m_strTextbox1Caption;
        public String m_strButton1Caption;
        public String m_strOption1Caption;
        public String m_strOption2Caption;
        public String m_strOption3Caption;
        public String m_strHyperlink1Caption;
        public String m_strHyperlink2Caption;
        public String m_strOptionsHeader;
        public String m_strFooter;
	    public String m_strSerialNumber;
        public Boolean m_bOption1;
        public Boolean m_bOption2;
        public Boolean m_bOption3;
        public Boolean m_bDisableTextbox1;
        /// <summary>
        /// InitDialogInstance forces this back to false when m_strOption1Caption is empty, so a
        /// hidden Option1 never locks the other controls.
        /// </summary>
        public Boolean m_bOption1IsExclusive;
        /// <summary>
        /// Both flags are set only in linkLabel_Hyperlink2_LinkClicked and are never cleared in
        /// this class, so they stay true once a "#next" link has been followed.
        /// </summary>
        public Boolean m_Hyperlink2ClicksNext;
        public bool m_Hyperlink2Clicked;

        /// <summary>
        /// Every string starts as "" so the Length checks in InitDialogInstance work even if the
        /// caller leaves a caption unset.
        /// </summary>
        public DlgSerialNumber()
        {
            InitializeComponent();
            
            m_strExplanation = "";
            m_strTextbox1Caption = "";
            m_strButton1Caption = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
            m_strOption3Caption = "";
            m_strHyperlink1Caption = "";
            m_strHyperlink2Caption = "";
            m_strOptionsHeader = "";
            m_strFooter = "";
            m_strSerialNumber = "";
            m_bOption1 = false;
            m_bOption2 = false;
            m_bOption3 = false;
            m_bDisableTextbox1 = false;
            m_bOption1IsExclusive = false;
            m_Hyperlink2ClicksNext = false;
            m_Hyperlink2Clicked = false;
        }

        /// <summary>
        /// Call this after setting the public fields and before showing the form. The base template
        /// setup runs first, then each control is filled from its field. The result is always 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iResult = 0;          

            //call the base class
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_Textbox1Caption.Text = m_strTextbox1Caption;
            textBox_SerialNumber.Text = m_strSerialNumber;
            if (true == m_bDisableTextbox1)
            {
                textBox_SerialNumber.Enabled = false;
            }
            button_Change.Text = m_strButton1Caption;
            // An empty caption hides Option1 and also unchecks it, so FormClosing reports false
            // for it whatever m_bOption1 held.
            if (0 == m_strOption1Caption.Length)
            {
                checkBox_Option1.Checked = false;
                checkBox_Option1.Visible = false;
                m_bOption1IsExclusive = false;
            }
            else
            {
                checkBox_Option1.Text = m_strOption1Caption;
                checkBox_Option1.Checked = m_bOption1;
            }
            linkLabel_Hyperlink1.Text = m_strHyperlink1Caption;
            if (0 == m_strHyperlink1Caption.Length)
            {
                linkLabel_Hyperlink1.Visible = false;
            }
            linkLabel_Hyperlink2.SetCustomLinkHandler(new WebBrowserNavigatingEventHandler(linkLabel_Hyperlink2_LinkClicked));
            linkLabel_Hyperlink2.Text = m_strHyperlink2Caption;
            if (0 == m_strHyperlink2Caption.Length)
            {
                linkLabel_Hyperlink2.Visible = false;
            }
            label_OptionsHeader.Text = m_strOptionsHeader;
            if(0 == m_strOption2Caption.Length)
            {
                checkBox_Option2.Checked = false;
                checkBox_Option2.Visible = false;
            }
            else 
            {
                checkBox_Option2.Text = m_strOption2Caption;
                checkBox_Option2.Checked = m_bOption2;
            }
            if(0 == m_strOption3Caption.Length)
            {
                checkBox_Option3.Checked = false;
                checkBox_Option3.Visible = false;
            }
            else 
            {
                checkBox_Option3.Text = m_strOption3Caption;
                checkBox_Option3.Checked = m_bOption3;
            }
            // If both options are visible and both were requested checked, Option2 wins. For
            // example, m_bOption2 = true and m_bOption3 = true clears Option3, so the second test
            // no longer fires.
            if(checkBox_Option2.Visible == true
                && checkBox_Option3.Visible == true)
            {
                //only one can be checked at a time
                if(true == checkBox_Option2.Checked)
                {
                    checkBox_Option3.Checked = false;
                }
                if(true == checkBox_Option3.Checked)
                {
                    checkBox_Option2.Checked = false;
                }
            }
            linkLabel_Footer.Text = m_strFooter;

            // This applies the same rules as checkBox_Option1_Click to the starting state. When
            // Option1 is unchecked, the else branch re-enables the textbox even if
            // m_bDisableTextbox1 was set.
            if (true == m_bOption1IsExclusive)
            {
                if (true == checkBox_Option1.Checked)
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

            // The Change button appears only when the textbox is disabled and Option1 is not
            // exclusive. With exclusivity, unchecking Option1 is the way to re-enable the textbox.
            if(true == textBox_SerialNumber.Enabled)
            {
                button_Change.Visible = false;
            }
            else
            {
                if (true == m_bOption1IsExclusive)
                {
                    button_Change.Visible = false;
                }
                else
                {
                    button_Change.Visible = true;
                }
            }
            return iResult;
        }

        /// <summary>
        /// This runs on every close, whichever button closed the form, so the public fields always
        /// end up holding the final control state.
        /// </summary>
        private void DlgSerialNumber_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            m_strSerialNumber = textBox_SerialNumber.Text;
            m_bOption1 = checkBox_Option1.Checked;
            m_bOption2 = checkBox_Option2.Checked;
            m_bOption3 = checkBox_Option3.Checked;
        }

        /// <summary>
        /// A prefilled serial of 15 or more characters, or a disabled textbox, leaves focus
        /// wherever the form puts it by default.
        /// </summary>
        private void DlgSerialNumber_Shown(object sender, EventArgs e)
        {
            if (textBox_SerialNumber.Text.Length < SERIAL_NUM_LENGTH && textBox_SerialNumber.Enabled == true)
            {
                textBox_SerialNumber.Focus();
            }
        }

        /// <summary>
        /// This only enables the textbox; the button stays visible and nothing else changes.
        /// </summary>
        private void button_Change_Click(object sender, EventArgs e)
        {
            textBox_SerialNumber.Enabled = true;
        }

        /// <summary>
        /// Keeps m_bOption1 in step with the checkbox. When Option1 is exclusive, it locks or
        /// unlocks the textbox and Options 2 and 3 exactly as InitDialogInstance does at startup.
        /// </summary>
        private void checkBox_Option1_Click(object sender, EventArgs e)
        {
            if (true == checkBox_Option1.Checked)
            {                
                m_bOption1 = true;
                if (true == m_bOption1IsExclusive)
                {
                    textBox_SerialNumber.Enabled = false;
                    checkBox_Option2.Checked = false;
                    checkBox_Option2.Enabled = false;
                    checkBox_Option3.Checked = false;
                    checkBox_Option3.Enabled = false;
                }
            }
            else
            {
                m_bOption1 = false;
                if (true == m_bOption1IsExclusive)
                {
                    textBox_SerialNumber.Enabled = true;
                    checkBox_Option2.Enabled = true;
                    checkBox_Option3.Enabled = true;
                }
            }
        }

        /// <summary>
        /// Checking Option2 clears Option3 and its field. Unchecking Option2 leaves Option3 as it
        /// is, so both can end up unchecked.
        /// </summary>
        private void checkBox_Option2_Click(object sender, EventArgs e)
        {
            //CheckBox2 can't be checked if CheckBox3 is checked
            if(true == checkBox_Option2.Checked)
            {                
                m_bOption2 = true;
            }
            else
            {
                m_bOption2 = false;
            }

            if(true == checkBox_Option2.Checked)
            {
                checkBox_Option3.Checked = false;
                m_bOption3 = false;
            }
        }

        /// <summary>
        /// This mirrors checkBox_Option2_Click: checking Option3 clears Option2, and unchecking it
        /// changes nothing else.
        /// </summary>
        private void checkBox_Option3_Click(object sender, EventArgs e)
        {
            //CheckBox2 can't be checked if CheckBox3 is checked
            if(true == checkBox_Option3.Checked)
            {                
                m_bOption3 = true;
            }
            else
            {
                m_bOption3 = false;
            }

            if(true == checkBox_Option3.Checked)
            { 
                checkBox_Option2.Checked = false;
                m_bOption2 = false;
            }
        }

        /// <summary>
        /// Empty URLs and "about:blank" are ignored. A URL containing "#next" sets both flags,
        /// presses Next and cancels the navigation so the link does not load. Any other URL is left
        /// to navigate normally, and any exception raised here is discarded.
        /// </summary>
        private void linkLabel_Hyperlink2_LinkClicked(object sender, WebBrowserNavigatingEventArgs e)
        {
            if (e.Url.ToString().Length > 0
                && !e.Url.ToString().Equals("about:blank"))
            {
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
                catch { }                           
            }
        }
    }
}
