/*
 * Shows an installer wizard page with an explanation and two captioned text boxes. The caller sets
 * the public fields, including default text and optional length limits given as strings, then
 * calls InitDialogInstance to load them into the controls. When the form closes for any reason,
 * the FormClosing handler copies both boxes back into m_strEdit1 and m_strEdit2. On Shown, focus
 * moves to the first empty box.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI {

    public class Dlg2Textboxes : Dlg_Template {

        public string m_strExplanation;     // explanation for the dialog
        public string m_strTextbox1Caption; // caption to be displayed for the first textbox
        public string m_strTextbox2Caption; // caption to be displayed for the second textbox
        /// <summary>
        /// Parsed as an integer in InitDialogInstance. An empty value, text that isn't a number,
        /// zero or a negative number leaves the text box's default MaxLength.
        /// </summary>
        public string m_strTextbox1MaxLength; // max length of text box 1
        public string m_strTextbox2MaxLength; // max length of text box 2
        public string m_strEdit1;               // get default value and return user edit box 1 value
        public string m_strEdit2;               // get default value and return user edit box 2 value

        private IContainer components;
        private IPLabel label_Explanation;
        private IPLabel label_Textbox1Caption;
        private IPLabel label_Textbox2Caption;
        private IPTextBox textBox_Edit1;
        private IPTextBox textBox_Edit2;

        public Dlg2Textboxes() {

            InitializeComponent();

            m_strExplanation = "";
            m_strTextbox1Caption = "";
            m_strTextbox2Caption = "";
            m_strTextbox1MaxLength = "";
            m_strTextbox2MaxLength = "";
            m_strEdit1 = "";
            m_strEdit2 = "";
        }

        /// <summary>
        /// Call this after setting the public fields and before showing the page. It always returns
        /// 0.
        /// </summary>
        public int InitDialogInstance() {

        int iRet = 0;

            // Initialize the standard control "slot"s
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;
            label_Textbox1Caption.Text = m_strTextbox1Caption;
            label_Textbox2Caption.Text = m_strTextbox2Caption;

            if (!String.IsNullOrEmpty(m_strTextbox1MaxLength)) {
                // Convert.ToInt32 throws on text such as "abc" or on a value beyond Int32. The
                // empty catch leaves the limit unchanged, so "20" gives MaxLength 20 while "abc"
                // or "0" changes nothing.
                try {
                    Int32 iMaxLength = Convert.ToInt32(m_strTextbox1MaxLength);
                    if (iMaxLength > 0) {
                        textBox_Edit1.MaxLength = iMaxLength;
                    }
                }
                catch {
                }
            }

            if (!String.IsNullOrEmpty(m_strTextbox2MaxLength)) {
                try {
                    Int32 iMaxLength = Convert.ToInt32(m_strTextbox2MaxLength);
                    if (iMaxLength > 0) {
                        textBox_Edit2.MaxLength = iMaxLength;
                    }
                }
                catch {
                }
            }

            textBox_Edit1.Text = m_strEdit1;
            textBox_Edit2.Text = m_strEdit2;

            return (iRet);
        }

        /// <summary>
        /// Runs on every close, whatever the reason, so the fields always hold the boxes' final
        /// text afterwards.
        /// </summary>
        private void Dlg2Textboxes_FormClosing(Object sender, FormClosingEventArgs e) {
            m_strEdit1 = textBox_Edit1.Text;
            m_strEdit2 = textBox_Edit2.Text;
        }

        /// <summary>
        /// Box 2 is checked first, so box 1 wins when both are empty. If only box 2 is empty, it
        /// gets the focus. If neither is empty, focus stays where the form put it.
        /// </summary>
        private void Dlg2Textboxes_Shown(Object sender, EventArgs e) {
        
            if (textBox_Edit2.Text.Length == 0) {
                textBox_Edit2.Focus();
            }

            if (textBox_Edit1.Text.Length == 0) {
                textBox_Edit1.Focus();
            }
        }     

        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the labels and text boxes and restyles the inherited Back and Next buttons. The
        /// SetChildIndex(x, 0) calls bring each control to the front in turn, so textBox_Edit2 ends
        /// frontmost.
        /// </summary>
        private void InitializeComponent() {

            label_Explanation = new IPLabel();
            label_Textbox1Caption = new IPLabel();
            label_Textbox2Caption = new IPLabel();
            textBox_Edit1 = new IPTextBox();
            textBox_Edit2 = new IPTextBox();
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
            label_Explanation.Size = new Size(513, 130);
            label_Explanation.TabIndex = 17;
            label_Explanation.Text = "Explanation";

            // label_Textbox1Caption
            label_Textbox1Caption.CSSClass = "font12 colormain";
            label_Textbox1Caption.Location = new Point(225, 258);
            label_Textbox1Caption.Name = "label_Textbox1Caption";
            label_Textbox1Caption.Size = new Size(513, 15);
            label_Textbox1Caption.TabIndex = 18;
            label_Textbox1Caption.Text = "Textbox 1 caption";
            label_Textbox1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;

            // label_Textbox2Caption
            label_Textbox2Caption.CSSClass = "font12 colormain";
            label_Textbox2Caption.Location = new Point(225, 343);
            label_Textbox2Caption.Name = "label_Textbox2Caption";
            label_Textbox2Caption.Size = new Size(513, 15);
            label_Textbox2Caption.TabIndex = 19;
            label_Textbox2Caption.Text = "Textbox 2 caption";
            label_Textbox2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;

            // textBox_Edit1
            textBox_Edit1.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Edit1.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Edit1.IPUseCustom = false;
            textBox_Edit1.Location = new Point(225, 275);
            textBox_Edit1.Name = "textBox_Edit1";
            textBox_Edit1.Size = new Size(405, 21);
            textBox_Edit1.TabIndex = 4;

            // textBox_Edit2
            textBox_Edit2.Font = new Font("Arial", 12F, FontStyle.Regular, GraphicsUnit.Pixel);
            textBox_Edit2.ForeColor = Color.FromArgb(79, 80, 81);
            textBox_Edit2.IPUseCustom = false;
            textBox_Edit2.Location = new Point(225, 360);
            textBox_Edit2.Name = "textBox_Edit2";
            textBox_Edit2.Size = new Size(405, 21);
            textBox_Edit2.TabIndex = 5;

            // Dlg2Textboxes
            ClientSize = new Size(758, 560);
            Controls.Add(textBox_Edit2);
            Controls.Add(textBox_Edit1);
            Controls.Add(label_Textbox2Caption);
            Controls.Add(label_Textbox1Caption);
            Controls.Add(label_Explanation);
            ForeColor = Color.FromArgb(79, 80, 81);
            Name = "Dlg2Textboxes";
            FormClosing += new FormClosingEventHandler(Dlg2Textboxes_FormClosing);
            Shown += new EventHandler(Dlg2Textboxes_Shown);
            Controls.SetChildIndex(button_Back, 0);
            Controls.SetChildIndex(button_Next, 0);
            Controls.SetChildIndex(linkLabel_Cancel, 0);
            Controls.SetChildIndex(label_Explanation, 0);
            Controls.SetChildIndex(label_Textbox1Caption, 0);
            Controls.SetChildIndex(label_Textbox2Caption, 0);
            Controls.SetChildIndex(textBox_Edit1, 0);
            Controls.SetChildIndex(textBox_Edit2, 0);
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
