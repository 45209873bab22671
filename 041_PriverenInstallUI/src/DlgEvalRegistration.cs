/*
 * Shows a registration form for an evaluation install that gathers name, email, phone, company, a
 * country, a dependent state, province or reseller-type choice, and a device count, or lets the
 * user tick that they already have a serial. The caller sets the public m_ fields first, then
 * calls InitDialogInstance, which copies them into the controls and builds the combo lists from
 * '|'-separated item strings. While open, the serial checkbox toggles all inputs and a country
 * pick swaps the middle combo's list. The Next button validates input, and FormClosing copies the
 * controls back into the same public fields for the caller.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	public partial class DlgEvalRegistration : Dlg_Template
	{
		/// <summary>
		/// Separates item specs inside an m_strItemsInfo_ string, for example "A=x|B=y" yields the
		/// two segments "A=x" and "B=y".
		/// </summary>
		private const char cComboBoxItemsSeparator = '|';
		/// <summary>
		/// Passed to each CListBoxItem along with its segment.
		/// </summary>
		private const char cComboBoxItemDetailsSeparator = '=';
		/// <summary>
		/// Item ID that counts as "nothing chosen" in the Next checks, and the value FormClosing
		/// writes to the state, province and reseller-type outputs not filled from the combo.
		/// </summary>
		private const string cstrItemID_Prompt = "Prompt";
		/// <summary>
		/// Country IDs that send the middle combo to the states list (USA) or the provinces list
		/// (CAN); any other ID uses the reseller types.
		/// </summary>
		private const string cstrCountryID_USA = "USA";
		private const string cstrCountryID_Canada = "CAN";
		/// <summary>
		/// Fallback text box limits, used when the caller leaves the m_iMaxLength_ fields alone or
		/// a value is rejected by MaxLength.
		/// </summary>
		private const int ciDefaultMaxLength_FirstName = 40;
		private const int ciDefaultMaxLength_LastName = 80;
		private const int ciDefaultMaxLength_Email = 200;
		private const int ciDefaultMaxLength_Phone = 40;
		private const int ciDefaultMaxLength_Company = 200;

		private IPLabel label_Explanation;
		/// <summary>
		/// The public m_ fields are inputs read by InitDialogInstance and, for the values and
		/// selected IDs, outputs written back in FormClosing.
		/// </summary>
		public string m_strExplanation;

		private IPCheckBox checkBox_HaveSerial;
		public string m_strCaption_HaveSerial;

		private IPLabel label_InputHeading;
		public string m_strInputFormHeading;

		private IPLabel label_FirstName;
		private IPLabel label_LastName;
		private IPLabel label_Email;
		private IPLabel label_Phone;
		private IPLabel label_Company;
		public string m_strCaption_FirstName;
		public string m_strCaption_LastName;
		public string m_strCaption_Email;
		public string m_strCaption_Phone;
		public string m_strCaption_Company;

		private IPTextBox textBox_FirstName;
		private IPTextBox textBox_LastName;
		private IPTextBox textBox_Email;
		private IPTextBox textBox_Phone;
		private IPTextBox textBox_Company;
		public bool m_bHaveSerial;
		public string m_strFirstName;
		public string m_strLastName;
		public string m_strEmail;
		public string m_strPhone;
		public string m_strCompany;
		public int m_iMaxLength_FirstName;
		public int m_iMaxLength_LastName;
		public int m_iMaxLength_Email;
		public int m_iMaxLength_Phone;
		public int m_iMaxLength_Company;

		private ComboBox comboBox_Country;
		private ComboBox comboBox_StateProvinceReseller;
		private ComboBox comboBox_NumOfDevices;
		/// <summary>
		/// Each m_strItemsInfo_ string holds '|'-separated item specs; each m_strSelected*ID names
		/// the item to preselect and is overwritten on close.
		/// </summary>
		public string m_strItemsInfo_Countries;
		public string m_strSelectedCountryID;
		public string m_strItemsInfo_States;
		public string m_strSelectedStateID;
		public string m_strItemsInfo_Provinces;
		public string m_strSelectedProvinceID;
		public string m_strItemsInfo_ResellerTypes;
		public string m_strSelectedResellerTypeID;
		public string m_strItemsInfo_NumberOfDevices;
		public string m_strSelectedNumberOfDevicesID;

		/// <summary>
		/// Parsed item lists bound as DataSource for the combos; they are only appended to in
		/// InitComboBoxItemLists and never cleared.
		/// </summary>
		private System.Collections.Generic.List<CListBoxItem> listCountries;
		private System.Collections.Generic.List<CListBoxItem> listStates;
		private System.Collections.Generic.List<CListBoxItem> listProvinces;
		private System.Collections.Generic.List<CListBoxItem> listResellerTypes;
		private System.Collections.Generic.List<CListBoxItem> listNumOfDevices;

		public DlgEvalRegistration()
		{
			// Must run first, since the combo boxes configured below are created here.
			InitializeComponent();

			m_strExplanation = "";
			m_strCaption_HaveSerial = "";
			m_bHaveSerial = false;

			m_strInputFormHeading = "";

			m_strCaption_FirstName = "";
			m_strCaption_LastName = "";
			m_strCaption_Email = "";
			m_strCaption_Phone = "";
			m_strCaption_Company = "";

			m_strFirstName = "";
			m_strLastName = "";
			m_strEmail = "";
			m_strPhone = "";
			m_strCompany = "";
			m_iMaxLength_FirstName = ciDefaultMaxLength_FirstName;
			m_iMaxLength_LastName = ciDefaultMaxLength_LastName;
			m_iMaxLength_Email = ciDefaultMaxLength_Email;
			m_iMaxLength_Phone = ciDefaultMaxLength_Phone;
			m_iMaxLength_Company = ciDefaultMaxLength_Company;

			m_strItemsInfo_Countries = "";
			m_strSelectedCountryID = "";
			m_strItemsInfo_States = "";
			m_strSelectedStateID = "";
			m_strItemsInfo_Provinces = "";
			m_strSelectedProvinceID = "";
			m_strItemsInfo_ResellerTypes = "";
			m_strSelectedResellerTypeID = "";
			m_strItemsInfo_NumberOfDevices = "";
			m_strSelectedNumberOfDevicesID = "";

			listCountries = new System.Collections.Generic.List<CListBoxItem>();
			listStates = new System.Collections.Generic.List<CListBoxItem>();
			listProvinces = new System.Collections.Generic.List<CListBoxItem>();
			listResellerTypes = new System.Collections.Generic.List<CListBoxItem>();
			listNumOfDevices = new System.Collections.Generic.List<CListBoxItem>();

			// Binds each combo to CListBoxItem's ID and display members, so SelectedItem later
			// casts back to CListBoxItem.
			comboBox_Country.ValueMember = CListBoxItem.GetIDMember();
			comboBox_Country.DisplayMember = CListBoxItem.GetDisplayMember();

			comboBox_StateProvinceReseller.ValueMember = CListBoxItem.GetIDMember();
			comboBox_StateProvinceReseller.DisplayMember = CListBoxItem.GetDisplayMember();

			comboBox_NumOfDevices.ValueMember = CListBoxItem.GetIDMember();
			comboBox_NumOfDevices.DisplayMember = CListBoxItem.GetDisplayMember();
		}

		/// <summary>
		/// Fills the five lists from their item strings; an empty or null string leaves its list
		/// empty. A call appends again, so each call adds the parsed items once more.
		/// </summary>
		private void InitComboBoxItemLists()
		{
			if (!string.IsNullOrEmpty(m_strItemsInfo_Countries))
			{
				try
				{
					// RemoveEmptyEntries drops blank segments, so "a||b|" gives two items, not
					// four.
					string[] aItemOpts = m_strItemsInfo_Countries.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					// If a CListBoxItem constructor throws, the catch below keeps the items
					// already added and skips the rest of that string.
					foreach (string strOpt in aItemOpts)
						listCountries.Add(new CListBoxItem(strOpt, cComboBoxItemDetailsSeparator));
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strItemsInfo_States))
			{
				try
				{
					string[] aItemOpts = m_strItemsInfo_States.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					foreach (string strOpt in aItemOpts)
						listStates.Add(new CListBoxItem(strOpt, cComboBoxItemDetailsSeparator));
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strItemsInfo_Provinces))
			{
				try
				{
					string[] aItemOpts = m_strItemsInfo_Provinces.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					foreach (string strOpt in aItemOpts)
						listProvinces.Add(new CListBoxItem(strOpt, cComboBoxItemDetailsSeparator));
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strItemsInfo_ResellerTypes))
			{
				try
				{
					string[] aItemOpts = m_strItemsInfo_ResellerTypes.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					foreach (string strOpt in aItemOpts)
						listResellerTypes.Add(new CListBoxItem(strOpt, cComboBoxItemDetailsSeparator));
				}
				catch
				{
				}
			}
			if (!string.IsNullOrEmpty(m_strItemsInfo_NumberOfDevices))
			{
				try
				{
					string[] aItemOpts = m_strItemsInfo_NumberOfDevices.Split(new char[] { cComboBoxItemsSeparator }, StringSplitOptions.RemoveEmptyEntries);
					foreach (string strOpt in aItemOpts)
						listNumOfDevices.Add(new CListBoxItem(strOpt, cComboBoxItemDetailsSeparator));
				}
				catch
				{
				}
			}
		}
		/// <summary>
		/// Returns the item whose ID equals strID, or the first item when none does; null only for
		/// a null or empty list. With duplicate IDs the loop keeps scanning, so the last match
		/// wins.
		/// </summary>
		private CListBoxItem FindItemByID(System.Collections.Generic.List<CListBoxItem> listItems, string strID)
		{
			if (listItems == null)
				return null;
			if (listItems.Count == 0)
				return null;
			CListBoxItem itemMatch = null;
			foreach(CListBoxItem item in listItems)
			{
				if (item.ID == strID)
					itemMatch = item;
			}
			//default the selection to the first item
			if (itemMatch == null)
				itemMatch = listItems[0];

			return itemMatch;
		}

		/// <summary>
		/// Copies the public fields into the controls and builds and selects the combo lists; call
		/// it once, after setting the fields and before showing the form. Returns 0.
		/// </summary>
		public int InitDialogInstance()
		{
			const int iReturn = 0;
			InitTemplateDialogInstance();

			label_Explanation.Text = m_strExplanation;

			// Captions and headings replace the designer text only when given; empty strings keep
			// the defaults.
			if (!string.IsNullOrEmpty(m_strCaption_HaveSerial))
				checkBox_HaveSerial.Text = m_strCaption_HaveSerial;
			// Starts with every input disabled when the caller says a serial is already held,
			// matching what checkBox_HaveSerial_Click does on a toggle.
			if (m_bHaveSerial)
			{
				checkBox_HaveSerial.Checked = true;
				textBox_FirstName.Enabled = false;
				textBox_LastName.Enabled = false;
				textBox_Email.Enabled = false;
				textBox_Phone.Enabled = false;
				textBox_Company.Enabled = false;
				comboBox_Country.Enabled = false;
				comboBox_StateProvinceReseller.Enabled = false;
				comboBox_NumOfDevices.Enabled = false;
			}
			else
				checkBox_HaveSerial.Checked = false;

			if (!string.IsNullOrEmpty(m_strInputFormHeading))
				label_InputHeading.Text = m_strInputFormHeading;
			
			if (!string.IsNullOrEmpty(m_strCaption_FirstName))
				label_FirstName.Text = m_strCaption_FirstName;

			if (!string.IsNullOrEmpty(m_strCaption_LastName))
				label_LastName.Text = m_strCaption_LastName;

			if (!string.IsNullOrEmpty(m_strCaption_Email))
				label_Email.Text = m_strCaption_Email;

			if (!string.IsNullOrEmpty(m_strCaption_Phone))
				label_Phone.Text = m_strCaption_Phone;

			if (!string.IsNullOrEmpty(m_strCaption_Company))
				label_Company.Text = m_strCaption_Company;

			// MaxLength rejects negative values with ArgumentOutOfRangeException, so a negative
			// m_iMaxLength_ value falls back to the matching default.
			try
			{
				textBox_FirstName.MaxLength = m_iMaxLength_FirstName;
			}
			catch
			{
				textBox_FirstName.MaxLength = ciDefaultMaxLength_FirstName;
			}
			// Text is set after MaxLength; the limit governs user typing, not this assignment.
			textBox_FirstName.Text = m_strFirstName;

			try
			{
				textBox_LastName.MaxLength = m_iMaxLength_LastName;
			}
			catch
			{
				textBox_LastName.MaxLength = ciDefaultMaxLength_LastName;
			}
			textBox_LastName.Text = m_strLastName;

			try
			{
				textBox_Email.MaxLength = m_iMaxLength_Email;
			}
			catch
			{
				textBox_Email.MaxLength = ciDefaultMaxLength_Email;
			}
			textBox_Email.Text = m_strEmail;

			try
			{
				textBox_Phone.MaxLength = m_iMaxLength_Phone;
			}
			catch
			{
				textBox_Phone.MaxLength = ciDefaultMaxLength_Phone;
			}
			textBox_Phone.Text = m_strPhone;

			try
			{
				textBox_Company.MaxLength = m_iMaxLength_Company;
			}
			catch
			{
				textBox_Company.MaxLength = ciDefaultMaxLength_Company;
			}
			textBox_Company.Text = m_strCompany;

			// Lists must be built before any DataSource is set below.
			InitComboBoxItemLists();
			// Without a country list this stays the raw requested ID, so the middle combo still
			// follows it.
			string strShownCountryID = m_strSelectedCountryID;
			if(listCountries.Count > 0)
			{
				comboBox_Country.DataSource = listCountries;
				if (string.IsNullOrEmpty(m_strSelectedCountryID))
					comboBox_Country.SelectedItem = listCountries[0];
				else
					comboBox_Country.SelectedItem = FindItemByID(listCountries, m_strSelectedCountryID);
				// Recomputes the shown country: a requested "CAN" missing from the list makes
				// FindItemByID return the first item, and the middle combo then follows that
				// item's ID, not "CAN".
				strShownCountryID = string.IsNullOrEmpty(m_strSelectedCountryID) ? listCountries[0].ID : FindItemByID(listCountries, m_strSelectedCountryID).ID;
			}
			// This follows the country shown in the country box. USA and CAN fall through
			// to the reseller types when their own list is empty.
			if (strShownCountryID == cstrCountryID_USA && listStates.Count > 0)
			{
				comboBox_StateProvinceReseller.DataSource = listStates;
				if (string.IsNullOrEmpty(m_strSelectedStateID))
					comboBox_StateProvinceReseller.SelectedItem = listStates[0];
				else
					comboBox_StateProvinceReseller.SelectedItem = FindItemByID(listStates, m_strSelectedStateID);
			}
			else if (strShownCountryID == cstrCountryID_Canada && listProvinces.Count > 0)
			{
				comboBox_StateProvinceReseller.DataSource = listProvinces;
				if (string.IsNullOrEmpty(m_strSelectedProvinceID))
					comboBox_StateProvinceReseller.SelectedItem = listProvinces[0];
				else
					comboBox_StateProvinceReseller.SelectedItem = FindItemByID(listProvinces, m_strSelectedProvinceID);
			}
			else if (listResellerTypes.Count > 0)
			{
				comboBox_StateProvinceReseller.DataSource = listResellerTypes;
				if (string.IsNullOrEmpty(m_strSelectedResellerTypeID))
					comboBox_StateProvinceReseller.SelectedItem = listResellerTypes[0];
				else
					comboBox_StateProvinceReseller.SelectedItem = FindItemByID(listResellerTypes, m_strSelectedResellerTypeID);
			}
			// The device count combo is independent of the country and keeps its designer state
			// when its list is empty.
			if (listNumOfDevices.Count > 0)
			{
				comboBox_NumOfDevices.DataSource = listNumOfDevices;
				if (string.IsNullOrEmpty(m_strSelectedNumberOfDevicesID))
					comboBox_NumOfDevices.SelectedItem = listNumOfDevices[0];
				else
					comboBox_NumOfDevices.SelectedItem = FindItemByID(listNumOfDevices, m_strSelectedNumberOfDevicesID);
			}

			return iReturn;
		}

		/// <summary>
		/// Puts the caret in the first field once the form appears.
		/// </summary>
		private void DlgEvalRegistration_Shown(object sender, EventArgs e)
		{
			textBox_FirstName.Focus();
		}

		/// <summary>
		/// Writes control state back to the public fields for the caller, on any close, including
		/// cancel.
		/// </summary>
		private void DlgEvalRegistration_FormClosing(object sender, FormClosingEventArgs e)
		{
			//assign values here

			if (checkBox_HaveSerial.Checked)
				m_bHaveSerial = true;
			else
				m_bHaveSerial = false;
			// These pick up the trimmed and space-stripped text left by button_Next_Click when
			// Next was used.
			m_strFirstName = textBox_FirstName.Text;
			m_strLastName = textBox_LastName.Text;
			m_strEmail = textBox_Email.Text;
			m_strPhone = textBox_Phone.Text;
			m_strCompany = textBox_Company.Text;

			// Resets the three dependent IDs to Prompt so only the one matching the chosen country
			// is filled from the middle combo; for "CAN", for example, states and reseller types
			// report Prompt.
			m_strSelectedStateID = cstrItemID_Prompt;
			m_strSelectedProvinceID = cstrItemID_Prompt;
			m_strSelectedResellerTypeID = cstrItemID_Prompt;
			CListBoxItem countryItem = null;
			try
			{
				// The cast yields null when nothing is selected; the catch covers a
				// non-CListBoxItem value.
				countryItem = (CListBoxItem)comboBox_Country.SelectedItem;
			}
			catch
			{
				countryItem = null;
			}
			CListBoxItem stateProvinceResellerType = null;
			try
			{
				stateProvinceResellerType = (CListBoxItem)comboBox_StateProvinceReseller.SelectedItem;
			}
			catch
			{
				stateProvinceResellerType = null;
			}
			// With no country item, m_strSelectedCountryID keeps its previous value and the middle
			// combo is not read.
			if (countryItem != null)
			{
				m_strSelectedCountryID = countryItem.ID;
				if (stateProvinceResellerType != null)
				{
					if (m_strSelectedCountryID == cstrCountryID_USA)
						m_strSelectedStateID = stateProvinceResellerType.ID;
					else if (m_strSelectedCountryID == cstrCountryID_Canada)
						m_strSelectedProvinceID = stateProvinceResellerType.ID;
					else
						m_strSelectedResellerTypeID = stateProvinceResellerType.ID;
				}
			}
			CListBoxItem numOfDevices = null;
			try
			{
				numOfDevices = (CListBoxItem)comboBox_NumOfDevices.SelectedItem;
			}
			catch
			{
				numOfDevices = null;
			}
			// With no device item the previous m_strSelectedNumberOfDevicesID stays.
			if (numOfDevices != null)
				m_strSelectedNumberOfDevicesID = numOfDevices.ID;
		}

		/// <summary>
		/// Disables or enables all five text boxes and three combos together to follow the checkbox
		/// after a click.
		/// </summary>
		private void checkBox_HaveSerial_Click(object sender, EventArgs e)
		{
			if (checkBox_HaveSerial.Checked)
			{
				textBox_FirstName.Enabled = false;
				textBox_LastName.Enabled = false;
				textBox_Email.Enabled = false;
				textBox_Phone.Enabled = false;
				textBox_Company.Enabled = false;
				comboBox_Country.Enabled = false;
				comboBox_StateProvinceReseller.Enabled = false;
				comboBox_NumOfDevices.Enabled = false;
			}
			else
			{
				textBox_FirstName.Enabled = true;
				textBox_LastName.Enabled = true;
				textBox_Email.Enabled = true;
				textBox_Phone.Enabled = true;
				textBox_Company.Enabled = true;
				comboBox_Country.Enabled = true;
				comboBox_StateProvinceReseller.Enabled = true;
				comboBox_NumOfDevices.Enabled = true;	
			}
		}

		/// <summary>
		/// Runs only on user picks, not on DataSource changes. Indexing [0] assumes the reseller type
		/// list is not empty. An IndexOutOfRangeException from an empty list is not caught here.
		/// </summary>
		private void comboBox_Country_SelectionChangeCommitted(object sender, EventArgs e)
		{
			// A null or uncastable selection leaves the middle combo as it is.
			CListBoxItem country = null;
			try
			{
				country = (CListBoxItem)comboBox_Country.SelectedItem;
			}
			catch
			{
				country = null;
			}
			if (country != null)
			{

				if (country.ID == cstrCountryID_USA)
				{
					// Switches the middle combo to the country's list and selects its first entry,
					// discarding any earlier pick; an empty states or provinces list selects null.
					comboBox_StateProvinceReseller.DataSource = listStates;
					comboBox_StateProvinceReseller.SelectedItem = listStates.Count > 0 ? listStates[0] : null;
				}
				else if (country.ID == cstrCountryID_Canada)
				{
					comboBox_StateProvinceReseller.DataSource = listProvinces;
					comboBox_StateProvinceReseller.SelectedItem = listProvinces.Count > 0 ? listProvinces[0] : null;
				}
				else
				{
					comboBox_StateProvinceReseller.DataSource = listResellerTypes;
					comboBox_StateProvinceReseller.SelectedItem = listResellerTypes[0];
				}
			}
		}

		/// <summary>
		/// Runs the template's Next handling first, then checks input; each failure shows a message
		/// and sets DialogResult to None, which keeps a modal form open.
		/// </summary>
		protected override void button_Next_Click(object sender, EventArgs e)
		{
			//perform typical template behavior
			base.button_Next_Click(sender, e);

			// With a serial held, no field is checked.
			if (checkBox_HaveSerial.Checked)
				return;

			// Whitespace-only input counts as empty here, before trimming.
			if (string.IsNullOrWhiteSpace(textBox_FirstName.Text))
			{
				MessageBox.Show(this, "Please enter first name.", "Installation Error", MessageBoxButtons.OK);
				DialogResult = DialogResult.None;
				return;
			}
			if (string.IsNullOrWhiteSpace(textBox_LastName.Text))
			{
				MessageBox.Show(this, "Please enter last name.", "Installation Error", MessageBoxButtons.OK);
				DialogResult = DialogResult.None;
				return;
			}
			if (string.IsNullOrWhiteSpace(textBox_Email.Text))
			{
				MessageBox.Show(this, "Please enter email address.", "Installation Error", MessageBoxButtons.OK);
				DialogResult = DialogResult.None;
				return;
			}
			if (string.IsNullOrWhiteSpace(textBox_Phone.Text))
			{
				MessageBox.Show(this, "Please enter phone number.", "Installation Error", MessageBoxButtons.OK);
				DialogResult = DialogResult.None;
				return;
			}
			if (string.IsNullOrWhiteSpace(textBox_Company.Text))
			{
				MessageBox.Show(this, "Please enter company name.", "Installation Error", MessageBoxButtons.OK);
				DialogResult = DialogResult.None;
				return;
			}
			// Trimming writes back into the boxes so FormClosing reads the cleaned text.
			textBox_FirstName.Text = textBox_FirstName.Text.Trim();
			textBox_LastName.Text = textBox_LastName.Text.Trim();
			textBox_Email.Text = textBox_Email.Text.Trim();
			textBox_Phone.Text = textBox_Phone.Text.Trim();
			textBox_Company.Text = textBox_Company.Text.Trim();

			
			try
			{
				textBox_Email.Text = textBox_Email.Text.Replace(" ", "");
				textBox_Email.Text = textBox_Email.Text.Replace("\t", "");
				if (textBox_Email.Text.Length >= 255)
				{
					MessageBox.Show(this, "Incorrect format of email address.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}

				string[] splitEmail = textBox_Email.Text.Split('@');
				if (splitEmail.Length != 2)
				{
					MessageBox.Show(this, "Incorrect format of email address.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
				if (splitEmail[0].Length >= 64)
				{
					MessageBox.Show(this, "Incorrect format of email address.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
				string[] splitDomain = splitEmail[1].Split(new char[] { '.' }, StringSplitOptions.RemoveEmptyEntries);
				if (splitDomain.Length < 2)
				{
					MessageBox.Show(this, "Incorrect format of email address.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
			}
			catch
			{
			}

			// With nothing selected the cast gives null, the ID access throws into the catch,
			// countryItem is null and the check passes without a message.
			CListBoxItem countryItem = null;
			try
			{
				countryItem = (CListBoxItem)comboBox_Country.SelectedItem;
				if(countryItem.ID == cstrItemID_Prompt)
				{
					MessageBox.Show(this, "Please select a country.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
			}
			catch
			{
				countryItem = null;
			}
			try
			{
				// A Prompt pick here gets a message chosen by the country; when countryItem is
				// null the ID access throws, the catch takes it and no message appears.
				CListBoxItem stateProvinceResellerItem = (CListBoxItem)comboBox_StateProvinceReseller.SelectedItem;
				if (stateProvinceResellerItem.ID == cstrItemID_Prompt)
				{
					String strMessage = "";
					if (countryItem.ID == cstrCountryID_USA)
						strMessage = "Please select a state.";
					else if (countryItem.ID == cstrCountryID_Canada)
						strMessage = "Please select a province or territory.";
					else
						strMessage = "Please select reseller information.";

					MessageBox.Show(this, strMessage, "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
			}
			catch
			{
			}
			try
			{
				// Same Prompt check for the device count; a null selection ends in the catch and
				// passes.
				CListBoxItem numOfDevicesItem = (CListBoxItem)comboBox_NumOfDevices.SelectedItem;
				if (numOfDevicesItem.ID == cstrItemID_Prompt)
				{
					MessageBox.Show(this, "Please select number of devices.", "Installation Error", MessageBoxButtons.OK);
					DialogResult = DialogResult.None;
					return;
				}
			}
			catch
			{
			}
		}

		private void textBox_FirstName_TextChanged(object sender, EventArgs e)
		{

		}

		private void textBox_FirstName_KeyPress(object sender, KeyPressEventArgs e)
		{

		}
	}
}
