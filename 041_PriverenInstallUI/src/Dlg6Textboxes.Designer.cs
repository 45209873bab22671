using System;
using Priveren.InstallUI;

namespace Priveren.InstallUI
{
  public class Dlg6Textboxes : Dlg_Template
  {
	private System.ComponentModel.IContainer components = null;
	private Priveren.InstallUI.IPLabel label_Explanation;
	private Priveren.InstallUI.IPLabel label_Textbox1Caption;
	private Priveren.InstallUI.IPLabel label_Textbox2Caption;
	private Priveren.InstallUI.IPLabel label_Textbox3Caption;
	private IPTextBox textBox_Edit1;
	private IPTextBox textBox_Edit3;
	private IPTextBox textBox_Edit5;
	private IPTextBox textBox_Edit2;
	private IPTextBox textBox_Edit4;
	private IPTextBox textBox_Edit6;

	public string m_strExplanation;
	public string m_strTextbox1Caption;
	public string m_strTextbox2Caption;
	public string m_strTextbox3Caption;
	public string m_strTextbox4Caption;
	public string m_strTextbox5Caption;
	public string m_strTextbox6Caption;
	public string m_strTextbox1MaxLength;
	public string m_strTextbox2MaxLength;
	public string m_strTextbox3MaxLength;
	public string m_strTextbox4MaxLength;
	public string m_strTextbox5MaxLength;
	public string m_strTextbox6MaxLength;
	public string m_strFooter;
	// This is to hide the Edit boxes
	//--------------------------------------------
	public bool m_bHideEdit1;
	public bool m_bHideEdit2;
	public bool m_bHideEdit3;
	public bool m_bHideEdit4;
	public bool m_bHideEdit5;
	public bool m_bHideEdit6;
	// This is to disable the boxes
	public bool m_bDisableEdit1;
	public bool m_bDisableEdit2;
	public bool m_bDisableEdit3;
	public bool m_bDisableEdit4;
	public bool m_bDisableEdit5;
	public bool m_bDisableEdit6;
	//--------------------------------------------
	public string m_strEdit1;
	public string m_strEdit2;
	public string m_strEdit3;
	public string m_strEdit4;
	public string m_strEdit5;
	public string m_strEdit6;

	private void textBox_Edit6_TextChanged(object sender, EventArgs e)
	{

	}

	private void textBox_Edit1_TextChanged(object sender, EventArgs e)
	{

	}
	private IPLabel text_Tips1;

	public Dlg6Textboxes()
	  : base()
	{
	  // This call is required by the Windows.Forms Designer.
	  InitializeComponent();

	  // Control customization
	  m_strExplanation = "";
	  m_strFooter = "";
	  m_strTextbox1Caption = "";
	  m_strTextbox2Caption = "";
	  m_strTextbox3Caption = "";
	  m_strTextbox4Caption = "";
	  m_strTextbox5Caption = "";
	  m_strTextbox6Caption = "";
	  m_strTextbox1MaxLength = "";
	  m_strTextbox2MaxLength = "";
	  m_strTextbox3MaxLength = "";
	  m_strTextbox4MaxLength = "";
	  m_strTextbox5MaxLength = "";
	  m_strTextbox6MaxLength = "";
	  m_bHideEdit1 = false;
	  m_bHideEdit2 = false;
	  m_bHideEdit3 = false;
	  m_bHideEdit4 = false;
	  m_bHideEdit5 = false;
	  m_bHideEdit6 = false;
	  m_bDisableEdit1 = false;
	  m_bDisableEdit2 = false;
	  m_bDisableEdit3 = false;
	  m_bDisableEdit4 = false;
	  m_bDisableEdit5 = false;
	  m_bDisableEdit6 = false;
	  m_strEdit1 = "";
	  m_strEdit2 = "";
	  m_strEdit3 = "";
	  m_strEdit4 = "";
	  m_strEdit5 = "";
	  m_strEdit6 = "";
	}

