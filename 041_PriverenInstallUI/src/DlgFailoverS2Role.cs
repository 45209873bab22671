/*
 * A wizard page that offers three mutually exclusive choices, each with a caption, a description
 * label and its own picture in one shared graphic box. The caller constructs the dialog, fills the
 * public fields, then calls InitDialogInstance, which copies those fields onto the controls and
 * checks the radio button that matches m_eSelectedOption. When the user clicks an option, its
 * handler writes that option back into m_eSelectedOption and swaps the graphic, so the field holds
 * the current choice for the caller to read.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Priveren.InstallUI.Properties;

namespace Priveren.InstallUI
{
    public class DlgFailoverS2Role : Dlg_Template
    {
        #region Variable Declaration
        /// <summary>
        /// The values run 0 to 2. If m_eSelectedOption holds any other value, InitDialogInstance
        /// checks no button and the graphic keeps the designer's Primary image.
        /// </summary>
        public enum SelectedOption
        {
            Option1 = 0,
            Option2 = 1,
            Option3 = 2,
        } //SelectedOption

        /// <summary>
        /// Unlike the captions, this and the description fields are always copied to their labels,
        /// so leaving one empty blanks the designer text.
        /// </summary>
        public string m_strExplanation;
        /// <summary>
        /// Captions, like descriptions, start empty in the constructor. An empty caption keeps the
        /// designer text.
        /// </summary>
        public string m_strOption1Caption;
        public string m_strOption1Description;
        public string m_strOption2Caption;
        public string m_strOption2Description;
        public string m_strOption3Caption;
        public string m_strOption3Description;

        /// <summary>
        /// The constructor never sets this, so it starts at the enum default 0, which is Option1.
        /// </summary>
        public SelectedOption m_eSelectedOption;
        /// <summary>
        /// These flags only disable a button and its label; they do not uncheck it, so a disabled
        /// option can still be the selected one. InitDialogInstance never re-enables a control, so
        /// clearing a flag and calling it again leaves the control disabled.
        /// </summary>
        public bool m_bDisableOption1;
        public bool m_bDisableOption2;
        public bool m_bDisableOption3;
        #endregion

        /// <summary>
        /// InitializeComponent runs first. The fields are reset afterwards, and no control is
        /// touched until InitDialogInstance runs, so the fields must be set between these two
        /// calls.
        /// </summary>
        public DlgFailoverS2Role():base()
        {
            InitializeComponent();

            m_strExplanation = "";
            m_strOption1Description = "";
            m_strOption2Description = "";
            m_strOption3Description = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
            m_strOption3Caption = "";

            m_bDisableOption1 = false;
            m_bDisableOption2 = false;
            m_bDisableOption3 = false;
        }//DlgFailoverS2Role

        /// <summary>
        /// Each option gets the same steps in turn: caption, checked state with its graphic,
        /// description, then disabling. For example, with Option3 selected, Options 1 and 2 are
        /// unchecked, Option3 is checked and the graphic becomes FailoverScenario2Database. The
        /// method always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iReturn = 0;

            //Initialize common base elements
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;

            //Set text on all the controls
            if(m_strOption1Caption.Length > 0)
            {
                radioButton_Option1.Text = m_strOption1Caption;
            }//if
            if(m_eSelectedOption == SelectedOption.Option1)
            {
                radioButton_Option1.Checked = true;
                //Change background image on graphic
                pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Primary;
            }
            else
            {
                radioButton_Option1.Checked = false;
            }
            label_Option1Description.Text = m_strOption1Description;

            if(m_bDisableOption1)
            {
                radioButton_Option1.Enabled = false;
                label_Option1Description.Enabled = false;
            }//if

            if(m_strOption2Caption.Length > 0)
            {
                radioButton_Option2.Text = m_strOption2Caption;
            }//if
            if(m_eSelectedOption == SelectedOption.Option2)
            {
                radioButton_Option2.Checked = true;
                //Change background image on graphic
                pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Secondary;
            }
            else
            {
                radioButton_Option2.Checked = false;
            }
            label_Option2Description.Text = m_strOption2Description;

            if(m_bDisableOption2)
            {
                radioButton_Option2.Enabled = false;
                label_Option2Description.Enabled = false;
            }//if

            if(m_strOption3Caption.Length > 0)
            {
                radioButton_Option3.Text = m_strOption3Caption;
            }//if
            if(m_eSelectedOption == SelectedOption.Option3)
            {
                radioButton_Option3.Checked = true;
                //Change background image on graphic
                pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Database;
            }
            else
            {
                radioButton_Option3.Checked = false;
            }
            label_Option3Description.Text = m_strOption3Description;

            if(m_bDisableOption3)
            {
                radioButton_Option3.Enabled = false;
                label_Option3Description.Enabled = false;
            }//if

            return iReturn;
        }//InitDialogInstance

        #region Event Handlers
        /// <summary>
        /// Each of the three handlers follows this pattern. It clears the other two buttons
        /// explicitly, so only one stays checked, and it uses the same option-to-image mapping as
        /// InitDialogInstance.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
            radioButton_Option2.Checked = false;
            radioButton_Option3.Checked = false;
            //Change background image on graphic
            pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Primary;
        }//radioButton_Option1_Click

        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
            radioButton_Option1.Checked = false;
            radioButton_Option3.Checked = false;
            //Change background image on graphic
            pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Secondary;
        }//radioButton_Option2_Click

        private void radioButton_Option3_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option3;
            radioButton_Option1.Checked = false;
            radioButton_Option2.Checked = false;
            //Change background image on graphic
            pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Database;
        }//radioButton_Option3_Click
        #endregion

        #region Windows Form Designer generated code
        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Explanation;
        private System.Windows.Forms.PictureBox pictureBox_S2RoleGraphic;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private IPRadioButton radioButton_Option3;
        private IPLabel label_Option1Description;
        private IPLabel label_Option2Description;
        private IPLabel label_Option3Description;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Every SetChildIndex call moves a control to index 0, so the later a control is moved,
        /// the nearer the front it sits. The description labels end up frontmost and the base
        /// dialog's buttons furthest back.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.pictureBox_S2RoleGraphic = new System.Windows.Forms.PictureBox();
            this.radioButton_Option1 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.radioButton_Option3 = new IPRadioButton();
            this.label_Option1Description = new IPLabel();
            this.label_Option2Description = new IPLabel();
            this.label_Option3Description = new IPLabel();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_S2RoleGraphic)).BeginInit();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 20);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // pictureBox_S2RoleGraphic
            // 
            this.pictureBox_S2RoleGraphic.BackgroundImage = Resources.FailoverScenario2Primary;
            this.pictureBox_S2RoleGraphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_S2RoleGraphic.Location = new System.Drawing.Point(316, 320);
            this.pictureBox_S2RoleGraphic.Name = "pictureBox_S2RoleGraphic";
            this.pictureBox_S2RoleGraphic.Size = new System.Drawing.Size(331, 173);
            this.pictureBox_S2RoleGraphic.TabIndex = 18;
            this.pictureBox_S2RoleGraphic.TabStop = false;
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 135);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(513, 20);
            this.radioButton_Option1.TabIndex = 19;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Primary";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 200);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
            this.radioButton_Option2.TabIndex = 20;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Secondary";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // radioButton_Option3
            // 
            this.radioButton_Option3.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option3.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.radioButton_Option3.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPUseCustom = false;
            this.radioButton_Option3.Location = new System.Drawing.Point(225, 265);
            this.radioButton_Option3.Name = "radioButton_Option3";
            this.radioButton_Option3.Size = new System.Drawing.Size(513, 20);
            this.radioButton_Option3.TabIndex = 21;
            this.radioButton_Option3.TabStop = true;
            this.radioButton_Option3.Text = "Database Only";
            this.radioButton_Option3.UseVisualStyleBackColor = true;
            this.radioButton_Option3.Click += new System.EventHandler(this.radioButton_Option3_Click);
            // 
            // label_Option1Description
            // 
            this.label_Option1Description.CSSClass = "font12 colormain";
            this.label_Option1Description.Location = new System.Drawing.Point(240, 160);
            this.label_Option1Description.Name = "label_Option1Description";
            this.label_Option1Description.Size = new System.Drawing.Size(498, 30);
            this.label_Option1Description.TabIndex = 22;
            this.label_Option1Description.Text = "Option 1 description";
            // 
            // label_Option2Description
            // 
            this.label_Option2Description.CSSClass = "font12 colormain";
            this.label_Option2Description.Location = new System.Drawing.Point(240, 225);
            this.label_Option2Description.Name = "label_Option2Description";
            this.label_Option2Description.Size = new System.Drawing.Size(498, 30);
            this.label_Option2Description.TabIndex = 23;
            this.label_Option2Description.Text = "Option 2 description";
            // 
            // label_Option3Description
            // 
            this.label_Option3Description.CSSClass = "font12 colormain";
            this.label_Option3Description.Location = new System.Drawing.Point(240, 290);
            this.label_Option3Description.Name = "label_Option3Description";
            this.label_Option3Description.Size = new System.Drawing.Size(498, 30);
            this.label_Option3Description.TabIndex = 24;
            this.label_Option3Description.Text = "Option 3 description";
            // 
            // DlgFailoverS2Role
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_Option3Description);
            this.Controls.Add(this.label_Option2Description);
            this.Controls.Add(this.label_Option1Description);
            this.Controls.Add(this.radioButton_Option3);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.pictureBox_S2RoleGraphic);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgFailoverS2Role";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.pictureBox_S2RoleGraphic, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.radioButton_Option3, 0);
            this.Controls.SetChildIndex(this.label_Option1Description, 0);
            this.Controls.SetChildIndex(this.label_Option2Description, 0);
            this.Controls.SetChildIndex(this.label_Option3Description, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_S2RoleGraphic)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }//DlgFailoverS2Role
}//Priveren.InstallUI
