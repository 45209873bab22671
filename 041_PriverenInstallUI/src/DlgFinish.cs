/*
 * Shows the last wizard page with an explanation and up to two optional check boxes. The caller
 * sets the explanation, the captions and the initial flags, then calls InitDialogInstance; an
 * empty caption hides its box. While the page is open the click handlers copy each box's state
 * back into m_bOption1 and m_bOption2, which the caller reads afterwards.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public class DlgFinish : Dlg_Template
    {
        #region Variable Declaration
            public string m_strExplanation;
            public string m_strOption1Caption;
            public string m_strOption1Description;
            public string m_strOption2Caption;
            public string m_strOption2Description;
            /// <summary>
            /// Both flags work as input and output: each sets its box's initial state and, after
            /// clicks, holds the user's last choice; for a hidden box the flag keeps the caller's
            /// value.
            /// </summary>
            public bool m_bOption1;
            public bool m_bOption2;
        #endregion

        public DlgFinish():base()
        {
            InitializeComponent();

            //Turn off the piece that checks for closing whether the user really wants to cancel
            m_bConfirmDlgClosing = false;

            m_strExplanation = "";
            m_strOption1Caption = "";
            m_strOption1Description = "";
            m_strOption2Caption = "";
            m_strOption2Description = "";

            return;
        }//DlgFinish

        /// <summary>
        /// The constructor starts the captions as empty strings, so a caller that leaves one unset
        /// gets that box hidden rather than shown with the designer text "Option 1" or "Option 2";
        /// always returns 0.
        /// </summary>
        public int InitDialogInstance()
        {
            int iReturn = 0;

            //Initialize common base elements
            InitTemplateDialogInstance();

            label_Explanation.Text = m_strExplanation;

            if(m_strOption1Caption.Length == 0)
            {
                checkBox_Option1.Visible = false;
            }
            else
            {
                checkBox_Option1.Text = m_strOption1Caption;
                // Assigning Checked in both branches makes the box mirror m_bOption1 exactly,
                // whatever state it was in.
                if(m_bOption1)
                {
                    checkBox_Option1.Checked = true;
                }
                else
                {
                    checkBox_Option1.Checked = false;
                }
            }//else

            if(m_strOption2Caption.Length == 0)
            {
                checkBox_Option2.Visible = false;
            }
            else
            {
                checkBox_Option2.Text = m_strOption2Caption;
                if(m_bOption2)
                {
                    checkBox_Option2.Checked = true;
                }
                else
                {
                    checkBox_Option2.Checked = false;
                }
            }//else

            return iReturn;
        }//InitDialogInstance

        #region Event Handlers
        private void DlgFinish_FormClosing(object sender, FormClosingEventArgs e)
        {
        }//DlgFinish_FormClosing

        /// <summary>
        /// Copies the box's Checked value into m_bOption1 on each click, keeping the flag the
        /// caller reads in line with what the user sees.
        /// </summary>
        private void checkBox_Option1_Click(object sender, EventArgs e)
        {
            if(checkBox_Option1.Checked == true)
            {
                m_bOption1 = true;
            }
            else
            {
                m_bOption1 = false;
            }
        }//checkBox_Option1_Click

        private void checkBox_Option2_Click(object sender, EventArgs e)
        {
            if(checkBox_Option2.Checked == true)
            {
                m_bOption2 = true;
            }
            else
            {
                m_bOption2 = false;
            }
        }//checkBox_Option2_Click
        #endregion

        #region Windows Form Designer generated code
        private System.ComponentModel.IContainer components = null;
        private IPLabel label_Explanation;
        private IPCheckBox checkBox_Option1;
        private IPCheckBox checkBox_Option2;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Places the explanation label and the two check boxes, wires their Click handlers and
        /// FormClosing, and brings each new control to the front of the z-order after the
        /// template's buttons.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new IPLabel();
            this.checkBox_Option1 = new IPCheckBox();
            this.checkBox_Option2 = new IPCheckBox();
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
            // TitleClose
            // 
            this.TitleClose.FlatAppearance.BorderSize = 0;
            // 
            // label_Explanation
            // 
            this.label_Explanation.AllowWebBrowserDrop = false;
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.CSSDivClass = "";
            this.label_Explanation.Location = new System.Drawing.Point(225, 110);
            this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.ScriptErrorsSuppressed = true;
            this.label_Explanation.ScrollBarsEnabled = false;
            this.label_Explanation.Size = new System.Drawing.Size(513, 200);
            this.label_Explanation.TabIndex = 9;
            this.label_Explanation.VerticalTextAlign = IPLabel.TextAlign.top;
            // 
            // checkBox_Option1
            // 
            this.checkBox_Option1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.checkBox_Option1.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.checkBox_Option1.IPUseCustom = false;
            this.checkBox_Option1.Location = new System.Drawing.Point(250, 320);
            this.checkBox_Option1.Name = "checkBox_Option1";
            this.checkBox_Option1.Size = new System.Drawing.Size(425, 50);
            this.checkBox_Option1.TabIndex = 10;
            this.checkBox_Option1.Text = "Option 1";
            this.checkBox_Option1.UseVisualStyleBackColor = true;
            this.checkBox_Option1.Click += new System.EventHandler(this.checkBox_Option1_Click);
            // 
            // checkBox_Option2
            // 
            this.checkBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.checkBox_Option2.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.checkBox_Option2.IPUseCustom = false;
            this.checkBox_Option2.Location = new System.Drawing.Point(250, 380);
            this.checkBox_Option2.Name = "checkBox_Option2";
            this.checkBox_Option2.Size = new System.Drawing.Size(425, 50);
            this.checkBox_Option2.TabIndex = 11;
            this.checkBox_Option2.Text = "Option 2";
            this.checkBox_Option2.UseVisualStyleBackColor = true;
            this.checkBox_Option2.Click += new System.EventHandler(this.checkBox_Option2_Click);
            // 
            // DlgFinish
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.checkBox_Option2);
            this.Controls.Add(this.checkBox_Option1);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgFinish";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgFinish_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.checkBox_Option1, 0);
            this.Controls.SetChildIndex(this.checkBox_Option2, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
    }//DlgFinish
}//Priveren.InstallUI
