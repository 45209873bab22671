/*
 * Shows an installer wizard page with a choice between two exclusive options and an optional
 * checkbox that depends on the second option. The caller fills the public m_str* fields and the
 * default choice, then calls InitDialogInstance to copy them into the controls. Click handlers
 * write the user's choice back into m_eSelectedOption and m_bOption3, so the caller reads them
 * after the page closes. The checkbox can only be used while Option2 is selected, and choosing
 * Option1 clears it. An empty m_strOption3Caption hides the checkbox and forces m_bOption3 to
 * false.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI {

    public class Dlg2RadioButtons1Checkbox : Dlg_Template {

        public enum SelectedOption { Option1, Option2 };
        public string    m_strExplanation;           // explanation for the dialog
        public string    m_strGroupboxCaption;       // caption to be displayed for the first group box
        public string    m_strGroupboxDescription;   // description for the first group box
        public string    m_strOption1Caption;        // caption to be displayed for first radio button
        public string    m_strOption2Caption;        // caption to be displayed for second radio button
        public string    m_strOption3Caption;        // caption to be displayed for checkbox or empty to hide
        /// <summary>
        /// The constructor never sets this, so it starts as Option1, the enum's zero value, unless
        /// the caller sets it before InitDialogInstance.
        /// </summary>
        public SelectedOption  m_eSelectedOption;    // get default selected option and return user selected option
        public bool      m_bOption3;                 // get default value and return user value

        private IContainer components;
        private IPLabel label_Explanation;
        private IPLabel label_GroupBox1Description;
        private GroupBox groupBox_Options;
        private IPCheckBox checkBox_Option3;
        private IPRadioButton radioButton_Option2;
        private IPRadioButton radioButton_Option1;

        public Dlg2RadioButtons1Checkbox() {

            InitializeComponent();

            m_strExplanation = "";
            m_strGroupboxDescription = "";
            m_strGroupboxCaption = "";
            m_strOption1Caption = "";
            m_strOption2Caption = "";
            m_strOption3Caption = "";
        }

        /// <summary>
        /// Must run after the public fields are set and before the page is shown, because it copies
        /// them into the controls only once. It always returns 0. An empty caption for option 1 or
        /// 2 leaves the designer text ("Option 1", "Option 2") on that radio button.
        /// </summary>
        public int InitDialogInstance() {

        int iRet = 0;

            // Initialize the standard control "slot"s
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_GroupBox1Description.Text = m_strGroupboxDescription;
            groupBox_Options.Text = m_strGroupboxCaption;

            // Set the first radio button caption if an option 1 caption exists
            if (m_strOption1Caption.Length > 0) {
                radioButton_Option1.Text = m_strOption1Caption;
            }

            if (m_eSelectedOption == SelectedOption.Option1) {
                radioButton_Option1.Checked = true;
            }
            else {
                radioButton_Option1.Checked = false;
            }

            // Set the second radio button caption if an option 2 caption exists
            if (m_strOption2Caption.Length > 0) {
                radioButton_Option2.Text = m_strOption2Caption;
            }

            if (m_eSelectedOption == SelectedOption.Option2) {
                radioButton_Option2.Checked = true;
            }
            else {
                radioButton_Option2.Checked = false;
            }

            // Show the checkbox if an option 3 caption exists
            if (m_strOption3Caption.Length == 0) {
                checkBox_Option3.Visible = false;
                checkBox_Option3.Checked = false;
                m_bOption3 = false;
            }
            else {

                checkBox_Option3.Text = m_strOption3Caption;
                // The checkbox depends on Option2. For example, a default of Option1 with
                // m_bOption3 true still ends with the box disabled and unchecked and m_bOption3
                // false, so a stale true is never returned.
                if (m_eSelectedOption == SelectedOption.Option1) {
                    checkBox_Option3.Enabled = false;
                    checkBox_Option3.Checked = false;
                    m_bOption3 = false;
                }
                else { // Option2                

                    // Check or uncheck the checkbox based on the saved value of m_bOption3
                    if (m_bOption3) {
                        checkBox_Option3.Checked = true;
                    }
                    else {
                        checkBox_Option3.Checked = false;
                    }
                }
            }

            return (iRet);
        }

        /// <summary>
        /// These handlers run on Click, so only user clicks update the fields. InitDialogInstance
        /// sets Checked directly and leaves the fields as they are.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option1;
            // Clearing the checkbox here as well as in the field keeps the control and m_bOption3
            // in step when the user switches back to Option1.
            checkBox_Option3.Enabled = false;
            checkBox_Option3.Checked = false;
            m_bOption3 = false;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e) {
            m_eSelectedOption = SelectedOption.Option2;
            checkBox_Option3.Enabled = true;// Enables the user to check or uncheck based on the saved value of Option3
        }

        /// <summary>
        /// Copies the checkbox's current Checked state into m_bOption3 so the value survives after
        /// the page closes.
        /// </summary>
        private void checkBox_Option3_Click(object sender, EventArgs e) {
            if (checkBox_Option3.Checked) {
                m_bOption3 = true;
            }
            else {
                m_bOption3 = false;
            }
        }

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the page's own controls and restyles the Back and Next buttons inherited from
        /// Dlg_Template. Each SetChildIndex(x, 0) moves x to the front, so groupBox_Options, set
        /// last, ends frontmost. label_Explanation's CSSClass is assigned twice, and the later
        /// "font14 colormain" is the one kept.
        /// </summary>
        private void InitializeComponent() {

            label_Explanation = new IPLabel();
            label_GroupBox1Description = new IPLabel();
            groupBox_Options = new GroupBox();
            checkBox_Option3 = new IPCheckBox();
            radioButton_Option2 = new IPRadioButton();
            radioButton_Option1 = new IPRadioButton();
            groupBox_Options.SuspendLayout();
            SuspendLayout();

            // button_Back
            button_Back.FlatAppearance.BorderColor = Color.FromArgb(175, 184, 188);
            button_Back.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 231, 232);
            button_Back.FlatAppearance.MouseOverBackColor = Color.FromArgb(226, 231, 232);

            // button_Next
            button_Next.FlatAppearance.BorderColor = Color.FromArgb(0, 123, 137);
            button_Next.FlatAppearance.BorderSize = 0;
            button_Next.FlatAppearance.MouseDownBackColor = Color.FromArgb(33, 156, 165);
            button_Next.FlatAppearance.MouseOverBackColor = Color.FromArgb(33, 156, 165);

            // label_Explanation
            label_Explanation.CSSClass = "font12 colormain";
            label_Explanation.Location = new Point(225, 113);
            label_Explanation.Name = "label_Explanation";
            label_Explanation.Size = new Size(513, 110);
            label_Explanation.TabIndex = 17;
            label_Explanation.Text = "Explanation";
            label_Explanation.CSSClass = "font14 colormain";

            // label_GroupBox1Description
            label_GroupBox1Description.Location = new Point(225, 224);
            label_GroupBox1Description.Name = "label_GroupBox1Description";
            label_GroupBox1Description.Size = new Size(513, 30);
            label_GroupBox1Description.TabIndex = 18;
            label_GroupBox1Description.Text = "Group box 1 description";
            label_GroupBox1Description.VerticalTextAlign = IPLabel.TextAlign.bottom;

            // groupBox_Options
            groupBox_Options.Controls.Add(checkBox_Option3);
            groupBox_Options.Controls.Add(radioButton_Option2);
            groupBox_Options.Controls.Add(radioButton_Option1);
            groupBox_Options.FlatStyle = FlatStyle.Flat;
            groupBox_Options.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            groupBox_Options.ForeColor = Color.FromArgb(79, 80, 81);
            groupBox_Options.Location = new Point(225, 255);
            groupBox_Options.Margin = new Padding(0);
            groupBox_Options.Name = "groupBox_Options";
            groupBox_Options.Padding = new Padding(0);
            groupBox_Options.Size = new Size(513, 218);
            groupBox_Options.TabIndex = 19;
            groupBox_Options.TabStop = false;
            groupBox_Options.Text = "Group box 1";

            // checkBox_Option3
            checkBox_Option3.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            checkBox_Option3.IPUseCustom = false;
            checkBox_Option3.Location = new Point(68, 155);
            checkBox_Option3.Name = "checkBox_Option3";
            checkBox_Option3.Size = new Size(367, 50);
            checkBox_Option3.TabIndex = 2;
            checkBox_Option3.Text = "Option 3";
            checkBox_Option3.UseVisualStyleBackColor = true;
            checkBox_Option3.Click += new EventHandler(checkBox_Option3_Click);

            // radioButton_Option2
            radioButton_Option2.Font = new Font("Arial", 13F, FontStyle.Bold, GraphicsUnit.Pixel);
            radioButton_Option2.IPBorderColor = Color.Empty;
            radioButton_Option2.IPOffColor = Color.Empty;
            radioButton_Option2.IPOnColor = Color.Empty;
            radioButton_Option2.IPUseCustom = false;
            radioButton_Option2.Location = new Point(45, 95);
            radioButton_Option2.Name = "radioButton_Option2";
            radioButton_Option2.Size = new Size(390, 50);
            radioButton_Option2.TabIndex = 1;
            radioButton_Option2.TabStop = true;
            radioButton_Option2.Text = "Option 2";
            radioButton_Option2.UseVisualStyleBackColor = true;
            radioButton_Option2.Click += new EventHandler(radioButton_Option2_Click);

            // radioButton_Option1
            radioButton_Option1.Font = new Font("Arial", 13F, FontStyle.Bold, GraphicsUnit.Pixel);
            radioButton_Option1.IPBorderColor = Color.Empty;
            radioButton_Option1.IPOffColor = Color.Empty;
            radioButton_Option1.IPOnColor = Color.Empty;
            radioButton_Option1.IPUseCustom = false;
            radioButton_Option1.Location = new Point(45, 30);
            radioButton_Option1.Name = "radioButton_Option1";
            radioButton_Option1.Size = new Size(390, 50);
            radioButton_Option1.TabIndex = 0;
            radioButton_Option1.TabStop = true;
            radioButton_Option1.Text = "Option 1";
            radioButton_Option1.UseVisualStyleBackColor = true;
            radioButton_Option1.Click += new EventHandler(radioButton_Option1_Click);

            // Dlg2RadioButtons1Checkbox
            ClientSize = new Size(758, 560);
            Controls.Add(groupBox_Options);
            Controls.Add(label_GroupBox1Description);
            Controls.Add(label_Explanation);
            Name = "Dlg2RadioButtons1Checkbox";
            Controls.SetChildIndex(button_Back, 0);
            Controls.SetChildIndex(button_Next, 0);
            Controls.SetChildIndex(linkLabel_Cancel, 0);
            Controls.SetChildIndex(label_Explanation, 0);
            Controls.SetChildIndex(label_GroupBox1Description, 0);
            Controls.SetChildIndex(groupBox_Options, 0);
            groupBox_Options.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
