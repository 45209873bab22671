/*
 * A wizard page built on Dlg_Template that offers a choice between two failover scenarios, each
 * shown as a radio button beside an illustration. The fields are filled in first, then
 * InitDialogInstance copies them onto the controls. The click handlers record each choice in
 * m_eSelectedOption.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI {
    /// <summary>
    /// Summary description for DlgFailoverScenario.
    /// </summary>
    public class DlgFailoverScenario : Dlg_Template {
        private System.ComponentModel.IContainer components;
        private IPLabel label_Explanation;
        private IPRadioButton radioButton_Option1;
        private IPRadioButton radioButton_Option2;
        private PictureBox pictureBox_Scenario1;
        private PictureBox pictureBox_Scenario2;
        public string m_strHeading2;
        public string m_strExplanation;
        public string m_strOption1Caption;
        public string m_strOption2Caption;

        public enum SelectedOption {
            Option1,
            Option2
        }
        /// <summary>
        /// This field is not set in the constructor, so it defaults to Option1, the enum's zero
        /// value. As a result, the first button starts checked unless a caller sets this field.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        public DlgFailoverScenario() {
            // Required for Designer support
            InitializeComponent();
            // Initialize built-in control properties:
            m_strExplanation = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
        }

        /// <summary>
        /// Always returns 0. m_strOption1Caption and m_strOption2Caption start empty, so an
        /// unset caption keeps the designer text.
        /// </summary>
        public int InitDialogInstance() {
            int iRetCode = 0;

            InitTemplateDialogInstance();

            // The explanation is assigned even when it is empty, so unlike the captions it
            // replaces the designer text "Explanation".
            label_Explanation.Text = m_strExplanation;
            if (m_strOption1Caption.Length > 0)
                radioButton_Option1.Text = m_strOption1Caption;
            // Both buttons are set from the same enum value, so exactly one of them ends up
            // checked.
            if (m_eSelectedOption == SelectedOption.Option1)
                radioButton_Option1.Checked = true;
            else
                radioButton_Option1.Checked = false;
            if (m_strOption2Caption.Length > 0)
                radioButton_Option2.Text = m_strOption2Caption;
            if (m_eSelectedOption == SelectedOption.Option2)
                radioButton_Option2.Checked = true;
            else
                radioButton_Option2.Checked = false;

            return iRetCode;
        }

        private void radioButton_Option1_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option1;
            // Clearing the other button by hand keeps the visible check state matching
            // m_eSelectedOption.
            radioButton_Option2.Checked = false;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option2;
            radioButton_Option1.Checked = false;
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// SetChildIndex(…, 0) runs in order, and index 0 is the top of the z-order, so the last
        /// control passed to it, pictureBox_Scenario2, ends up in front.
        /// </summary>
        private void InitializeComponent() {
            this.label_Explanation = new IPLabel();
            this.radioButton_Option1 = new IPRadioButton();
            this.radioButton_Option2 = new IPRadioButton();
            this.pictureBox_Scenario1 = new System.Windows.Forms.PictureBox();
            this.pictureBox_Scenario2 = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Scenario1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Scenario2)).BeginInit();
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
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 60);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(225, 176);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(262, 121);
            this.radioButton_Option1.TabIndex = 18;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Failover Scenario 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(225, 313);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(262, 121);
            this.radioButton_Option2.TabIndex = 19;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Failover Scenario 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // pictureBox_Scenario1
            // 
            this.pictureBox_Scenario1.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.WUGInstallFailState1_v2;
            this.pictureBox_Scenario1.BackgroundImageLayout = ImageLayout.Center;
            this.pictureBox_Scenario1.Location = new System.Drawing.Point(500, 177);
            this.pictureBox_Scenario1.Name = "pictureBox_Scenario1";
            this.pictureBox_Scenario1.Size = new System.Drawing.Size(232, 120);
            this.pictureBox_Scenario1.TabIndex = 20;
            this.pictureBox_Scenario1.TabStop = false;
            // 
            // pictureBox_Scenario2
            // 
            this.pictureBox_Scenario2.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.WUGInstallFailState2_v2;
            this.pictureBox_Scenario2.BackgroundImageLayout = ImageLayout.Center;
            this.pictureBox_Scenario2.Location = new System.Drawing.Point(500, 313);
            this.pictureBox_Scenario2.Name = "pictureBox_Scenario2";
            this.pictureBox_Scenario2.Size = new System.Drawing.Size(187, 169);
            this.pictureBox_Scenario2.TabIndex = 21;
            this.pictureBox_Scenario2.TabStop = false;
            // 
            // DlgFailoverScenario
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.pictureBox_Scenario2);
            this.Controls.Add(this.pictureBox_Scenario1);
            this.Controls.Add(this.radioButton_Option2);
            this.Controls.Add(this.radioButton_Option1);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgFailoverScenario";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.radioButton_Option1, 0);
            this.Controls.SetChildIndex(this.radioButton_Option2, 0);
            this.Controls.SetChildIndex(this.pictureBox_Scenario1, 0);
            this.Controls.SetChildIndex(this.pictureBox_Scenario2, 0);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Scenario1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Scenario2)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }
}