	public int InitDialogInstance()
	{
	  int retval = 0;

	  this.InitTemplateDialogInstance();

	  // Control customization
	  this.label_Explanation.Text = m_strExplanation;
	  this.text_Tips1.Text = m_strFooter;
	  this.label_Textbox1Caption.Text = m_strTextbox1Caption;
	  this.label_Textbox2Caption.Text = m_strTextbox2Caption;
	  this.label_Textbox3Caption.Text = m_strTextbox3Caption;
	  if (this.m_bHideEdit1) this.textBox_Edit1.Visible = false;
	  if (this.m_bHideEdit2) this.textBox_Edit2.Visible = false;
	  if (this.m_bHideEdit3) this.textBox_Edit3.Visible = false;
	  if (this.m_bHideEdit4) this.textBox_Edit4.Visible = false;
	  if (this.m_bHideEdit5) this.textBox_Edit5.Visible = false;
	  if (this.m_bHideEdit6) this.textBox_Edit6.Visible = false;

	  if (this.m_bDisableEdit1) this.textBox_Edit1.Enabled = false;
	  if (this.m_bDisableEdit2) this.textBox_Edit2.Enabled = false;
	  if (this.m_bDisableEdit3) this.textBox_Edit3.Enabled = false;
	  if (this.m_bDisableEdit4) this.textBox_Edit4.Enabled = false;
	  if (this.m_bDisableEdit5) this.textBox_Edit5.Enabled = false;
	  if (this.m_bDisableEdit6) this.textBox_Edit6.Enabled = false;

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox1MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox1MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit1.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox2MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox2MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit2.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox3MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox3MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit3.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox4MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox4MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit4.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox5MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox5MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit5.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  // -------------------------------------------------
	  if (!string.IsNullOrEmpty(this.m_strTextbox6MaxLength))
	  {
		try
		{
		  int maxLength = Convert.ToInt32(this.m_strTextbox6MaxLength);
		  if (maxLength > 0)
		  {
			this.textBox_Edit6.MaxLength = maxLength;
		  }
		}
		catch
		{
		}
	  }

	  textBox_Edit1.Text = m_strEdit1;
	  textBox_Edit2.Text = m_strEdit2;
	  textBox_Edit3.Text = m_strEdit3;
	  textBox_Edit4.Text = m_strEdit4;
	  textBox_Edit5.Text = m_strEdit5;
	  textBox_Edit6.Text = m_strEdit6;
	  return retval;
	}

	private void Dlg3Textboxes_Shown(object sender, EventArgs e)
	{
	  if (this.textBox_Edit5.Text.Length == 0)
	  {
		this.textBox_Edit5.Focus();
	  }
	  if (this.textBox_Edit3.Text.Length == 0)
	  {
		this.textBox_Edit3.Focus();
	  }
	  if (this.textBox_Edit1.Text.Length == 0)
	  {
		this.textBox_Edit1.Focus();
	  }
	}

	private void Dlg3Textboxes_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
	{
	  m_strEdit1 = this.textBox_Edit1.Text;
	  m_strEdit2 = this.textBox_Edit2.Text;
	  m_strEdit3 = this.textBox_Edit3.Text;
	  m_strEdit4 = this.textBox_Edit4.Text;
	  m_strEdit5 = this.textBox_Edit5.Text;
	  m_strEdit6 = this.textBox_Edit6.Text;
	}

	#region Component Designer generated code
	/// <summary> 
	/// Clean up any resources being used.
	/// </summary>
	protected override void Dispose(bool disposing)
	{
	  if (disposing)
	  {
		if (components != null)
		{
		  components.Dispose();
		}
	  }
	  base.Dispose(disposing);
	}

