/*
 * A two-option choice dialog. It shows an explanation, a first radio option, a second radio option
 * with a combo box, and a text box. The combo box items come from a delimited string. The caller
 * fills the public m_ fields, then calls InitDialogInstance to check them and copy them into the
 * controls. Radio clicks keep m_eSelectedOption in step with which controls are enabled. On
 * closing, the chosen item ID and the text are written back to m_strOption2SelectedItem and
 * m_strEdit1 for the caller to read.
 */
using System;
using Priveren.InstallUI;

namespace Priveren.InstallUI
{
  public class Dlg2Radio1Combo1Textbox : Dlg_Template
  {
	private System.ComponentModel.IContainer components = null;

	// Template members for this specific dialog
	public enum SelectedOption : int
	{
		Option1 = 0,
		Option2 = 1
	}

	public string m_strExplanation;
	public string m_strOptionsHeading;
	public string m_strOption1Caption;
	public string m_strOption2Caption;
	public string m_strEdit1Caption;
	public string m_strEdit1;
	public string m_strOption2Items;  
	public string m_strOption2SelectedItem;
	public SelectedOption m_eSelectedOption;
	/// <summary>
	/// Example: "a=A|b=B" splits on '|' into "a=A" and "b=B", and each piece is passed to
	/// CListBoxItem together with '='.
	/// </summary>
	public char cComboBoxItemsSeparator = '|';
	public char cComboBoxItemDetailsSeparator = '=';
	/// <summary>
	/// Filled by InitComboBoxItemLists and bound as the combo's DataSource; entries are only
	/// appended, and nothing in this class clears the list.
	/// </summary>
	private System.Collections.Generic.List<CListBoxItem> listOption2Items;

	private Priveren.InstallUI.IPLabel linkLabel_Explanation;
	private Priveren.InstallUI.IPLabel label_OptionsHeading;
	private Priveren.InstallUI.IPRadioButton radioButton_Option1;
	private Priveren.InstallUI.IPRadioButton radioButton_Option2;
	private System.Windows.Forms.ComboBox comboBox_Option2;
	private Priveren.InstallUI.IPLabel label_Edit1;
	private Priveren.InstallUI.IPTextBox textBox_Edit1;

	public Dlg2Radio1Combo1Textbox() : base()
	{
	  InitializeComponent();

	  // Control customization
	  this.m_strExplanation = "";
	  this.m_strOptionsHeading = "";
	  this.radioButton_Option1.Visible = true;
	  this.radioButton_Option1.Enabled = true;
	  this.m_strOption1Caption = "";
	  this.radioButton_Option2.Visible = true;
	  this.radioButton_Option2.Enabled = true;
	  this.m_strOption2Caption = "";
	  this.m_strOption2Items = "";
	  this.m_strOption2SelectedItem = "";
	  this.m_strEdit1Caption = "";
	  this.m_strEdit1 = "";
	  this.listOption2Items = new System.Collections.Generic.List<CListBoxItem>();
	  // Binding by member name lets the combo show each item's display text while SelectedItem
	  // still yields the CListBoxItem whose ID is saved on closing.
	  this.comboBox_Option2.ValueMember = CListBoxItem.GetIDMember();
	  this.comboBox_Option2.DisplayMember = CListBoxItem.GetDisplayMember();
	  this.m_eSelectedOption = SelectedOption.Option1;
	}

