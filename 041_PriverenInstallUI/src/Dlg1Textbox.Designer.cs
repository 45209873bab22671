using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Priveren.InstallUI;

namespace Priveren.InstallUI
{
    public class Dlg1Textbox : Dlg_Template 
    {
        public string m_strExplanation;
        public string m_strTextboxCaption;
        public string m_strTextboxMaxLength;

        // textbox
        public string m_strEdit1;

        public Dlg1Textbox()
        {
            this.InitializeComponent();

            m_strExplanation = "";
            m_strTextboxCaption = "";
            m_strTextboxMaxLength = "";
            
            // textbox
            m_strEdit1 = "";
        }

        /// <summary>
        /// Perform display initialization
        /// </summary>
        /// <returns>function return status</returns>
        public int InitDialogInstance()
        {
            int iRC = 0;

            this.InitTemplateDialogInstance();

            this.label_Explanation.Text = m_strExplanation;
            this.label_Textbox1Caption.Text = m_strTextboxCaption;
            if (false == string.IsNullOrEmpty(m_strTextboxMaxLength))
            {
                try
                {
                    int iMaxLength = Convert.ToInt32(m_strTextboxMaxLength);
                    if (0 < iMaxLength)
                        this.textBox_Edit1.MaxLength = iMaxLength;
                }
                catch
                {
                    // Ignore if converting failed. 
                }
            }
            this.textBox_Edit1.Text = m_strEdit1;

            return iRC;
        }

        private void Dlg1Textbox_FormClosing(object sender, FormClosingEventArgs e)
        {
            // textbox 1
            m_strEdit1 = textBox_Edit1.Text;
        }

        private void Dlg1Textbox_Shown(object sender, EventArgs e)
        {
            if (this.textBox_Edit1.Text.Length == 0)
            {
                this.textBox_Edit1.Focus();
            }
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

		/// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.Label label_Explanation;
        private System.Windows.Forms.Label label_Textbox1Caption;
        private IPTextBox textBox_Edit1;

		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.label_Explanation = new System.Windows.Forms.Label();
            this.label_Textbox1Caption = new System.Windows.Forms.Label();
            this.textBox_Edit1 = new IPTextBox();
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
            this.label_Explanation.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_Explanation.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 150);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_Textbox1Caption
            // 
            this.label_Textbox1Caption.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.label_Textbox1Caption.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.label_Textbox1Caption.Location = new System.Drawing.Point(225, 281);
            this.label_Textbox1Caption.Name = "label_Textbox1Caption";
            this.label_Textbox1Caption.Size = new System.Drawing.Size(513, 15);
            this.label_Textbox1Caption.TabIndex = 18;
            this.label_Textbox1Caption.Text = "Textbox 1 caption";
            this.label_Textbox1Caption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // textBox_Edit1
            // 
            this.textBox_Edit1.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.textBox_Edit1.IPUseCustom = false;
            this.textBox_Edit1.Location = new System.Drawing.Point(225, 298);
            this.textBox_Edit1.Name = "textBox_Edit1";
            this.textBox_Edit1.Size = new System.Drawing.Size(513, 21);
            this.textBox_Edit1.TabIndex = 4;
            // 
            // Dlg1Textbox
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.textBox_Edit1);
            this.Controls.Add(this.label_Textbox1Caption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg1Textbox";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg1Textbox_FormClosing);
            this.Shown += new System.EventHandler(this.Dlg1Textbox_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
            this.Controls.SetChildIndex(this.textBox_Edit1, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

		}
        #endregion
	}
}
