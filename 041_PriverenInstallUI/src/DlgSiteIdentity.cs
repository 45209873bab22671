using System;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
  /// <summary>
  /// Site identity page: an explanation, two headings, six captioned text fields and three
  /// checkboxes. Captions that are left empty hide their field or checkbox.
  /// </summary>
  public class DlgSiteIdentity : Dlg_Template
  {
	private System.ComponentModel.IContainer components = null;
	private IPLabel label_Explanation;
	private IPLabel label_Heading1;
	private IPLabel label_Heading2;
	private IPLabel[] label_TextboxCaptions;
	private IPTextBox[] textBox_Edits;
	private IPCheckBox[] checkBoxes;

	public string m_strExplanation;
	public string m_strHeading1;
	public string m_strHeading2;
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
	public string m_strCheckbox1Caption;
	public string m_strCheckbox2Caption;
	public string m_strCheckbox3Caption;
	public bool m_bCheckbox1;
	public bool m_bCheckbox2;
	public bool m_bCheckbox3;
	public string m_strEdit1;
	public string m_strEdit2;
	public string m_strEdit3;
	public string m_strEdit4;
	public string m_strEdit5;
	public string m_strEdit6;

	public DlgSiteIdentity()
	  : base()
	{
	  // This call is required by the Windows.Forms Designer.
	  InitializeComponent();

	  // Control customization
	  m_strExplanation = "";
	  m_strHeading1 = "";
	  m_strHeading2 = "";
	  m_strTextbox1Caption = m_strTextbox2Caption = m_strTextbox3Caption = "";
	  m_strTextbox4Caption = m_strTextbox5Caption = m_strTextbox6Caption = "";
	  m_strTextbox1MaxLength = m_strTextbox2MaxLength = m_strTextbox3MaxLength = "";
	  m_strTextbox4MaxLength = m_strTextbox5MaxLength = m_strTextbox6MaxLength = "";
	  m_strCheckbox1Caption = m_strCheckbox2Caption = m_strCheckbox3Caption = "";
	  m_bCheckbox1 = m_bCheckbox2 = m_bCheckbox3 = false;
	  m_strEdit1 = m_strEdit2 = m_strEdit3 = m_strEdit4 = m_strEdit5 = m_strEdit6 = "";
	}

	public int InitDialogInstance()
	{
	  int retval = 0;

	  this.InitTemplateDialogInstance();

	  // Control customization
	  this.label_Explanation.Text = m_strExplanation;
	  this.label_Heading1.Text = m_strHeading1;
	  this.label_Heading2.Text = m_strHeading2;

	  string[] captions = { m_strTextbox1Caption, m_strTextbox2Caption, m_strTextbox3Caption, m_strTextbox4Caption, m_strTextbox5Caption, m_strTextbox6Caption };
	  string[] maxLengths = { m_strTextbox1MaxLength, m_strTextbox2MaxLength, m_strTextbox3MaxLength, m_strTextbox4MaxLength, m_strTextbox5MaxLength, m_strTextbox6MaxLength };
	  string[] edits = { m_strEdit1, m_strEdit2, m_strEdit3, m_strEdit4, m_strEdit5, m_strEdit6 };
	  for (int i = 0; i < 6; i++)
	  {
		this.label_TextboxCaptions[i].Text = captions[i];
		this.label_TextboxCaptions[i].Visible = !string.IsNullOrEmpty(captions[i]);
		this.textBox_Edits[i].Visible = !string.IsNullOrEmpty(captions[i]);
		if (!string.IsNullOrEmpty(maxLengths[i]))
		{
		  try
		  {
			int maxLength = Convert.ToInt32(maxLengths[i]);
			if (maxLength > 0)
			{
			  this.textBox_Edits[i].MaxLength = maxLength;
			}
		  }
		  catch
		  {
		  }
		}
		this.textBox_Edits[i].Text = edits[i];
	  }

	  string[] checkCaptions = { m_strCheckbox1Caption, m_strCheckbox2Caption, m_strCheckbox3Caption };
	  bool[] checks = { m_bCheckbox1, m_bCheckbox2, m_bCheckbox3 };
	  for (int i = 0; i < 3; i++)
	  {
		this.checkBoxes[i].Text = checkCaptions[i];
		this.checkBoxes[i].Visible = !string.IsNullOrEmpty(checkCaptions[i]);
		this.checkBoxes[i].Checked = checks[i];
	  }
	  return retval;
	}

	private void DlgSiteIdentity_Shown(object sender, EventArgs e)
	{
	  foreach (IPTextBox edit in this.textBox_Edits)
	  {
		if (edit.Visible && edit.Text.Length == 0)
		{
		  edit.Focus();
		  break;
		}
	  }
	}

	private void DlgSiteIdentity_FormClosing(object sender, FormClosingEventArgs e)
	{
	  m_strEdit1 = this.textBox_Edits[0].Text;
	  m_strEdit2 = this.textBox_Edits[1].Text;
	  m_strEdit3 = this.textBox_Edits[2].Text;
	  m_strEdit4 = this.textBox_Edits[3].Text;
	  m_strEdit5 = this.textBox_Edits[4].Text;
	  m_strEdit6 = this.textBox_Edits[5].Text;
	  m_bCheckbox1 = this.checkBoxes[0].Checked;
	  m_bCheckbox2 = this.checkBoxes[1].Checked;
	  m_bCheckbox3 = this.checkBoxes[2].Checked;
	}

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

	private void InitializeComponent()
	{
	  this.SuspendLayout();
	  this.label_Explanation = new IPLabel();
	  this.label_Explanation.CSSClass = "font12 colormain";
	  this.label_Explanation.Location = new Point(225, 113);
	  this.label_Explanation.Name = "label_Explanation";
	  this.label_Explanation.Size = new Size(521, 40);
	  this.Controls.Add(this.label_Explanation);

	  this.label_Heading1 = new IPLabel();
	  this.label_Heading1.CSSClass = "font12 colormain";
	  this.label_Heading1.Location = new Point(225, 155);
	  this.label_Heading1.Name = "label_Heading1";
	  this.label_Heading1.Size = new Size(521, 20);
	  this.Controls.Add(this.label_Heading1);

	  this.label_Heading2 = new IPLabel();
	  this.label_Heading2.CSSClass = "font12 colormain";
	  this.label_Heading2.Location = new Point(225, 311);
	  this.label_Heading2.Name = "label_Heading2";
	  this.label_Heading2.Size = new Size(521, 20);
	  this.Controls.Add(this.label_Heading2);

	  // Three fields under each heading, then the checkboxes.
	  this.label_TextboxCaptions = new IPLabel[6];
	  this.textBox_Edits = new IPTextBox[6];
	  for (int i = 0; i < 6; i++)
	  {
		int top = (i < 3 ? 180 : 336) + (i % 3) * 42;
		this.label_TextboxCaptions[i] = new IPLabel();
		this.label_TextboxCaptions[i].CSSClass = "font12 colormain";
		this.label_TextboxCaptions[i].Location = new Point(225, top + 4);
		this.label_TextboxCaptions[i].Name = "label_Textbox" + (i + 1) + "Caption";
		this.label_TextboxCaptions[i].Size = new Size(200, 20);
		this.Controls.Add(this.label_TextboxCaptions[i]);

		this.textBox_Edits[i] = new IPTextBox();
		this.textBox_Edits[i].Location = new Point(430, top);
		this.textBox_Edits[i].Name = "textBox_Edit" + (i + 1);
		this.textBox_Edits[i].Size = new Size(316, 28);
		this.textBox_Edits[i].TabIndex = i + 1;
		this.Controls.Add(this.textBox_Edits[i]);
	  }

	  this.checkBoxes = new IPCheckBox[3];
	  for (int i = 0; i < 3; i++)
	  {
		this.checkBoxes[i] = new IPCheckBox();
		this.checkBoxes[i].IPUseCustom = false;
		this.checkBoxes[i].Location = new Point(228 + i * 175, 466);
		this.checkBoxes[i].Name = "ipCheckBox" + (i + 1);
		this.checkBoxes[i].Size = new Size(170, 32);
		this.checkBoxes[i].TabIndex = 7 + i;
		this.checkBoxes[i].UseVisualStyleBackColor = true;
		this.Controls.Add(this.checkBoxes[i]);
	  }

	  this.Name = "DlgSiteIdentity";
	  this.FormClosing += new FormClosingEventHandler(this.DlgSiteIdentity_FormClosing);
	  this.Shown += new EventHandler(this.DlgSiteIdentity_Shown);
	  this.ResumeLayout(false);
	}
  }
}
