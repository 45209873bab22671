/*
 * A three-choice installer page built on Dlg_Template. The caller fills the public m_ fields,
 * calls InitDialogInstance to push them into the controls, and reads m_eSelectedOption and the two
 * text values once the form has closed. InitDialogInstance rejects a setup where every choice is
 * hidden and moves the selection off any hidden choice. The click handlers keep m_eSelectedOption
 * in step with the radio buttons and enable the two text boxes only for the third choice. When the
 * form closes, the text box contents are copied back only if the third choice is selected, so
 * otherwise those fields keep the values the caller set.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using System.Windows.Forms;
using System.Security.Cryptography;


namespace Priveren.InstallUI
{
    public class Dlg3RadioButtons2Textboxes : Dlg_Template
    {
        /// <summary>
        /// The values 0 to 2 follow the top-to-bottom order of the three radio buttons.
        /// </summary>
        public enum SelectedOption
        {
            Option1 = 0,
            Option2 = 1,
            Option3 = 2
        };

        private const string DEFAULT_MSGBOX_TITLE = "Installation Error";
        private const string DEFAULT_MISMATCH_ERR_MSG = "Password and confirmation do not match.";

        /// <summary>
        /// InitDialogInstance reads these flags. Hiding the third choice also hides both text boxes
        /// and their captions.
        /// </summary>
        public bool m_bHideOption1;
        public bool m_bHideOption2;
        public bool m_bHideOption3;

        public string m_strExplanation;
        public string m_strOption1Caption;
        public string m_strOption2Caption;
        public string m_strOption3Caption;

        public string m_strOption3Textbox1Caption;
        public string m_strOption3Textbox2Caption;
        public string m_strOption3Textbox1;
        public string m_strOption3Textbox2;


        /// <summary>
        /// The caller sets this as the initial choice before InitDialogInstance. The click handlers
        /// update it, and the closing handler reads it.
        /// </summary>
        public Dlg3RadioButtons2Textboxes.SelectedOption m_eSelectedOption;

        private System.ComponentModel.IContainer components = null;
        private Priveren.InstallUI.IPLabel ipLabel_Explanation;
        private Priveren.InstallUI.IPRadioButton ipRadioButton_Option1;
        private Priveren.InstallUI.IPRadioButton ipRadioButton_Option2;
        private Priveren.InstallUI.IPRadioButton ipRadioButton_Option3;
        private Priveren.InstallUI.IPTextBox ipTextBox_Option3Username;
        private Priveren.InstallUI.IPTextBox ipTextBox_Option3Password;
        private Priveren.InstallUI.IPLabel ipLabel_Textbox1Caption;
        private Priveren.InstallUI.IPLabel ipLabel_Textbox2Caption;


        /// <summary>
        /// By default all three choices are visible, the first is selected, and the captions are
        /// placeholders.
        /// </summary>
        public Dlg3RadioButtons2Textboxes()
        {
            InitializeComponent();

            m_strExplanation = "";

            m_bHideOption1 = false;
            m_bHideOption2 = false;
            m_bHideOption3 = false;

            m_strOption1Caption = "Option 1";
            m_strOption2Caption = "Option 2";
            m_strOption3Caption = "Option 3";

            m_strOption3Textbox1Caption = "";
            m_strOption3Textbox2Caption = "";

            m_strOption3Textbox1 = "";
            m_strOption3Textbox2 = "";

            m_eSelectedOption = SelectedOption.Option1;
        }

        /// <summary>
        /// Returns 0 on success, or 1 with m_strErrorMsg set. All texts are assigned before
        /// validation, so the controls carry the caller's captions even when it fails.
        /// </summary>
        public int InitDialogInstance()
        {
            int rc = 0;

	        InitTemplateDialogInstance();


            ipLabel_Explanation.Text = this.m_strExplanation;

            ipRadioButton_Option1.Text = m_strOption1Caption;
            ipRadioButton_Option2.Text = m_strOption2Caption;
            ipRadioButton_Option3.Text = m_strOption3Caption;

            ipLabel_Textbox1Caption.Text = m_strOption3Textbox1Caption;
            ipTextBox_Option3Username.Text = m_strOption3Textbox1;

            ipLabel_Textbox2Caption.Text = m_strOption3Textbox2Caption;
            ipTextBox_Option3Password.Text = m_strOption3Textbox2;


            // This check must come before the fallback blocks. Because at least one choice is then
            // visible, each fallback below lands on a visible choice.
            if(m_bHideOption1 && m_bHideOption2 && m_bHideOption3)
            {
                m_strErrorMsg = "All three options are hidden. At least one must be visible.";
                return 1;
            }

            // make sure the selected option is not hidden
            //
            if(m_bHideOption1 == true)
            {
                // Example: if the first and second choices are hidden and the first is selected,
                // this picks the third, which must be visible after the check above.
                if(m_eSelectedOption == SelectedOption.Option1)
                {
                    if(m_bHideOption2 == false) m_eSelectedOption = SelectedOption.Option2;
                    else m_eSelectedOption = SelectedOption.Option3;
                }

                ipRadioButton_Option1.Visible = false;
            }

            if(m_bHideOption2 == true)
            {
                if(m_eSelectedOption == SelectedOption.Option2)
                {
                    if(m_bHideOption1 == false) m_eSelectedOption = SelectedOption.Option1;
                    else m_eSelectedOption = SelectedOption.Option3;
                }

                ipRadioButton_Option2.Visible = false;
            }

            if(m_bHideOption3 == true)
            {
                // This block runs last. It falls back to the first choice, or to the second if the
                // first is hidden. The earlier blocks can never move the selection onto a hidden
                // third choice, so no later pass is needed.
                if(m_eSelectedOption == SelectedOption.Option3)
                {
                    if(m_bHideOption1 == false) m_eSelectedOption = SelectedOption.Option1;
                    else m_eSelectedOption = SelectedOption.Option2;
                }

                ipRadioButton_Option3.Visible = false;

                ipLabel_Textbox1Caption.Visible = false;
                ipTextBox_Option3Username.Visible = false;

                ipLabel_Textbox2Caption.Visible = false;
                ipTextBox_Option3Password.Visible = false;
            }


            // now set option
            //
            if(m_eSelectedOption == SelectedOption.Option1)
            {
                ipRadioButton_Option1.Checked = true;

                ipTextBox_Option3Username.Enabled = false;
                ipTextBox_Option3Password.Enabled = false;
            }
            else if(m_eSelectedOption == SelectedOption.Option2)
            {
                ipRadioButton_Option2.Checked = true;

                ipTextBox_Option3Username.Enabled = false;
                ipTextBox_Option3Password.Enabled = false;
            }
            else
            {
                ipRadioButton_Option3.Checked = true;
                
                ipTextBox_Option3Username.Enabled = true;
                ipTextBox_Option3Password.Enabled = true;
            }
            
            return rc;
        }

        /// <summary>
        /// The text is saved only when the third choice is selected, whether the form closes via
        /// Next, Back or cancel.
        /// </summary>
        private void Dlg3RadioButtons2Textboxes_FormClosing(object sender, FormClosingEventArgs e)
        {
            if(m_eSelectedOption == Dlg3RadioButtons2Textboxes.SelectedOption.Option3)
            {
                m_strOption3Textbox1 = ipTextBox_Option3Username.Text;
                m_strOption3Textbox2 = ipTextBox_Option3Password.Text;
            }
        }

        /// <summary>
        /// Each click handler repeats the enable rule used in InitDialogInstance, so the text boxes
        /// stay editable only while the third choice is current.
        /// </summary>
        private void ipRadioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
            ipTextBox_Option3Username.Enabled = false;
            ipTextBox_Option3Password.Enabled = false;
        }

        private void ipRadioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
            ipTextBox_Option3Username.Enabled = false;
            ipTextBox_Option3Password.Enabled = false;
        }

        private void ipRadioButton_Option3_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option3;
            ipTextBox_Option3Username.Enabled = true;
            ipTextBox_Option3Password.Enabled = true;
        }



        /// <summary>
        /// The designer components container is released only when disposing is true. The
        /// template's own cleanup always runs through the base call.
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
        /// Designer layout. Each SetChildIndex call with 0 moves that control to the front of the
        /// z-order, so the last one called ends up topmost.
        /// </summary>
        private void InitializeComponent()
        {
            this.ipLabel_Explanation = new Priveren.InstallUI.IPLabel();
            this.ipRadioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
            this.ipRadioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
            this.ipRadioButton_Option3 = new Priveren.InstallUI.IPRadioButton();
            this.ipTextBox_Option3Username = new Priveren.InstallUI.IPTextBox();
            this.ipTextBox_Option3Password = new Priveren.InstallUI.IPTextBox();
            this.ipLabel_Textbox1Caption = new Priveren.InstallUI.IPLabel();
            this.ipLabel_Textbox2Caption = new Priveren.InstallUI.IPLabel();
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
            // TitleClose
            // 
            this.TitleClose.FlatAppearance.BorderSize = 0;
            // 
            // ipLabel_Explanation
            // 
            this.ipLabel_Explanation.AllowWebBrowserDrop = false;
            this.ipLabel_Explanation.CSSClass = "font12 colormain";
            this.ipLabel_Explanation.CSSDivClass = "";
            this.ipLabel_Explanation.Location = new System.Drawing.Point(225, 113);
            this.ipLabel_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Explanation.Name = "ipLabel_Explanation";
            this.ipLabel_Explanation.ScriptErrorsSuppressed = true;
            this.ipLabel_Explanation.ScrollBarsEnabled = false;
            this.ipLabel_Explanation.Size = new System.Drawing.Size(513, 100);
            this.ipLabel_Explanation.TabIndex = 32;
            this.ipLabel_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // ipRadioButton_Option1
            // 
            this.ipRadioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.ipRadioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.ipRadioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option1.IPUseCustom = false;
            this.ipRadioButton_Option1.Location = new System.Drawing.Point(225, 235);
            this.ipRadioButton_Option1.Name = "ipRadioButton_Option1";
            this.ipRadioButton_Option1.Size = new System.Drawing.Size(513, 38);
            this.ipRadioButton_Option1.TabIndex = 4;
            this.ipRadioButton_Option1.TabStop = true;
            this.ipRadioButton_Option1.Text = "Option 1";
            this.ipRadioButton_Option1.UseVisualStyleBackColor = true;
            this.ipRadioButton_Option1.Click += new System.EventHandler(this.ipRadioButton_Option1_Click);
            // 
            // ipRadioButton_Option2
            // 
            this.ipRadioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.ipRadioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.ipRadioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option2.IPUseCustom = false;
            this.ipRadioButton_Option2.Location = new System.Drawing.Point(225, 295);
            this.ipRadioButton_Option2.Name = "ipRadioButton_Option2";
            this.ipRadioButton_Option2.Size = new System.Drawing.Size(500, 38);
            this.ipRadioButton_Option2.TabIndex = 5;
            this.ipRadioButton_Option2.TabStop = true;
            this.ipRadioButton_Option2.Text = "Option 2";
            this.ipRadioButton_Option2.UseVisualStyleBackColor = true;
            this.ipRadioButton_Option2.Click += new System.EventHandler(this.ipRadioButton_Option2_Click);
            // 
            // ipRadioButton_Option3
            // 
            this.ipRadioButton_Option3.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.ipRadioButton_Option3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.ipRadioButton_Option3.IPBorderColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option3.IPOffColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option3.IPOnColor = System.Drawing.Color.Empty;
            this.ipRadioButton_Option3.IPUseCustom = false;
            this.ipRadioButton_Option3.Location = new System.Drawing.Point(225, 355);
            this.ipRadioButton_Option3.Name = "ipRadioButton_Option3";
            this.ipRadioButton_Option3.Size = new System.Drawing.Size(500, 38);
            this.ipRadioButton_Option3.TabIndex = 6;
            this.ipRadioButton_Option3.TabStop = true;
            this.ipRadioButton_Option3.Text = "Option 3";
            this.ipRadioButton_Option3.UseVisualStyleBackColor = true;
            this.ipRadioButton_Option3.Click += new System.EventHandler(this.ipRadioButton_Option3_Click);
            // 
            // ipTextBox_Option3Username
            // 
            this.ipTextBox_Option3Username.IPUseCustom = false;
            this.ipTextBox_Option3Username.Location = new System.Drawing.Point(255, 417);
            this.ipTextBox_Option3Username.Name = "ipTextBox_Option3Username";
            this.ipTextBox_Option3Username.Size = new System.Drawing.Size(300, 21);
            this.ipTextBox_Option3Username.TabIndex = 7;
            // 
            // ipTextBox_Option3Password
            // 
            this.ipTextBox_Option3Password.IPUseCustom = false;
            this.ipTextBox_Option3Password.Location = new System.Drawing.Point(255, 461);
            this.ipTextBox_Option3Password.Name = "ipTextBox_Option3Password";
            this.ipTextBox_Option3Password.PasswordChar = '*';
            this.ipTextBox_Option3Password.Size = new System.Drawing.Size(300, 21);
            this.ipTextBox_Option3Password.TabIndex = 8;
            // 
            // ipLabel_Textbox1Caption
            // 
            this.ipLabel_Textbox1Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Textbox1Caption.CSSClass = "font12 colormain";
            this.ipLabel_Textbox1Caption.CSSDivClass = "";
            this.ipLabel_Textbox1Caption.Location = new System.Drawing.Point(255, 400);
            this.ipLabel_Textbox1Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Textbox1Caption.Name = "ipLabel_Textbox1Caption";
            this.ipLabel_Textbox1Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Textbox1Caption.ScrollBarsEnabled = false;
            this.ipLabel_Textbox1Caption.Size = new System.Drawing.Size(300, 15);
            this.ipLabel_Textbox1Caption.TabIndex = 33;
            this.ipLabel_Textbox1Caption.TabStop = false;
            this.ipLabel_Textbox1Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // ipLabel_Textbox2Caption
            // 
            this.ipLabel_Textbox2Caption.AllowWebBrowserDrop = false;
            this.ipLabel_Textbox2Caption.CSSClass = "font12 colormain";
            this.ipLabel_Textbox2Caption.CSSDivClass = "";
            this.ipLabel_Textbox2Caption.Location = new System.Drawing.Point(255, 444);
            this.ipLabel_Textbox2Caption.Margin = new System.Windows.Forms.Padding(0);
            this.ipLabel_Textbox2Caption.Name = "ipLabel_Textbox2Caption";
            this.ipLabel_Textbox2Caption.ScriptErrorsSuppressed = true;
            this.ipLabel_Textbox2Caption.ScrollBarsEnabled = false;
            this.ipLabel_Textbox2Caption.Size = new System.Drawing.Size(300, 15);
            this.ipLabel_Textbox2Caption.TabIndex = 34;
            this.ipLabel_Textbox2Caption.TabStop = false;
            this.ipLabel_Textbox2Caption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // Dlg3RadioButtons2Textboxes
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.ipLabel_Textbox2Caption);
            this.Controls.Add(this.ipLabel_Textbox1Caption);
            this.Controls.Add(this.ipTextBox_Option3Password);
            this.Controls.Add(this.ipTextBox_Option3Username);
            this.Controls.Add(this.ipRadioButton_Option3);
            this.Controls.Add(this.ipRadioButton_Option2);
            this.Controls.Add(this.ipRadioButton_Option1);
            this.Controls.Add(this.ipLabel_Explanation);
            this.Name = "Dlg3RadioButtons2Textboxes";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg3RadioButtons2Textboxes_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.ipLabel_Explanation, 0);
            this.Controls.SetChildIndex(this.ipRadioButton_Option1, 0);
            this.Controls.SetChildIndex(this.ipRadioButton_Option2, 0);
            this.Controls.SetChildIndex(this.ipRadioButton_Option3, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Option3Username, 0);
            this.Controls.SetChildIndex(this.ipTextBox_Option3Password, 0);
            this.Controls.SetChildIndex(this.ipLabel_Textbox1Caption, 0);
            this.Controls.SetChildIndex(this.ipLabel_Textbox2Caption, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }


    }
}