	/// <summary>
	/// Empty pieces are dropped, so "a||b|" yields two items. An exception from any item stops the
	/// loop, and the items added before it are kept.
	/// </summary>
	private void InitComboBoxItemLists()
	{
	  if (!string.IsNullOrEmpty(this.m_strOption2Items))
	  {
		try
		{
		  string[] strArrayOption2 = m_strOption2Items.Split(new[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
		  foreach (string s in strArrayOption2)
		  {
			this.listOption2Items.Add(new CListBoxItem(s, this.cComboBoxItemDetailsSeparator));
		  }
		}
		catch
		{
		}
	  }
	}

	/// <summary>
	/// The loop does not break, so with duplicate IDs the last match wins. With no match, the first
	/// item is returned; a null or empty list gives null.
	/// </summary>
	private CListBoxItem FindItemByID(System.Collections.Generic.List<CListBoxItem> listItems, string strID)
	{
	  if (listItems == null)
	  {
		return null;
	  }
	  if (listItems.Count == 0)
	  {
		return null;
	  }
	  CListBoxItem item = null;
	  foreach (CListBoxItem it in listItems)
	  {
		if (it.ID == strID)
		{
		  item = it;
		}
	  }

	  if (item == null)
	  {
		item = listItems[0];
	  }

	  return item;
	}

	/// <summary>
	/// Returns 0 on success, 1 when both captions are empty, and 2 when there is no first caption
	/// and no combo items. Errors are appended to m_strErrorMsg, and on failure it returns before
	/// any control is filled.
	/// </summary>
	public int InitDialogInstance()
	{
	  int retval = 0;

	  InitComboBoxItemLists();

	  if (this.m_strOption1Caption.Length == 0 && this.m_strOption2Caption.Length == 0)
	  {
		m_strErrorMsg += "Error: at least one radio button caption must be provided.";
		return 1;
	  }

	  // This depends on the list already being parsed, so it must follow InitComboBoxItemLists.
	  if (this.m_strOption1Caption.Length == 0 && this.listOption2Items.Count == 0)
	  {
		m_strErrorMsg += "Error: not enough data to enable at least one option.";
		return 2;
	  }

	  this.InitTemplateDialogInstance();

	  // Control customization
	  this.linkLabel_Explanation.Text = m_strExplanation;
	  if (this.m_strExplanation.Length == 0)
	  {
		this.linkLabel_Explanation.Visible = false;
	  }
	  this.label_OptionsHeading.Text = m_strOptionsHeading;
	  this.radioButton_Option1.Text = m_strOption1Caption;
	  if (this.m_strOption2Caption.Length > 0)
	  {
		this.radioButton_Option2.Text = m_strOption2Caption;
	  }
	  else
	  {
		this.radioButton_Option2.Visible = false;
		this.radioButton_Option2.Enabled = false;
		this.comboBox_Option2.Visible = false;
		this.comboBox_Option2.Enabled = false;
	  }

	  // Without items the second option has nothing to pick, so it is disabled below.
	  if (this.listOption2Items.Count > 0)
	  {
		this.comboBox_Option2.DataSource = this.listOption2Items;
		if (string.IsNullOrEmpty(this.m_strOption2SelectedItem))
		{
		  this.comboBox_Option2.SelectedItem = this.listOption2Items[0];
		}
		else
		{
		  this.comboBox_Option2.SelectedItem = this.FindItemByID(this.listOption2Items, this.m_strOption2SelectedItem);
		}
	  }
	  else
	  {
		this.radioButton_Option2.Enabled = false;
		this.comboBox_Option2.Enabled = false;
		// A preselected second option falls back to the first when that one is enabled; otherwise
		// the second option's controls are re-enabled so that something stays selectable.
		if (this.m_eSelectedOption == SelectedOption.Option2)
		{
		  if (this.radioButton_Option1.Enabled)
		  {
			this.m_eSelectedOption = SelectedOption.Option1;
		  }
		  else
		  {
			// we must enable both options or the user won't be able to pick anything.
			this.radioButton_Option2.Enabled = true;
			this.comboBox_Option2.Enabled = true;
		  }
		}
	  }

	  // Selected options
	  if (this.m_eSelectedOption == SelectedOption.Option1 && this.radioButton_Option1.Enabled)
	  {
		this.radioButton_Option1.Checked = true;
		this.radioButton_Option2.Checked = false;
		this.comboBox_Option2.Enabled = false;
	  }
	  else
	  {
		this.radioButton_Option1.Checked = false;
		this.radioButton_Option2.Checked = true;
		this.comboBox_Option2.Enabled = true;
	  }

	  this.label_Edit1.Text = this.m_strEdit1Caption;
	  this.textBox_Edit1.Text = this.m_strEdit1;
	  // The text box is editable only while the second option is chosen, matching the click
	  // handlers.
	  if (this.m_eSelectedOption == SelectedOption.Option1)
	  {
		this.textBox_Edit1.Enabled = false;
	  }

	  return retval;
	}

	/// <summary>
	/// The combo's ID is stored only for the second option, and a failed cast or no selection
	/// stores "". With the first option, m_strOption2SelectedItem keeps its earlier value, while
	/// the text is copied in every case.
	/// </summary>
	private void DlgCertificate_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
	{
	  if (this.m_eSelectedOption == SelectedOption.Option2)
	  {
		CListBoxItem item = null;
		try
		{
		  item = (CListBoxItem)this.comboBox_Option2.SelectedItem;
		}
		catch
		{
		  item = null;
		}

		if (item == null)
		{
		  this.m_strOption2SelectedItem = "";
		}
		else
		{
		  this.m_strOption2SelectedItem = item.ID;
		}
	  }

	  m_strEdit1 = this.textBox_Edit1.Text;
	}

	/// <summary>
	/// Each click handler updates the stored choice and the enabled state together, so closing
	/// reads a consistent selection.
	/// </summary>
	private void radioButton_Option1_Click(object sender, EventArgs e)
	{
	  this.m_eSelectedOption = SelectedOption.Option1;
	  this.comboBox_Option2.Enabled = false;
	  this.textBox_Edit1.Enabled = false;
	}

	private void radioButton_Option2_Click(object sender, EventArgs e)
	{
	  this.m_eSelectedOption = SelectedOption.Option2;
	  this.comboBox_Option2.Enabled = true;
	  this.textBox_Edit1.Enabled = true;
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
	  this.linkLabel_Explanation = new Priveren.InstallUI.IPLabel();
	  this.label_OptionsHeading = new Priveren.InstallUI.IPLabel();
	  this.radioButton_Option1 = new Priveren.InstallUI.IPRadioButton();
	  this.radioButton_Option2 = new Priveren.InstallUI.IPRadioButton();
	  this.comboBox_Option2 = new System.Windows.Forms.ComboBox();
	  this.label_Edit1 = new Priveren.InstallUI.IPLabel();
	  this.textBox_Edit1 = new Priveren.InstallUI.IPTextBox();
	  this.SuspendLayout();
	  //
	  // button_Back
	  //
	  this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(175)),((System.Byte)(184)),((System.Byte)(188)));
	  this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((System.Byte)(226)),((System.Byte)(231)),((System.Byte)(232)));
	  this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((System.Byte)(226)),((System.Byte)(231)),((System.Byte)(232)));
	  //
	  // button_Next
	  //
	  this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((System.Byte)(0)),((System.Byte)(123)),((System.Byte)(137)));
	  this.button_Next.FlatAppearance.BorderSize = 0;
	  this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((System.Byte)(33)),((System.Byte)(156)),((System.Byte)(165)));
	  this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((System.Byte)(33)),((System.Byte)(156)),((System.Byte)(165)));
	  //
	  // linkLabel_Explanation
	  //
	  this.linkLabel_Explanation.CSSClass = "font12 colormain";
	  this.linkLabel_Explanation.Location = new System.Drawing.Point(225, 113);
	  this.linkLabel_Explanation.Name = "linkLabel_Explanation";
	  this.linkLabel_Explanation.Size = new System.Drawing.Size(513, 54);
	  this.linkLabel_Explanation.TabIndex = 28;
	  this.linkLabel_Explanation.TabStop = true;
	  this.linkLabel_Explanation.Text = "Explanation";
	  //
	  // label_OptionsHeading
	  //
	  this.label_OptionsHeading.CSSClass = "font12 colormain";
	  this.label_OptionsHeading.Location = new System.Drawing.Point(225, 175);
	  this.label_OptionsHeading.Name = "label_OptionsHeading";
	  this.label_OptionsHeading.Size = new System.Drawing.Size(513, 60);
	  this.label_OptionsHeading.TabIndex = 29;
	  this.label_OptionsHeading.Text = "Options heading";
	  //
	  // radioButton_Option1
	  //
	  this.radioButton_Option1.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
	  this.radioButton_Option1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)),((System.Byte)(80)),((System.Byte)(81)));
	  this.radioButton_Option1.IPBorderColor = System.Drawing.Color.Empty;
	  this.radioButton_Option1.IPOffColor = System.Drawing.Color.Empty;
	  this.radioButton_Option1.IPOnColor = System.Drawing.Color.Empty;
	  this.radioButton_Option1.IPUseCustom = false;
	  this.radioButton_Option1.Location = new System.Drawing.Point(225, 245);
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
	  this.radioButton_Option2.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel);
	  this.radioButton_Option2.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)),((System.Byte)(80)),((System.Byte)(81)));
	  this.radioButton_Option2.IPBorderColor = System.Drawing.Color.Empty;
	  this.radioButton_Option2.IPOffColor = System.Drawing.Color.Empty;
	  this.radioButton_Option2.IPOnColor = System.Drawing.Color.Empty;
	  this.radioButton_Option2.IPUseCustom = false;
	  this.radioButton_Option2.Location = new System.Drawing.Point(225, 275);
	  this.radioButton_Option2.Name = "radioButton_Option2";
	  this.radioButton_Option2.Size = new System.Drawing.Size(513, 20);
	  this.radioButton_Option2.TabIndex = 6;
	  this.radioButton_Option2.TabStop = true;
	  this.radioButton_Option2.Text = "Option 2";
	  this.radioButton_Option2.UseVisualStyleBackColor = true;
	  this.radioButton_Option2.Click += new System.EventHandler(this.radioButton_Option2_Click);
	  //
	  // comboBox_Option2
	  //
	  this.comboBox_Option2.FlatStyle = System.Windows.Forms.FlatStyle.System;
	  this.comboBox_Option2.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
	  this.comboBox_Option2.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)),((System.Byte)(80)),((System.Byte)(81)));
	  this.comboBox_Option2.FormattingEnabled = true;
	  this.comboBox_Option2.Location = new System.Drawing.Point(240, 305);
	  this.comboBox_Option2.Name = "comboBox_Option2";
	  this.comboBox_Option2.Size = new System.Drawing.Size(300, 23);
	  this.comboBox_Option2.TabIndex = 7;
	  //
	  // label_Edit1
	  //
	  this.label_Edit1.CSSClass = "font12 colormain";
	  this.label_Edit1.Location = new System.Drawing.Point(225, 363);
	  this.label_Edit1.Name = "label_Edit1";
	  this.label_Edit1.Size = new System.Drawing.Size(513, 20);
	  this.label_Edit1.TabIndex = 30;
	  this.label_Edit1.Text = "Edit1 Caption";
	  //
	  // textBox_Edit1
	  //
	  this.textBox_Edit1.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(79)),((System.Byte)(80)),((System.Byte)(81)));
	  this.textBox_Edit1.Location = new System.Drawing.Point(225, 388);
	  this.textBox_Edit1.Name = "textBox_Edit1";
	  this.textBox_Edit1.Size = new System.Drawing.Size(300, 21);
	  this.textBox_Edit1.TabIndex = 31;
	  //
	  // Dlg2Radio1Combo1Textbox
	  //
	  this.ClientSize = new System.Drawing.Size(758, 560);
	  this.Controls.Add(this.textBox_Edit1);
	  this.Controls.Add(this.label_Edit1);
	  this.Controls.Add(this.comboBox_Option2);
	  this.Controls.Add(this.radioButton_Option2);
	  this.Controls.Add(this.radioButton_Option1);
	  this.Controls.Add(this.label_OptionsHeading);
	  this.Controls.Add(this.linkLabel_Explanation);
	  this.Name = "Dlg2Radio1Combo1Textbox";
	  this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgCertificate_FormClosing);
	  this.Controls.SetChildIndex(this.linkLabel_Explanation, 0);
	  this.Controls.SetChildIndex(this.label_OptionsHeading, 0);
	  this.Controls.SetChildIndex(this.button_Back, 0);
	  this.Controls.SetChildIndex(this.button_Next, 0);
	  this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
	  this.Controls.SetChildIndex(this.radioButton_Option1, 0);
	  this.Controls.SetChildIndex(this.radioButton_Option2, 0);
	  this.Controls.SetChildIndex(this.comboBox_Option2, 0);
	  this.Controls.SetChildIndex(this.label_Edit1, 0);
	  this.Controls.SetChildIndex(this.textBox_Edit1, 0);
	  this.ResumeLayout(false);
	  this.PerformLayout();
	}
	#endregion
  }
}
