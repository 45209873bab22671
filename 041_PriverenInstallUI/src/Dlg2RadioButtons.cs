using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI{
	/// <summary>
	/// This dialog box is a template that supports two mutually exclusive radio buttons.
	/// </summary>
	public class Dlg2RadioButtons : Dlg_Template
	{
        /// <summary>
        /// Indicates the option that was selected.
        /// </summary>
        public enum SelectedOption : int
        {
            Option1,
            Option2
        }

        /// <summary>
        /// This setting is the main explanation in the dialog box.
        /// </summary>
        public string m_strExplanation;
        /// <summary>
        /// This setting is the description of the radio group box.
        /// </summary>
        public string m_strGroupboxDescription;
        /// <summary>
        /// This is the first line of text in the radio group box.
        /// </summary>
        public string m_strGroupboxCaption;
        /// <summary>
        /// This is the caption (label) for the first radio button.
        /// </summary>
        public string m_strOption1Caption;
        /// <summary>
        /// This is the caption (label) for the second radio button.
        /// </summary>        
		public string m_strOption2Caption;
        /// <summary>
        /// This is the result of the radio button selection - there are two choices in this enum.
        /// </summary>
        public SelectedOption m_eSelectedOption;

        /// <summary>
        /// This is the container object referenced in the base class.
        /// </summary>
        private IContainer components;
        /// <summary>
        /// This is the label used for the main explanation in the dialog box.
        /// </summary>
        private IPLabel label_Explanation;
        /// <summary>
        /// This is the radio button group box object.
        /// </summary>
        private System.Windows.Forms.GroupBox groupBox_Options;
        /// <summary>
        /// This is the label used for the description in the radio button group box.
        /// </summary>
        private IPLabel label_GroupBox1Description;
        /// <summary>
        /// This is the second radio button.
        /// </summary>
        private IPRadioButton radioButton_Option2;
        /// <summary>
        /// This is the first radio button.
        /// </summary>
        private IPRadioButton radioButton_Option1;
        /// <summary>
        /// This is the dialog box class constructor. All of the public settings default to empty strings when this constructor is called.
        /// </summary>
		public Dlg2RadioButtons()
		{
            InitializeComponent();

            m_strExplanation        = "";

            m_strGroupboxDescription= "";
            m_strGroupboxCaption    = "";
            m_strOption1Caption     = "";
            m_strOption2Caption     = "";
		}

        /// <summary>
        /// This method should be called after all of the public settings are filled in.
        /// It performs one time initialization of the dialog box.
        /// </summary>
        /// <returns>This method always returns 0 (success).</returns>
        public int InitDialogInstance()
        {
            int iRetCode = 0;

            InitTemplateDialogInstance();

            //  Initial dialog setup
            label_Explanation.Text = m_strExplanation;

            // This description is a separate label placed above the group box, not part of it.
            label_GroupBox1Description.Text = m_strGroupboxDescription;

            groupBox_Options.Text = m_strGroupboxCaption;

            // An empty caption keeps the designer text on the radio button.
            if (m_strOption1Caption.Length > 0)
            {
                radioButton_Option1.Text = m_strOption1Caption;
            }
            // Each button is set explicitly from the stored choice. m_eSelectedOption is not set
            // in the constructor, so it starts as Option1, the enum's zero value, and the first
            // button is checked unless the caller chose otherwise.
            if (m_eSelectedOption == SelectedOption.Option1)
            {
                radioButton_Option1.Checked = true;
            }
            else
            {
                radioButton_Option1.Checked = false;
            }
            // This line throws if the caption setting was set to null rather than left empty.
            if (m_strOption2Caption.Length > 0)
            {
                radioButton_Option2.Text    = m_strOption2Caption;
            }
            if (m_eSelectedOption == SelectedOption.Option2)
            {
                radioButton_Option2.Checked = true;
            }
            else
            {
                radioButton_Option2.Checked = false;
            }
            return iRetCode;
        }

        /// <summary>
        /// The choice is recorded on Click, not CheckedChanged, so setting Checked in
        /// InitDialogInstance never overwrites the stored value. Only a user action changes it
        /// afterwards.
        /// </summary>
        private void radioButton_Option1_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option1;
        }

        private void radioButton_Option2_Click(object sender, EventArgs e)
        {
            m_eSelectedOption = SelectedOption.Option2;
        }

        /// <summary>
        /// This method is part of the framework
        /// </summary>
        /// <param name="disposing">True to release managed resources as well</param>
        protected override void Dispose(bool disposing)
        {
			if(disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Windows Form Designer generated code
        /// <summary>
        /// This method is part of the Windows Form Designer.
        /// </summary>
		private void InitializeComponent()
		{
            this.label_Explanation = new IPLabel();
            this.groupBox_Options = new System.Windows.Forms.GroupBox();
            this.radioButton_Option2 = new IPRadioButton();
            this.radioButton_Option1 = new IPRadioButton();
            this.label_GroupBox1Description = new IPLabel();
            this.groupBox_Options.SuspendLayout();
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
            this.label_Explanation.Size = new System.Drawing.Size(513, 155);
            this.label_Explanation.TabIndex = 17;
            this.label_Explanation.Text = "Explanation";
            // 
            // groupBox_Options
            // 
            this.groupBox_Options.Controls.Add(this.radioButton_Option2);
            this.groupBox_Options.Controls.Add(this.radioButton_Option1);
            this.groupBox_Options.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.groupBox_Options.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.groupBox_Options.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.groupBox_Options.Location = new System.Drawing.Point(225, 282);
            this.groupBox_Options.Margin = new System.Windows.Forms.Padding(0);
            this.groupBox_Options.Name = "groupBox_Options";
            this.groupBox_Options.Padding = new System.Windows.Forms.Padding(0);
            this.groupBox_Options.Size = new System.Drawing.Size(513, 190);
            this.groupBox_Options.TabIndex = 18;
            this.groupBox_Options.TabStop = false;
            this.groupBox_Options.Text = "Group box 1";
            // 
            // radioButton_Option2
            // 
            this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option2.IPUseCustom = false;
            this.radioButton_Option2.Location = new System.Drawing.Point(45, 110);
            this.radioButton_Option2.Name = "radioButton_Option2";
            this.radioButton_Option2.Size = new System.Drawing.Size(390, 50);
            this.radioButton_Option2.TabIndex = 5;
            this.radioButton_Option2.TabStop = true;
            this.radioButton_Option2.Text = "Option 2";
            this.radioButton_Option2.UseVisualStyleBackColor = true;
            this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
            // 
            // radioButton_Option1
            // 
            this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
            this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
            this.radioButton_Option1.IPUseCustom = false;
            this.radioButton_Option1.Location = new System.Drawing.Point(45, 35);
            this.radioButton_Option1.Name = "radioButton_Option1";
            this.radioButton_Option1.Size = new System.Drawing.Size(390, 50);
            this.radioButton_Option1.TabIndex = 4;
            this.radioButton_Option1.TabStop = true;
            this.radioButton_Option1.Text = "Option 1";
            this.radioButton_Option1.UseVisualStyleBackColor = true;
            this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
            // 
            // label_GroupBox1Description
            // 
            this.label_GroupBox1Description.CSSClass = "font14 colormain";
            this.label_GroupBox1Description.Location = new System.Drawing.Point(225, 268);
            this.label_GroupBox1Description.Name = "label_GroupBox1Description";
            this.label_GroupBox1Description.Size = new System.Drawing.Size(513, 16);
            this.label_GroupBox1Description.TabIndex = 19;
            this.label_GroupBox1Description.Text = "Group box 1 description";
            this.label_GroupBox1Description.VerticalTextAlign = IPLabel.TextAlign.bottom;
            // 
            // Dlg2RadioButtons
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.label_GroupBox1Description);
             this.Controls.Add(this.groupBox_Options);
            this.Controls.Add(this.label_Explanation);
            this.Name = "Dlg2RadioButtons";
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
                       this.Controls.SetChildIndex(this.groupBox_Options, 0);
            this.Controls.SetChildIndex(this.label_GroupBox1Description, 0);
            this.groupBox_Options.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion
	}
}
