/*
 * Shows an installer page based on the shared template, with an explanation text and two buttons
 * whose dialog results are Yes and No. The caller fills the three public strings and then calls
 * InitDialogInstance, which runs the template's own setup and copies the strings onto the label
 * and buttons. Either button's click clears the template's m_bConfirmDlgClosing flag as the form
 * closes with that button's result.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;
namespace Priveren.InstallUI
{
    public class Dlg2Buttons : Dlg_Template
    {
        /// <summary>
        /// Caller-supplied texts; they reach the controls only when InitDialogInstance runs, so any
        /// later change needs another call.
        /// </summary>
        public string m_strExplanation = "";
        public string m_strButton1Caption = "";
        public string m_strButton2Caption = "";
        /// <summary>
        /// Initializes a new instance of the Dlg2Buttons class.
        /// </summary>
        public Dlg2Buttons()
        {
            InitializeComponent();
        }
        /// <summary>
        /// Always returns 0; it runs the template setup first and then copies the three strings
        /// onto the label and the two buttons.
        /// </summary>
        public int InitDialogInstance()
        {
            int retVal = 0;
            base.InitTemplateDialogInstance();
            label_Explanation.Text = m_strExplanation;
            button_Button1.Text = m_strButton1Caption;
            button_Button2.Text = m_strButton2Caption;
            return retVal;
        }
        #region events
        private void Dlg2Buttons_FormClosing(object sender, FormClosingEventArgs e)
        {
        }
        private void Dlg2Buttons_Shown(object sender, EventArgs e)
        {
            // Gives Button1, the Yes button, the initial focus so keyboard input goes to it first.
            button_Button1.Focus();
        }
        private void button_Button1_Click(object sender, EventArgs e)
        {
            // Button1 carries DialogResult.Yes, so the form closes with Yes; clearing the flag
            // marks the close as coming from a button.
            m_bConfirmDlgClosing = false;
        }
        private void button_Button2_Click(object sender, EventArgs e)
        {
            // Same as Button1, but the button carries DialogResult.No.
            m_bConfirmDlgClosing = false;
        }
        #endregion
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
            this.label_Explanation = new System.Windows.Forms.Label();
            this.button_Button1 = new System.Windows.Forms.Button();
            this.button_Button2 = new System.Windows.Forms.Button();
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
            this.label_Explanation.BackColor = System.Drawing.Color.Transparent;
            this.label_Explanation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Explanation.Location = new System.Drawing.Point(225, 123);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 140);
            this.label_Explanation.TabIndex = 32;
            this.label_Explanation.Text = "Explanation";
            // 
            // button_Button1
            // 
            this.button_Button1.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.button_Button1.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Button1.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Button1.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Button1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.button_Button1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Button1.Location = new System.Drawing.Point(400, 283);
            this.button_Button1.Margin = new System.Windows.Forms.Padding(1);
            this.button_Button1.Name = "button_Button1";
            this.button_Button1.Size = new System.Drawing.Size(135, 32);
            this.button_Button1.TabIndex = 4;
            this.button_Button1.Text = "Button 1";
            this.button_Button1.UseVisualStyleBackColor = false;
            this.button_Button1.Click += new System.EventHandler(this.button_Button1_Click);
            // 
            // button_Button2
            // 
            this.button_Button2.DialogResult = System.Windows.Forms.DialogResult.No;
            this.button_Button2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
            this.button_Button2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Button2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Button2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.button_Button2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Button2.Location = new System.Drawing.Point(400, 365);
            this.button_Button2.Margin = new System.Windows.Forms.Padding(1);
            this.button_Button2.Name = "button_Button2";
            this.button_Button2.Size = new System.Drawing.Size(135, 32);
            this.button_Button2.TabIndex = 5;
            this.button_Button2.Text = "Button 2";
            this.button_Button2.UseVisualStyleBackColor = false;
            this.button_Button2.Click += new System.EventHandler(this.button_Button2_Click);
            // 
            // Dlg2Buttons
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Button2);
            this.Controls.Add(this.button_Button1);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg2Buttons";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg2Buttons_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg2Buttons_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.button_Button1, 0);
            this.Controls.SetChildIndex(this.button_Button2, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion
        private System.Windows.Forms.Label label_Explanation;
        private System.Windows.Forms.Button button_Button1;
        private System.Windows.Forms.Button button_Button2;
    }
}
