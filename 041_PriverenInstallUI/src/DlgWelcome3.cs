/*
 * Shows a wizard page with a heading, an optional explanation, two mutually exclusive options with
 * descriptions, an optional check box and two optional text lines. Callers fill the public string
 * fields and the selection fields, then call InitDialogInstance, which copies them into the
 * controls and hides those whose text is empty. The click handlers write the user's choices back
 * into m_eSelectedOption and m_bOption3.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Security.Cryptography.X509Certificates;
using System.Drawing;

namespace Priveren.InstallUI
{
	/// <summary>
	/// Welcome Dlg with three options.
	/// </summary>
	public class DlgWelcome3 : Dlg_Template
	{
	/// <summary>
	/// The constructor sets these to empty strings, so the Length checks in InitDialogInstance only
	/// fail if a caller assigns null.
	/// </summary>
	public string	m_strHeading2;
	public string	m_strOptionsHeading;
	public string	m_strOption1Caption;
	public string	m_strOption1Description;
	public string	m_strOption2Caption;
	public string	m_strOption2Description;
	public string	m_strOption3Caption;
	public string	m_strHyperlink1Caption;
	public string	m_strHyperlink2Caption;
	public string	m_strExplanation;
	
	/// <summary>
	/// Only the two radio buttons map here; the third choice is the independent m_bOption3 flag.
	/// </summary>
	public enum SelectedOption
	{
		Option1,
		Option2,
	};

	public SelectedOption	m_eSelectedOption;
	public bool		m_bOption3;

	private System.ComponentModel.IContainer components;

	IPLabel label_Heading2;
	IPLabel label_Explanation;
	IPRadioButton radioButton_Option1;
	IPRadioButton radioButton_Option2;
	IPLabel label_Option1Description;
	IPLabel label_Option2Description;
	IPLabel label_OptionsHeading;
	IPLabel linkLabel_Link1;
	IPCheckBox checkBox_Option3;
	IPLabel linkLabel_Link2;
	System.Windows.Forms.Label label_Divider1;
	System.Windows.Forms.Label label_Divider2;

	public DlgWelcome3()
	{
		InitializeComponent();
		m_strHeading2 = "";
		m_strExplanation = "";
		m_strOptionsHeading = "";
		m_strOption1Caption = "";
		m_strOption2Caption = "";
		m_strOption1Description = "";
		m_strOption2Description = "";
		m_strOption3Caption = "";
		m_eSelectedOption = SelectedOption.Option1;
		m_bOption3 = false;
		m_strHyperlink1Caption = "";
		m_strHyperlink2Caption = "";
	}

	/// <summary>
	/// Must run after the caller sets the fields. It calls the base initialization first and always
	/// returns 0.
	/// </summary>
	public int InitDialogInstance()
	{
		int iResult = 0;

		// call the base dialog to perform its initialization tasks.
		InitTemplateDialogInstance();

		// initialize the dialog title and explanation.
		label_Heading2.Text = m_strHeading2;
		label_Explanation.Text = m_strExplanation;
		if (m_strExplanation.Length == 0)
		{
			label_Explanation.Visible = false;
		}

		label_OptionsHeading.Text = m_strOptionsHeading;

		// setup option 1
		if (m_strOption1Caption.Length > 0)
		{
			radioButton_Option1.Text = m_strOption1Caption;
		}

		// Both buttons are set explicitly so that the stored selection alone decides the initial
		// state.
		if (m_eSelectedOption == SelectedOption.Option1)
		{
			radioButton_Option1.Checked = true;
		}
		else
		{
			radioButton_Option1.Checked = false;
		}

		label_Option1Description.Text = m_strOption1Description;

		// setup option 2
		if (m_strOption2Caption.Length > 0)
		{
			radioButton_Option2.Text = m_strOption2Caption;
		}

		if (m_eSelectedOption == SelectedOption.Option2)
		{
			radioButton_Option2.Checked = true;
		}
		else
		{
			radioButton_Option2.Checked = false;
		}

		label_Option2Description.Text = m_strOption2Description;

		// setup hyperlink 1
		linkLabel_Link1.Text = m_strHyperlink1Caption;
		if (m_strHyperlink1Caption.Length == 0)
		{
			linkLabel_Link1.Visible = false;
		}

		// If the caption is empty, the check box is hidden and m_bOption3 keeps its preset value
		// untouched.
		if (m_strOption3Caption.Length == 0)
		{
			checkBox_Option3.Visible = false;
		}
		else
		{
			checkBox_Option3.Text = m_strOption3Caption;
			if (m_bOption3)
			{
				checkBox_Option3.Checked = true;
			}
			else
			{
				checkBox_Option3.Checked = false;
			}
		}

		// setup hyperlink 2
		linkLabel_Link2.Text = m_strHyperlink2Caption;
		if (m_strHyperlink2Caption.Length == 0)
		{
			linkLabel_Link2.Visible = false;
		}

		return iResult;
	}

	/// <summary>
	/// These run on Click, so setting Checked from code in InitDialogInstance does not change the
	/// stored selection.
	/// </summary>
	private void radioButton_Option1_Click(object sender, System.EventArgs e)
	{
		m_eSelectedOption = SelectedOption.Option1;
	}
	
	private void radioButton_Option2_Click(object sender, System.EventArgs e)
	{
		m_eSelectedOption = SelectedOption.Option2;
	}

	private void checkBox_Option3_Click(object sender, System.EventArgs e)
	{
		// For a check box, Click fires after Checked toggles, so this reads the new state.
		if (checkBox_Option3.Checked == true)
		{
			m_bOption3 = true;
		}
		else
		{
			m_bOption3 = false;
		}
	}

	protected override void Dispose( bool disposing )
	{
		if (disposing && (components != null)) 
		{
			components.Dispose();
		}
		base.Dispose( disposing );
	}

	/// <summary>
	/// Each SetChildIndex(…, 0) moves that control to the front, so the controls moved last end up
	/// topmost.
	/// </summary>
	private void InitializeComponent()
	{
		this.label_Heading2 = new IPLabel();
		this.label_Explanation = new IPLabel();
		this.radioButton_Option1 = new IPRadioButton();
		this.radioButton_Option2 = new IPRadioButton();
		this.label_Option1Description = new IPLabel();
		this.label_Option2Description = new IPLabel();
		this.label_OptionsHeading = new IPLabel();
		this.linkLabel_Link1 = new IPLabel();
		this.checkBox_Option3 = new IPCheckBox();
		this.linkLabel_Link2 = new IPLabel();
		this.label_Divider1 = new System.Windows.Forms.Label();
		this.label_Divider2 = new System.Windows.Forms.Label();
		this.SuspendLayout();
		// 
		// button_Back
		// 
		this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(175)), ((System.Byte)(184)), ((System.Byte)(188)));
		this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((System.Byte)(226)), ((System.Byte)(231)), ((System.Byte)(232)));
		this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((System.Byte)(226)), ((System.Byte)(231)), ((System.Byte)(232)));
		// 
		// button_Next
		// 
		this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)), ((System.Byte)(123)), ((System.Byte)(137)));
		this.button_Next.FlatAppearance.BorderSize = 0;
		this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(156)), ((System.Byte)(165)));
		this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((System.Byte)(33)), ((System.Byte)(156)), ((System.Byte)(165)));
		// 
		// TitleClose
		// 
		this.TitleClose.FlatAppearance.BorderSize = 0;
		// 
		// label_Heading2
		// 
		this.label_Heading2.AllowWebBrowserDrop = false;
		this.label_Heading2.CSSClass = "font12 colormain bold";
		this.label_Heading2.CSSDivClass = "";
		this.label_Heading2.Location = new System.Drawing.Point(225, 107);
		this.label_Heading2.Margin = new System.Windows.Forms.Padding(0);
		this.label_Heading2.Name = "label_Heading2";
		this.label_Heading2.ScriptErrorsSuppressed = true;
		this.label_Heading2.ScrollBarsEnabled = false;
		this.label_Heading2.Size = new System.Drawing.Size(513, 38);
		this.label_Heading2.TabIndex = 28;
		this.label_Heading2.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// label_Explanation
		// 
		this.label_Explanation.AllowWebBrowserDrop = false;
		this.label_Explanation.CSSClass = "font12 colormain";
		this.label_Explanation.CSSDivClass = "";
		this.label_Explanation.Location = new System.Drawing.Point(225, 150);
		this.label_Explanation.Margin = new System.Windows.Forms.Padding(0);
		this.label_Explanation.Name = "label_Explanation";
		this.label_Explanation.ScriptErrorsSuppressed = true;
		this.label_Explanation.ScrollBarsEnabled = false;
		this.label_Explanation.Size = new System.Drawing.Size(513, 40);
		this.label_Explanation.TabIndex = 29;
		this.label_Explanation.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// radioButton_Option1
		// 
		this.radioButton_Option1.BackColor = System.Drawing.Color.Transparent;
		this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
		this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)), ((System.Byte)(80)), ((System.Byte)(81)));
		this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
		this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
		this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
		this.radioButton_Option1.IPUseCustom = false;
		this.radioButton_Option1.Location = new System.Drawing.Point(225, 225);
		this.radioButton_Option1.Name = "radioButton_Option1";
		this.radioButton_Option1.Size = new System.Drawing.Size(513, 20);
		this.radioButton_Option1.TabIndex = 4;
		this.radioButton_Option1.TabStop = true;
		this.radioButton_Option1.Text = "Option 1";
		this.radioButton_Option1.UseVisualStyleBackColor = true;
		this.radioButton_Option1.Click += new System.EventHandler(this.radioButton_Option1_Click);
		// 
		// radioButton_Option2
		// 
		this.radioButton_Option2.BackColor = System.Drawing.Color.Transparent;
		this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
		this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)), ((System.Byte)(80)), ((System.Byte)(81)));
		this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
		this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
		this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
		this.radioButton_Option2.IPUseCustom = false;
		this.radioButton_Option2.Location = new System.Drawing.Point(225, 310);
		this.radioButton_Option2.Name = "radioButton_Option2";
		this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
		this.radioButton_Option2.TabIndex = 5;
		this.radioButton_Option2.TabStop = true;
		this.radioButton_Option2.Text = "Option 2";
		this.radioButton_Option2.UseVisualStyleBackColor = true;
		this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
		// 
		// label_Option1Description
		// 
		this.label_Option1Description.AllowWebBrowserDrop = false;
		this.label_Option1Description.CSSClass = "font12 colormain";
		this.label_Option1Description.CSSDivClass = "";
		this.label_Option1Description.Location = new System.Drawing.Point(240, 245);
		this.label_Option1Description.Margin = new System.Windows.Forms.Padding(0);
		this.label_Option1Description.Name = "label_Option1Description";
		this.label_Option1Description.ScriptErrorsSuppressed = true;
		this.label_Option1Description.ScrollBarsEnabled = false;
		this.label_Option1Description.Size = new System.Drawing.Size(498, 55);
		this.label_Option1Description.TabIndex = 32;
		this.label_Option1Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// label_Option2Description
		// 
		this.label_Option2Description.AllowWebBrowserDrop = false;
		this.label_Option2Description.CSSClass = "font12 colormain";
		this.label_Option2Description.CSSDivClass = "";
		this.label_Option2Description.Location = new System.Drawing.Point(240, 330);
		this.label_Option2Description.Margin = new System.Windows.Forms.Padding(0);
		this.label_Option2Description.Name = "label_Option2Description";
		this.label_Option2Description.ScriptErrorsSuppressed = true;
		this.label_Option2Description.ScrollBarsEnabled = false;
		this.label_Option2Description.Size = new System.Drawing.Size(498, 40);
		this.label_Option2Description.TabIndex = 33;
		this.label_Option2Description.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// label_OptionsHeading
		// 
		this.label_OptionsHeading.AllowWebBrowserDrop = false;
		this.label_OptionsHeading.CSSClass = "font14 colormain";
		this.label_OptionsHeading.CSSDivClass = "";
		this.label_OptionsHeading.Location = new System.Drawing.Point(225, 200);
		this.label_OptionsHeading.Margin = new System.Windows.Forms.Padding(0);
		this.label_OptionsHeading.Name = "label_OptionsHeading";
		this.label_OptionsHeading.ScriptErrorsSuppressed = true;
		this.label_OptionsHeading.ScrollBarsEnabled = false;
		this.label_OptionsHeading.Size = new System.Drawing.Size(513, 20);
		this.label_OptionsHeading.TabIndex = 34;
		this.label_OptionsHeading.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// linkLabel_Link1
		// 
		this.linkLabel_Link1.AllowWebBrowserDrop = false;
		this.linkLabel_Link1.CSSClass = "font12 colormain";
		this.linkLabel_Link1.CSSDivClass = "";
		this.linkLabel_Link1.Location = new System.Drawing.Point(225, 455);
		this.linkLabel_Link1.Margin = new System.Windows.Forms.Padding(0);
		this.linkLabel_Link1.Name = "linkLabel_Link1";
		this.linkLabel_Link1.ScriptErrorsSuppressed = true;
		this.linkLabel_Link1.ScrollBarsEnabled = false;
		this.linkLabel_Link1.Size = new System.Drawing.Size(513, 40);
		this.linkLabel_Link1.TabIndex = 6;
		this.linkLabel_Link1.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// checkBox_Option3
		// 
		this.checkBox_Option3.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((System.Byte)(0)));
		this.checkBox_Option3.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)), ((System.Byte)(80)), ((System.Byte)(81)));
		this.checkBox_Option3.IPUseCustom = false;
		this.checkBox_Option3.Location = new System.Drawing.Point(225, 388);
		this.checkBox_Option3.Name = "checkBox_Option3";
		this.checkBox_Option3.Size = new System.Drawing.Size(513, 32);
		this.checkBox_Option3.TabIndex = 7;
		this.checkBox_Option3.Text = "Option 3";
		this.checkBox_Option3.UseVisualStyleBackColor = true;
		this.checkBox_Option3.Click += new System.EventHandler(this.checkBox_Option3_Click);
		// 
		// linkLabel_Link2
		// 
		this.linkLabel_Link2.AllowWebBrowserDrop = false;
		this.linkLabel_Link2.CSSClass = "font12 colormain";
		this.linkLabel_Link2.CSSDivClass = "";
		this.linkLabel_Link2.Location = new System.Drawing.Point(240, 428);
		this.linkLabel_Link2.Margin = new System.Windows.Forms.Padding(0);
		this.linkLabel_Link2.Name = "linkLabel_Link2";
		this.linkLabel_Link2.ScriptErrorsSuppressed = true;
		this.linkLabel_Link2.ScrollBarsEnabled = false;
		this.linkLabel_Link2.Size = new System.Drawing.Size(498, 18);
		this.linkLabel_Link2.TabIndex = 8;
		this.linkLabel_Link2.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.top;
		// 
		// label_Divider1
		// 
		this.label_Divider1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
		this.label_Divider1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(217)), ((System.Byte)(219)), ((System.Byte)(219)));
		this.label_Divider1.Location = new System.Drawing.Point(225, 380);
		this.label_Divider1.Name = "label_Divider1";
		this.label_Divider1.Size = new System.Drawing.Size(513, 2);
		this.label_Divider1.TabIndex = 35;
		// 
		// label_Divider2
		// 
		this.label_Divider2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
		this.label_Divider2.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(217)), ((System.Byte)(219)), ((System.Byte)(219)));
		this.label_Divider2.Location = new System.Drawing.Point(225, 450);
		this.label_Divider2.Name = "label_Divider2";
		this.label_Divider2.Size = new System.Drawing.Size(513, 2);
		this.label_Divider2.TabIndex = 36;
		// 
		// DlgWelcome3
		// 
		this.ClientSize = new System.Drawing.Size(758, 560);
		this.Controls.Add(this.label_Divider2);
		this.Controls.Add(this.label_Divider1);
		this.Controls.Add(this.linkLabel_Link2);
		this.Controls.Add(this.checkBox_Option3);
		this.Controls.Add(this.linkLabel_Link1);
		this.Controls.Add(this.label_OptionsHeading);
		this.Controls.Add(this.label_Option2Description);
		this.Controls.Add(this.label_Option1Description);
		this.Controls.Add(this.radioButton_Option2);
		this.Controls.Add(this.radioButton_Option1);
		this.Controls.Add(this.label_Explanation);
		this.Controls.Add(this.label_Heading2);
		this.Name = "DlgWelcome3";
		this.Controls.SetChildIndex(this.button_Back, 0);
		this.Controls.SetChildIndex(this.button_Next, 0);
		this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
		this.Controls.SetChildIndex(this.label_Heading2, 0);
		this.Controls.SetChildIndex(this.label_Explanation, 0);
		this.Controls.SetChildIndex(this.radioButton_Option1, 0);
		this.Controls.SetChildIndex(this.radioButton_Option2, 0);
		this.Controls.SetChildIndex(this.label_Option1Description, 0);
		this.Controls.SetChildIndex(this.label_Option2Description, 0);
		this.Controls.SetChildIndex(this.label_OptionsHeading, 0);
		this.Controls.SetChildIndex(this.linkLabel_Link1, 0);
		this.Controls.SetChildIndex(this.checkBox_Option3, 0);
		this.Controls.SetChildIndex(this.linkLabel_Link2, 0);
		this.Controls.SetChildIndex(this.label_Divider1, 0);
		this.Controls.SetChildIndex(this.label_Divider2, 0);
		this.ResumeLayout(false);
		this.PerformLayout();
	}
}
}
