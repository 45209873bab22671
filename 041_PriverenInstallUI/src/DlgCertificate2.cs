/*
 * A wizard page offering up to two radio-button choices: option 1 with a description label, and
 * option 2 with a drop-down of items parsed from one delimited string plus a button that shows
 * details for the selected item. The caller fills the public fields and then calls
 * InitDialogInstance, which validates them, parses the items, hides or disables options lacking a
 * caption or items, and checks the radio button matching m_eSelectedOption. Radio clicks update
 * m_eSelectedOption and toggle the option 2 controls. On closing, the chosen option 2 item's ID is
 * written back to m_strOption2SelectedItem.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public partial class DlgCertificate2 : Dlg_Template
	{
		// caller sets this
		public string			m_strExplanation;
		public string			m_strFooter;
		public string			m_strOption1Caption;
		public string			m_strOption1Description;
		public string			m_strOption2Caption;
		public string			m_strOption2ButtonCaption;
		public bool				m_bHideOption1Textbox;
		public string			m_strOption2Items;
		public string			m_strOption2SelectedItem;

		// editor info
		public char				cComboBoxItemsSeparator				=	'|';
		public char				cComboBoxItemDetailsSeparator		=	'=';


		// internal vars
		private List<CListBoxItem>		listOption2Items;
		
		// this is for the caller to read
		public SelectedOption	m_eSelectedOption;
		/// <summary>
		/// Any value other than an enabled Option1 or Option2 leaves both radio buttons unchecked
		/// after InitDialogInstance.
		/// </summary>
		public enum SelectedOption
		{
			Option1					=	0,
			Option2					=	1,
			Option3					=	2
		}

		public DlgCertificate2()
		{
			InitializeComponent();

			// init defaults
			m_strExplanation						=	"";
			radioButton_Option1.Visible				=	true;
			radioButton_Option1.Enabled				=	true;
			m_strOption1Caption						=	"";
			m_strOption1Description					=	"";
			m_bHideOption1Textbox					=	false;
			radioButton_Option2.Visible				=	true;
			radioButton_Option2.Enabled				=	true;
			m_strOption2Caption						=	"";
			m_strOption2Items						=	"";
			m_strOption2SelectedItem				=	"";
			m_strOption2ButtonCaption				=	"";
			listOption2Items						=	new List<CListBoxItem>();
			comboBox_Option2.ValueMember			=	CListBoxItem.GetIDMember();
			comboBox_Option2.DisplayMember			=	CListBoxItem.GetDisplayMember();
			m_eSelectedOption						=	SelectedOption.Option1;
			m_strFooter								=	"";
		}

		private void	InitComboBoxItemLists()
		{
			// RemoveEmptyEntries drops empty segments, so "a||b|" yields two items. The catch sits
			// outside the loop, so if one CListBoxItem constructor throws, the items already added
			// stay and the remaining ones are skipped.
			if(!String.IsNullOrEmpty(m_strOption2Items))
			{
				try
				{
					string[]	arrstrOption2Items		=	m_strOption2Items.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					foreach(var strItem in arrstrOption2Items)
					{
						listOption2Items.Add(new CListBoxItem(strItem, cComboBoxItemDetailsSeparator));
					}
				}
				catch
				{
				}
			}
		}

		/// <summary>
		/// Returns null only for a null or empty list. Otherwise it returns the last item whose ID
		/// equals strID (case-sensitive string ==, with no early break), or the first item when
		/// nothing matches, so the combo box always receives a selection.
		/// </summary>
		private CListBoxItem	FindItemByID(List<CListBoxItem> listItems, string strID)
		{
			if(listItems == null)	return null;
			if(listItems.Count == 0)	return null;

			CListBoxItem	siFound				=	null;
			foreach(var si in listItems)
			{
				if(si.ID == strID)	siFound = si;
			}

			// in any case if the given ID did not match anything, select the first entry in the list
			if(siFound == null)
			{
				siFound = listItems[0];
			}

			return siFound;
		}

		public int InitDialogInstance()
		{
			int		iRetVal		=	0;

			InitComboBoxItemLists();

			// Validation runs before InitTemplateDialogInstance and returns early: 1 when neither
			// caption is set, and 2 when option 1 has no caption and option 2 has no items; each
			// message is appended to m_strErrorMsg.
			if(m_strOption1Caption.Length == 0 && m_strOption2Caption.Length == 0)
			{
				m_strErrorMsg += "Error: at least one radio button caption must be provided.";
				return 1;
			}

			if(m_strOption1Caption.Length == 0 && listOption2Items.Count == 0)
			{
				m_strErrorMsg += "Error: not enough data to enable at least one option.";
				return 2;
			}

			InitTemplateDialogInstance();

			// init controls
			linkLabel_Explanation.Text				=	m_strExplanation;
			if(m_strExplanation.Length == 0)
			{
				linkLabel_Explanation.Visible		=	false;
			}

			label_Option1Description.Text			=	m_strOption1Description;
			// Without an option 1 caption, the option and its description are hidden and a
			// preselected Option1 moves to Option2.
			if(m_strOption1Caption.Length > 0)
			{
				radioButton_Option1.Text			=	m_strOption1Caption;
				if(m_bHideOption1Textbox)
				{
					label_Option1Description.Visible=	false;
				}
			}
			else
			{
				radioButton_Option1.Visible			=	false;
				radioButton_Option1.Enabled			=	false;
				label_Option1Description.Visible	=	false;
				if(m_eSelectedOption == SelectedOption.Option1)
				{
					m_eSelectedOption				=	SelectedOption.Option2;
				}
			}

			if(m_strOption2ButtonCaption.Length > 0)
			{
				button_Option2.Text					=	m_strOption2ButtonCaption;
			}

			// With no items, option 2's controls are disabled, and a preselected Option2 falls
			// back to Option1 when option 1 is enabled.
			if(listOption2Items.Count > 0)
			{
				comboBox_Option2.DataSource			=	listOption2Items;
				if(String.IsNullOrEmpty(m_strOption2SelectedItem))
				{
					comboBox_Option2.SelectedItem	=	listOption2Items[0];
				}
				else
				{
					comboBox_Option2.SelectedItem	=	FindItemByID(listOption2Items, m_strOption2SelectedItem);
				}
			}
			else
			{
				radioButton_Option2.Enabled			=	false;
				comboBox_Option2.Enabled			=	false;
				button_Option2.Enabled				=	false;

				if(m_eSelectedOption == SelectedOption.Option2)
				{
					if(radioButton_Option1.Enabled)
					{
						m_eSelectedOption			=	SelectedOption.Option1;
					}
					else
					{
						radioButton_Option2.Enabled	=	true;
						comboBox_Option2.Enabled	=	true;
						button_Option2.Enabled		=	true;
					}
				}
			}
			// A missing option 2 caption hides every option 2 control, even if items were parsed.
			if(m_strOption2Caption.Length > 0)
			{
				radioButton_Option2.Text			=	m_strOption2Caption;
			}
			else
			{
				radioButton_Option2.Visible			=	false;
				radioButton_Option2.Enabled			=	false;
				comboBox_Option2.Visible			=	false;
				comboBox_Option2.Enabled			=	false;
				button_Option2.Visible				=	false;
				button_Option2.Enabled				=	false;
			}

			// The stored choice is honored only if its radio button ended up enabled; the combo
			// box and details button follow the checked state, as they do in the click handlers
			// below.
			if(m_eSelectedOption == SelectedOption.Option1 && radioButton_Option1.Enabled)
			{
				radioButton_Option1.Checked			=	true;
				radioButton_Option2.Checked			=	false;
				comboBox_Option2.Enabled			=	false;
				button_Option2.Enabled				=	false;
				button_Option2.Visible				=	false;
			}
			else
			if(m_eSelectedOption == SelectedOption.Option2 && radioButton_Option2.Enabled)
			{
				radioButton_Option1.Checked			=	false;
				radioButton_Option2.Checked			=	true;
				comboBox_Option2.Enabled			=	true;
				button_Option2.Enabled				=	true;
				button_Option2.Visible				=	true;
			}
			else
			{
				radioButton_Option1.Checked			=	false;
				radioButton_Option2.Checked			=	false;
				comboBox_Option2.Enabled			=	false;
				button_Option2.Enabled				=	false;
				button_Option2.Visible				=	false;
			}

			linkLabel_Footer.Text					=	m_strFooter;		
			if(m_strFooter.Length == 0)
			{
				linkLabel_Footer.Visible			=	false;
			}

			return iRetVal;
		}

		/// <summary>
		/// The handler does not check why the form closes, so this runs on every close. Only when
		/// Option2 is the choice is the selected item's ID copied back; with Option1 the caller's
		/// original m_strOption2SelectedItem stays unchanged.
		/// </summary>
		private void DlgCertificate_FormClosing(object sender, FormClosingEventArgs e)
		{
			// get the selection result
			if(m_eSelectedOption == SelectedOption.Option2)
			{
				CListBoxItem	siSelected			=	null;
				try
				{
					siSelected						=	(CListBoxItem)comboBox_Option2.SelectedItem;
				}
				catch
				{
					siSelected						=	null;
				}

				if(siSelected == null)
				{
					m_strOption2SelectedItem		=	"";
				}
				else
				{
					m_strOption2SelectedItem		=	siSelected.ID;
				}
			}
		}

		private void radioButton_Option1_Click(object sender, EventArgs e)
		{
			m_eSelectedOption						=	SelectedOption.Option1;
			comboBox_Option2.Enabled				=	false;
			button_Option2.Enabled					=	false;
			button_Option2.Visible					=	false;
		}

		private void radioButton_Option2_Click(object sender, EventArgs e)
		{
			m_eSelectedOption						=	SelectedOption.Option2;
			comboBox_Option2.Enabled				=	true;
			button_Option2.Enabled					=	true;
			button_Option2.Visible					=	true;
		}

		/// <summary>
		/// Looks up the selected item's ID through InstallUI.CertificateExists and shows the
		/// returned hash string when the result is 1. A null item, an empty ID, any other result or
		/// an exception each show a failure message instead.
		/// </summary>
		private void button_Option2_Click(object sender, EventArgs e)
		{
			CListBoxItem	siSelected			=	null;
			try
			{
				siSelected						=	(CListBoxItem)comboBox_Option2.SelectedItem;
				if(siSelected == null)
				{
					MessageBox.Show("Failed to fetch certificate details.");
					return;
				}
				if(String.IsNullOrEmpty(siSelected.ID))
				{
					MessageBox.Show("Failed to fetch certificate details.");
					return;
				}

				InstallUI						objInstallUI		=	new InstallUI();
				string							strOut_Hash			=	"";
				string							strOut_Blob			=	"";
				if(1 != objInstallUI.CertificateExists("", "", 1, "", siSelected.ID, 2, ref strOut_Hash, ref strOut_Blob))
				{
					MessageBox.Show("Failed to fetch certificate details.");
					return;
				}
				else
				{
					MessageBox.Show(strOut_Hash);
				}
			}
			catch(Exception ex)
			{
				MessageBox.Show("Failed to fetch certificate details:\r\n" + ex.ToString());
			}
		}
	}
}