	/// <summary> 
	/// Required method for Designer support - do not modify 
	/// the contents of this method with the code editor.
	/// </summary>
	private void InitializeComponent()
	{
	  this.label_Explanation = new IPLabel();
	  this.label_Textbox1Caption = new IPLabel();
	  this.label_Textbox2Caption = new IPLabel();
	  this.label_Textbox3Caption = new IPLabel();
	  this.textBox_Edit1 = new IPTextBox();
	  this.textBox_Edit3 = new IPTextBox();
	  this.textBox_Edit5 = new IPTextBox();
	  this.textBox_Edit2 = new IPTextBox();
	  this.textBox_Edit4 = new IPTextBox();
	  this.textBox_Edit6 = new IPTextBox();
	  this.text_Tips1 = new IPLabel();
	  this.SuspendLayout();


	  // 
	  // linkLabel_Cancel  
	  // 
	  this.linkLabel_Cancel.TabIndex = 7;
	  // 
	  // button_Back
	  // 
	  this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
	  this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
	  this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
	  this.button_Back.TabIndex = 8;
	  // 
	  // button_Next
	  // 
	  this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
	  this.button_Next.FlatAppearance.BorderSize = 0;
	  this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
	  this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
	  this.button_Next.TabIndex = 0;

	  // 
	  // label_Explanation
	  // 
	  this.label_Explanation.CSSClass = "font12 colormain";
	  this.label_Explanation.Location = new System.Drawing.Point(225, 113);
	  this.label_Explanation.Name = "label_Explanation";
	  this.label_Explanation.Size = new System.Drawing.Size(521, 48);
	  this.label_Explanation.TabIndex = 28;
	  this.label_Explanation.Text = "Explanation";
	  // 
	  // label_Textbox1Caption
	  // 
	  this.label_Textbox1Caption.CSSClass = "font12 colormain";
	  this.label_Textbox1Caption.Location = new System.Drawing.Point(225, 170);
	  this.label_Textbox1Caption.Name = "label_Textbox1Caption";
	  this.label_Textbox1Caption.Size = new System.Drawing.Size(513, 40);
	  this.label_Textbox1Caption.TabIndex = 29;
	  this.label_Textbox1Caption.Text = "Textbox 1 caption";
	  this.label_Textbox1Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
	  // 
	  // label_Textbox2Caption
	  // 
	  this.label_Textbox2Caption.CSSClass = "font12 colormain";
	  this.label_Textbox2Caption.Location = new System.Drawing.Point(222, 253);
	  this.label_Textbox2Caption.Name = "label_Textbox2Caption";
	  this.label_Textbox2Caption.Size = new System.Drawing.Size(513, 40);
	  this.label_Textbox2Caption.TabIndex = 30;
	  this.label_Textbox2Caption.Text = "Textbox 2 caption";
	  this.label_Textbox2Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
	  // 
	  // label_Textbox3Caption
	  // 
	  this.label_Textbox3Caption.CSSClass = "font12 colormain";
	  this.label_Textbox3Caption.Location = new System.Drawing.Point(225, 327);
	  this.label_Textbox3Caption.Name = "label_Textbox3Caption";
	  this.label_Textbox3Caption.Size = new System.Drawing.Size(513, 40);
	  this.label_Textbox3Caption.TabIndex = 31;
	  this.label_Textbox3Caption.Text = "Textbox 3 caption";
	  this.label_Textbox3Caption.VerticalTextAlign = IPLabel.TextAlign.bottom;
	  // 
	  // textBox_Edit1
	  // 
	  this.textBox_Edit1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit1.IPUseCustom = false;
	  this.textBox_Edit1.Location = new System.Drawing.Point(225, 214);
	  this.textBox_Edit1.Name = "textBox_Edit1";
	  this.textBox_Edit1.Size = new System.Drawing.Size(252, 21);
	  this.textBox_Edit1.TabIndex = 1;
	  this.textBox_Edit1.TextChanged += new System.EventHandler(this.textBox_Edit1_TextChanged);
	  // 
	  // textBox_Edit3
	  // 
	  this.textBox_Edit3.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit3.IPUseCustom = false;
	  this.textBox_Edit3.Location = new System.Drawing.Point(225, 296);
	  this.textBox_Edit3.Name = "textBox_Edit3";
	  this.textBox_Edit3.Size = new System.Drawing.Size(252, 21);
	  this.textBox_Edit3.TabIndex = 3;
	  // 
	  // textBox_Edit5
	  // 
	  this.textBox_Edit5.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit5.IPUseCustom = false;
	  this.textBox_Edit5.Location = new System.Drawing.Point(225, 370);
	  this.textBox_Edit5.Name = "textBox_Edit5";
	  this.textBox_Edit5.Size = new System.Drawing.Size(252, 21);
	  this.textBox_Edit5.TabIndex = 5;
	  // 
	  // textBox_Edit2
	  // 
	  this.textBox_Edit2.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit2.IPUseCustom = false;
	  this.textBox_Edit2.Location = new System.Drawing.Point(483, 214);
	  this.textBox_Edit2.Name = "textBox_Edit2";
	  this.textBox_Edit2.Size = new System.Drawing.Size(255, 21);
	  this.textBox_Edit2.TabIndex = 2;
	  // 
	  // textBox_Edit4
	  // 
	  this.textBox_Edit4.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit4.IPUseCustom = false;
	  this.textBox_Edit4.Location = new System.Drawing.Point(483, 296);
	  this.textBox_Edit4.Name = "textBox_Edit4";
	  this.textBox_Edit4.Size = new System.Drawing.Size(255, 21);
	  this.textBox_Edit4.TabIndex = 4;
	  // 
	  // textBox_Edit6
	  // 
	  this.textBox_Edit6.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
	  this.textBox_Edit6.IPUseCustom = false;
	  this.textBox_Edit6.Location = new System.Drawing.Point(483, 370);
	  this.textBox_Edit6.Name = "textBox_Edit6";
	  this.textBox_Edit6.Size = new System.Drawing.Size(255, 21);
	  this.textBox_Edit6.TabIndex = 6;
	  this.textBox_Edit6.TextChanged += new System.EventHandler(this.textBox_Edit6_TextChanged);
	  // 
	  // text_Tips1
	  // 
	  this.text_Tips1.CSSClass = "font12 colormain";
	  this.text_Tips1.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
	  this.text_Tips1.Location = new System.Drawing.Point(222, 410);
	  this.text_Tips1.Name = "text_Tips1";
	  this.text_Tips1.Size = new System.Drawing.Size(516, 75);
	  this.text_Tips1.TabIndex = 35;
	  this.text_Tips1.TabStop = true;
	  this.text_Tips1.Text = "linkLabel1 Tips";
	  this.text_Tips1.VerticalTextAlign = IPLabel.TextAlign.center;
	  // 
	  // Dlg6Textboxes
	  // 
	  this.ClientSize = new System.Drawing.Size(758, 560);
	  this.Controls.Add(this.text_Tips1);
	  this.Controls.Add(this.textBox_Edit6);
	  this.Controls.Add(this.textBox_Edit4);
	  this.Controls.Add(this.textBox_Edit2);
	  this.Controls.Add(this.textBox_Edit5);
	  this.Controls.Add(this.textBox_Edit3);
	  this.Controls.Add(this.textBox_Edit1);
	  this.Controls.Add(this.label_Textbox3Caption);
	  this.Controls.Add(this.label_Textbox2Caption);
	  this.Controls.Add(this.label_Textbox1Caption);
	  this.Controls.Add(this.label_Explanation);
	  this.Name = "Dlg6Textboxes";
	  this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg3Textboxes_FormClosing);
	  this.Shown += new System.EventHandler(this.Dlg3Textboxes_Shown);
	  this.Controls.SetChildIndex(this.button_Back, 0);
	  this.Controls.SetChildIndex(this.button_Next, 0);
	  this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
	  this.Controls.SetChildIndex(this.label_Explanation, 0);
	  this.Controls.SetChildIndex(this.label_Textbox1Caption, 0);
	  this.Controls.SetChildIndex(this.label_Textbox2Caption, 0);
	  this.Controls.SetChildIndex(this.label_Textbox3Caption, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit1, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit3, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit5, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit2, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit4, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit6, 0);
	  this.Controls.SetChildIndex(this.text_Tips1, 0);
	  this.ResumeLayout(false);
	  this.PerformLayout();

	}
	#endregion
  }
}
