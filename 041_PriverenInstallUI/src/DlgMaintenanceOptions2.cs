/*
 * Shows an installer page offering three mutually exclusive options under an explanation text,
 * each with a caption, a description and a fixed icon. The caller sets the public strings and
 * m_eSelectedOption, then calls InitDialogInstance, which runs the template setup, fills the texts
 * and checks only the radio button that matches m_eSelectedOption. Clicking a radio button writes
 * that choice back to m_eSelectedOption and unchecks the other two. The caller can therefore read
 * the user's choice from that field once the dialog ends.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;
using Priveren.InstallUI.Properties;
namespace Priveren.InstallUI
{
    public class DlgMaintenanceOptions2 : Dlg_Template
    {
        /// <summary>
        /// Order matters: Option1 has the value 0, so an m_eSelectedOption that is never set
        /// preselects the first radio button.
        /// </summary>
        public enum SelectedOption
        {
            Option1, Option2, Option3
        }
        public string m_strExplanation = "";
        public string m_strOption1Caption = "";
        public string m_strOption1Description = "";
        public string m_strOption2Caption = "";
        public string m_strOption2Description = "";
        public string m_strOption3Caption = "";
        public string m_strOption3Description = "";
        /// <summary>
        /// Serves as both input and output: InitDialogInstance reads it to set the initial check,
        /// and the click handlers overwrite it.
        /// </summary>
        public SelectedOption m_eSelectedOption;
        /// <summary>
        /// Initializes a new instance of the DlgMaintenanceOptions2 class.
        /// </summary>
        public DlgMaintenanceOptions2()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Always returns 0. Each option's Checked is set explicitly to true or false, so running
        /// it again resets any earlier state. With Option2, only radioButton_Option2 ends up
        /// checked, and a value cast outside the three members leaves all three unchecked.
        /// </summary>
        public int InitDialogInstance()
        {
            int retVal = 0;
            base.InitTemplateDialogInstance();
            label_Explanation.Text = m_strExplanation;
            radioButton_Option1.Text = m_strOption1Caption;
            if (m_eSelectedOption == SelectedOption.Option1)
            {
                radioButton_Option1.Checked = true;
            }
            else
            {
                radioButton_Option1.Checked = false;
            }
            label_Option1Description.Text = m_strOption1Description;
            radioButton_Option2.Text = m_strOption2Caption;
            if (m_eSelectedOption == SelectedOption.Option2)
            {
                radioButton_Option2.Checked = true;
            }
            else
            {
                radioButton_Option2.Checked = false;
            }
            label_Option2Description.Text = m_strOption2Description;
            radioButton_Option3.Text = m_strOption3Caption;
            if (m_eSelectedOption == SelectedOption.Option3)
            {
                radioButton_Option3.Checked = true;
            }
            else
            {
                radioButton_Option3.Checked = false;
            }
            label_Option3Description.Text = m_strOption3Description;
            return retVal;
        }
        #region events
        /// <summary>
        /// Updates the field and clears the other two buttons by hand, so the enum and the visible
        /// checks stay in step.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
            radioButton_Option2.Checked = false;
            radioButton_Option3.Checked = false;
        }
        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
            radioButton_Option1.Checked = false;
            radioButton_Option3.Checked = false;
        }
        private void radioButton_Option3_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option3;
            radioButton_Option1.Checked = false;
            radioButton_Option2.Checked = false;
        }
        #endregion
        private void DlgMaintenanceOptions_Load(object sender, EventArgs e)
        {
        }
        #region Windows Form Designer
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.radioButton_Option1 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.label_Explanation = new IPLabel();
            this.pictureBox_Option1Graphic = new System.Windows.Forms.PictureBox();
            this.pictureBox_Option2Graphic = new System.Windows.Forms.PictureBox();
            this.label_Option1Description = new IPLabel();
            this.label_Option2Description = new IPLabel();
            this.label_Option3Description = new IPLabel();
            this.pictureBox_Option3Graphic = new System.Windows.Forms.PictureBox();
            this.radioButton_Option3 = new IPRadioButton();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option1Graphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option2Graphic)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option3Graphic)).BeginInit();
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
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 208);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(505, 24);
            this.radioButton_Option1.TabIndex = 9;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 301);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(505, 24);
            this.radioButton_Option2.TabIndex = 10;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // label_Explanation
            // 
            this.label_Explanation.AllowWebBrowserDrop = false;
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.CSSDivClass = "";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.ScriptErrorsSuppressed = true;
            this.label_Explanation.ScrollBarsEnabled = false;
            this.label_Explanation.Size = new System.Drawing.Size(513, 80);
            this.label_Explanation.TabIndex = 0;
            this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
            // 
            // pictureBox_Option1Graphic
            // 
            this.pictureBox_Option1Graphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Modify_48px;
            this.pictureBox_Option1Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_Option1Graphic.Location = new System.Drawing.Point(240, 238);
            this.pictureBox_Option1Graphic.Name = "pictureBox_Option1Graphic";
            this.pictureBox_Option1Graphic.Size = new System.Drawing.Size(48, 48);
            this.pictureBox_Option1Graphic.TabIndex = 12;
            this.pictureBox_Option1Graphic.TabStop = false;
            // 
            // pictureBox_Option2Graphic
            // 
            this.pictureBox_Option2Graphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Repair_48px;
            this.pictureBox_Option2Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_Option2Graphic.Location = new System.Drawing.Point(240, 331);
            this.pictureBox_Option2Graphic.Name = "pictureBox_Option2Graphic";
            this.pictureBox_Option2Graphic.Size = new System.Drawing.Size(48, 48);
            this.pictureBox_Option2Graphic.TabIndex = 13;
            this.pictureBox_Option2Graphic.TabStop = false;
            // 
            // label_Option1Description
            // 
            this.label_Option1Description.AllowWebBrowserDrop = false;
            this.label_Option1Description.CSSClass = "font12 colormain";
            this.label_Option1Description.CSSDivClass = "";
            this.label_Option1Description.Location = new System.Drawing.Point(298, 238);
            this.label_Option1Description.Margin = new System.Windows.Forms.Padding(0);
            this.label_Option1Description.Name = "label_Option1Description";
            this.label_Option1Description.ScriptErrorsSuppressed = true;
            this.label_Option1Description.ScrollBarsEnabled = false;
            this.label_Option1Description.Size = new System.Drawing.Size(420, 48);
            this.label_Option1Description.TabIndex = 14;
            this.label_Option1Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
            // 
            // label_Option2Description
            // 
            this.label_Option2Description.AllowWebBrowserDrop = false;
            this.label_Option2Description.CSSClass = "font12 colormain";
            this.label_Option2Description.CSSDivClass = "";
            this.label_Option2Description.Location = new System.Drawing.Point(298, 331);
            this.label_Option2Description.Margin = new System.Windows.Forms.Padding(0);
            this.label_Option2Description.Name = "label_Option2Description";
            this.label_Option2Description.ScriptErrorsSuppressed = true;
            this.label_Option2Description.ScrollBarsEnabled = false;
            this.label_Option2Description.Size = new System.Drawing.Size(420, 48);
            this.label_Option2Description.TabIndex = 15;
            this.label_Option2Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
            // 
            // label_Option3Description
            // 
            this.label_Option3Description.AllowWebBrowserDrop = false;
            this.label_Option3Description.CSSClass = "font12 colormain";
            this.label_Option3Description.CSSDivClass = "";
            this.label_Option3Description.Location = new System.Drawing.Point(298, 424);
            this.label_Option3Description.Margin = new System.Windows.Forms.Padding(0);
            this.label_Option3Description.Name = "label_Option3Description";
            this.label_Option3Description.ScriptErrorsSuppressed = true;
            this.label_Option3Description.ScrollBarsEnabled = false;
            this.label_Option3Description.Size = new System.Drawing.Size(420, 48);
            this.label_Option3Description.TabIndex = 31;
            this.label_Option3Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
            // 
            // pictureBox_Option3Graphic
            // 
            this.pictureBox_Option3Graphic.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.I_Uninstall_48px;
            this.pictureBox_Option3Graphic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
            this.pictureBox_Option3Graphic.Location = new System.Drawing.Point(240, 424);
            this.pictureBox_Option3Graphic.Name = "pictureBox_Option3Graphic";
            this.pictureBox_Option3Graphic.Size = new System.Drawing.Size(48, 48);
            this.pictureBox_Option3Graphic.TabIndex = 30;
            this.pictureBox_Option3Graphic.TabStop = false;
            // 
            // radioButton_Option3
            // 
            this.radioButton_Option3.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option3.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option3.IPUseCustom = false;
            this.radioButton_Option3.Location = new System.Drawing.Point(225, 394);
            this.radioButton_Option3.Name = "radioButton_Option3";
            this.radioButton_Option3.Size = new System.Drawing.Size(505, 24);
            this.radioButton_Option3.TabIndex = 11;
            this.radioButton_Option3.TabStop = true;
            this.radioButton_Option3.Text = "Option 3";
            this.radioButton_Option3.UseVisualStyleBackColor = true;
            this.radioButton_Option3.Click += new System.EventHandler(this.radioButton_Option3_Click);
            // 
            // DlgMaintenanceOptions2
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_Option3Description);
            this.Controls.Add(this.pictureBox_Option3Graphic);
            this.Controls.Add(this.radioButton_Option3);
            this.Controls.Add(this.label_Option2Description);
            this.Controls.Add(this.label_Option1Description);
            this.Controls.Add(this.pictureBox_Option2Graphic);
            this.Controls.Add(this.pictureBox_Option1Graphic);
            this.Controls.Add(this.label_Explanation);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Name = "DlgMaintenanceOptions2";
            this.Text = "11";
            this.Load += new System.EventHandler(this.DlgMaintenanceOptions_Load);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.pictureBox_Option1Graphic, 0);
            this.Controls.SetChildIndex(this.pictureBox_Option2Graphic, 0);
            this.Controls.SetChildIndex(this.label_Option1Description, 0);
            this.Controls.SetChildIndex(this.label_Option2Description, 0);
            this.Controls.SetChildIndex(this.radioButton_Option3, 0);
            this.Controls.SetChildIndex(this.pictureBox_Option3Graphic, 0);
            this.Controls.SetChildIndex(this.label_Option3Description, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option1Graphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option2Graphic)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Option3Graphic)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
        /// <summary>
        /// The radio buttons and labels use the IP control classes; the picture boxes only show
        /// fixed resource images set in InitializeComponent.
        /// </summary>
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private IPLabel label_Explanation;
        private System.Windows.Forms.PictureBox pictureBox_Option1Graphic;
        private System.Windows.Forms.PictureBox pictureBox_Option2Graphic;
        private IPLabel label_Option1Description;
        private IPLabel label_Option2Description;
        private IPLabel label_Option3Description;
        private System.Windows.Forms.PictureBox pictureBox_Option3Graphic;
        private IPRadioButton radioButton_Option3;
    }
}
