/*
 * Event handlers and helpers for the main configuration form. They cover SSH alternative bindings
 * and server keys, the root password, license file import, SSL and SSH cipher grids, SSL/TLS
 * versions, email, Azure blob storage and gateway tunnel settings. Many handlers return early
 * while m_DuringLoad is set; otherwise they copy the control's value into m_Config and call
 * CheckConfigAltered, and gateway handlers also raise m_GatewaySettingsChanged. Each cipher grid
 * keeps its order and enabled state in a CipherDataSet table: up/down buttons reorder it, checkbox
 * clicks go through HandleCipherCellContentClick, and RowChanged handlers on the SSH tables write
 * the enabled list back to m_Config.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime;
using System.Security.Principal;
using System.Windows.Forms;

using Microsoft.Win32;
using System.Xml.Serialization;

using ValvoVex.DMZ.ConfigTool;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Core.About;

namespace ValvoVex.DMZ.ConfigTool
{
	public partial class MainWindow : System.Windows.Forms.Form
	{
        #region SSH Alternative Bindings Event Handlers

		/// <summary>
		/// Opens the binding editor for exactly one selected row, passing both the whole
		/// sshAltBindings1 dataset and the typed row so the dialog edits them directly; any other
		/// selection count only shows a warning.
		/// </summary>
		private void btnSSHAltBindEdit_Click(object sender, System.EventArgs e)
		{
			if( dgSSHAltBindings.SelectedRows.Count == 1)
			{
				SSHAltBindings.AlternativeBindingsRow row = (SSHAltBindings.AlternativeBindingsRow) GetDataRow(dgSSHAltBindings.SelectedRows[ 0 ]);
				// The using block disposes the modal editor once ShowDialog returns, whatever the
				// dialog result.
				using (SSHAltBindingEditor abe = new SSHAltBindingEditor(sshAltBindings1, row))
				{
					abe.Text = "Edit SSH Alternative Binding";
					abe.ShowDialog();
				}
			}
			else
			{
				MessageBox.Show("Please select a single row to edit.","Invalid Selection",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}

		}

		/// <summary>
		/// Deletes every selected binding from sshAltBindings1, which the grid reflects.
		/// </summary>
		private void btnSSHAltBindRemove_Click(object sender, System.EventArgs e)
		{
			if( dgSSHAltBindings.SelectedRows.Count > 0 )
			{
				// Walks the selection from the last index down, so lower indices still refer to
				// rows not yet removed while the collection shrinks.
				for(int i = dgSSHAltBindings.SelectedRows.Count-1; i >= 0; i--)
				{
					SSHAltBindings.AlternativeBindingsRow row = (SSHAltBindings.AlternativeBindingsRow) GetDataRow(dgSSHAltBindings.SelectedRows[i]);
					sshAltBindings1.AlternativeBindings.RemoveAlternativeBindingsRow(row);
				}
			}
			else
			{
				MessageBox.Show("Please select one or more rows to remove.","No Rows Selected",MessageBoxButtons.OK,MessageBoxIcon.Warning);
			}
		}

		/// <summary>
		/// Disables the edit, remove and make-default buttons as soon as any selected key row is
		/// named "(default)", and returns at once. The buttons are only switched on when exactly
		/// one non-default row is selected; for other selections they keep their current state.
		/// </summary>
		private void EnableDisableSSHKeyButtons()
		{
			foreach(DataGridViewRow r in dgSSHServerKeys.SelectedRows)
			{
				SSHAltBindings.ServerKeysRow row = (SSHAltBindings.ServerKeysRow) GetDataRow(r);
				if (row.Name == "(default)")
				{
					btnSSHKeyEdit.Enabled = btnSSHKeyRemove.Enabled = false;
					btnSSHKeyMakeDefault.Enabled = false;
					return;
				}
			}
			if (dgSSHServerKeys.SelectedRows.Count == 1)
			{
				btnSSHKeyEdit.Enabled = btnSSHKeyRemove.Enabled = true;
				btnSSHKeyMakeDefault.Enabled = true;
			}
		}

		/// <summary>
		/// Recomputes the SSH key button states on every selection change in the server key grid.
		/// </summary>
		private void dgSSHServerKeys_SelectionChanged(object sender, System.EventArgs e)
		{
			EnableDisableSSHKeyButtons();
		}

        #endregion


        #region Root Password Event Handlers

		private const long RootPasswordKeySeed1 = 0L;
		private const long RootPasswordKeySeed2 = 0L;
		private const long RootPasswordKeySeed3 = 0L;
		private const long RootPasswordKeySeed4 = 0L;
		private const long RootPasswordKeySeed5 = 0L;

		/// <summary>
		/// Compares the password and confirmation boxes on each change of the confirmation box. A
		/// mismatch disables btnApply so the form cannot be applied until the two texts agree. The
		/// check is skipped while m_DuringLoad is set.
		/// </summary>
		private void rootPwdConfirmTxt_TextChanged(object sender, System.EventArgs e)
		{
			if(!m_DuringLoad)
			{
				if(rootPwdTxt.Text == rootPwdConfirmTxt.Text)
				{
					btnApply.Enabled = true;
					rootPwdLbl.Text = "(passwords match)";
				}
				else
				{
					btnApply.Enabled = false;
					rootPwdLbl.Text = "(passwords do not match)";
				}
			}
		}

		/// <summary>
		/// Encrypts the text of rootPwdTxt with EncryptUtility.Encrypt, using the key returned by
		/// CGKI.GKIS for the five seed constants, and writes the result through
		/// RegUtility.SetSILRegValue. Returns true only when the write completes; a write exception
		/// is shown in a message box and yields false. The encryption call sits before the try, so
		/// its exceptions reach the caller.
		/// </summary>
		private bool UpdateRootPassword()
		{
			bool success = false;

			string MySQLRootPW = "MySQLRootPW";
			string temp = rootPwdTxt.Text;
			temp = ValvoVex.DMZ.Core.EncryptUtility.Encrypt(temp, ValvoVex.DMZ.Core.CGKI.GKIS(RootPasswordKeySeed1, RootPasswordKeySeed2, RootPasswordKeySeed3, RootPasswordKeySeed4, RootPasswordKeySeed5));

			try
			{
				ValvoVex.DMZ.Core.RegUtility.SetSILRegValue(MySQLRootPW, temp);
				success = true;
			}
			catch(System.Exception ex)
			{
				//Write to Registry's exception.
				MessageBox.Show(ex.Message, "Writing Registry", MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
			return success;
		}

		/// <summary>
		/// Reads the stored root password value and decrypts it with the same seed-derived key that
		/// UpdateRootPassword uses, so the two must keep the same seeds. Exceptions are swallowed:
		/// if the registry read throws, the initial empty string is returned.
		/// </summary>
		private string GetRootPassword()
		{
			string temp = string.Empty;
			string MySQLRootPW = "MySQLRootPW";
			try
			{
				temp = ValvoVex.DMZ.Core.RegUtility.GetSILRegValue(MySQLRootPW);
				temp = ValvoVex.DMZ.Core.EncryptUtility.Decrypt(temp, ValvoVex.DMZ.Core.CGKI.GKIS(RootPasswordKeySeed1, RootPasswordKeySeed2, RootPasswordKeySeed3, RootPasswordKeySeed4, RootPasswordKeySeed5));
			}
			catch
			{
			}

			return temp;
		}

		/// <summary>
		/// Reports whether the root password registry value reads back as non-empty. Any exception
		/// from the read counts as not existing.
		/// </summary>
		private bool RootPasswordExists()
		{
			bool exists = false;
			string MySQLRootPW = "MySQLRootPW";

			try
			{
				if (ValvoVex.DMZ.Core.RegUtility.GetSILRegValue(MySQLRootPW) != "")
				{
					exists = true;
				}
			}
			catch
			{
			}

			return exists;
		}

        #endregion


        #region Licensing Code

		/// <summary>
		/// Imports a license file chosen by the user into the Licenses folder under
		/// m_Config.PathFiles. It mounts that path when it is not local, creates the folder if
		/// needed, and checks the chosen file with m_Config.DecodeLicenseFile before anything is
		/// moved. It then archives any existing license, copies in the new one, unmounts, and
		/// points the configuration at the copy as a file-based license.
		/// </summary>
		private void licfileBtn_Click(object sender, System.EventArgs e)
		{
			// The previous file and type are saved here so the catch block can restore the file
			// path and re-decode the earlier license.
			string oldLicFile = m_Config.LicenseFile;
			string oldLicType = m_Config.LicenseType;
			int ndx = 0;
			DateTime current = DateTime.Now;
			string fname = string.Empty;
			string newFile = m_Config.PathFiles+"\\Licenses\\";

			OpenFileDialog ofd = new OpenFileDialog();
			ofd.InitialDirectory = "c:\\" ;
			ofd.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*" ;
			ofd.FilterIndex = 2 ;
			ofd.RestoreDirectory = true ;

			if(ofd.ShowDialog() == DialogResult.OK)
			{

				try
				{
					if(! FileUtility.IsLocal(newFile))
					{
						// The share is mounted with the configured credentials so the directory
						// checks and file moves below can reach the remote path.
						MountUtility.MountShare(m_Config.PathFiles, m_Config.PathFilesUsername, m_Config.PathFilesPassword);
					}
					if(!System.IO.Directory.Exists(@newFile))
					{
						System.IO.Directory.CreateDirectory(@newFile);
					}
					string installFile = ofd.FileName;
					FileInfo installFileInfo = new FileInfo(installFile);
					FileInfo oldFileInfo = new FileInfo(newFile+"ValvoVexDMZLicense.txt");

					// Decoding runs first, so a file that fails to decode throws into the catch
					// block before the current license is archived or replaced.
					m_Config.DecodeLicenseFile(installFileInfo.FullName);
                    
                    if (oldFileInfo.Exists)
					{
						// The Substring drops the 4-character ".txt". With month 3, day 7, hour 9,
						// minute 5 and millisecond 42, the archive name is
						// "ValvoVexDMZLicense-YYYY37-9542.txt", where YYYY is the year. Parts are
						// not zero-padded.
						ndx = oldFileInfo.Name.Length;
						fname = oldFileInfo.Name.Substring(0, ndx-4);
						fname = fname + "-" + current.Year.ToString();
						fname = fname + current.Month.ToString();
						fname = fname + current.Day.ToString() + "-";
						fname = fname + current.Hour.ToString();
						fname = fname + current.Minute.ToString();
						fname = fname + current.Millisecond.ToString() + ".txt";
						fname = newFile+fname;
						System.IO.File.Move(newFile+oldFileInfo.Name, fname);
					}
					string newLicFile = newFile+"ValvoVexDMZLicense.txt";
					// File.Copy is called without overwrite; it succeeds because any earlier
					// license under this name was just moved to its time-stamped archive name.
					System.IO.File.Copy(installFileInfo.FullName, newLicFile);

					if(! FileUtility.IsLocal(oldFileInfo.FullName))
					{
						MountUtility.UnmountShare(m_Config.PathFiles);
					}

					m_Config.LicenseFile = newLicFile;
					// Type "2" marks a file-based license; the catch block treats a saved type of
					// "1" as key-based.
					m_Config.LicenseType = "2"; //File Based
					DecodeLicenseFile();
					CheckConfigAltered();
				}
				catch(Exception ex2)
				{
					MessageBox.Show("Error importing license file: " + ex2.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error); 
					// Only the file path is restored; the saved type picks which decoder re-reads
					// the previous license.
					m_Config.LicenseFile = oldLicFile;
					if (oldLicType == "1")
					{
						DecodeLicenseKey();
					}
					else
					{
						DecodeLicenseFile();
					}
				}
			}
		}

        #endregion


        #region SSL Ciphers Grid Event Handlers

		/// <summary>
		/// Stores the enabled SSL cipher suites from the grid's table into m_Config, keeping the
		/// table's order, and raises m_SSLCiphersChanged. Like the SSH versions below, it does
		/// nothing while m_DuringLoad is set.
		/// </summary>
		private void StoreSSLCiphers()
		{
			if(!m_DuringLoad)
			{
				m_Config.SSLCipherSuites =
					cipherDataSet.CipherDataTable.QueryData(
                    true //enabledOnly
                    );
				CheckConfigAltered();
				m_SSLCiphersChanged = true;
			}
		}
		
		/// <summary>
		/// Writes the enabled SSH ciphers from their table into m_Config; it is called from the
		/// table's RowChanged handler, so every toggle or reorder refreshes the stored list.
		/// </summary>
		private void StoreSSHCiphers()
		{
			if(!m_DuringLoad)
			{
				m_Config.SSHCiphers =
					sshCiphersCipherDataSet.CipherDataTable.QueryData(
                    true //enabledOnly
                    );
				CheckConfigAltered();
			}
		}
		
		/// <summary>
		/// Same as StoreSSHCiphers, for the SSH hash function table and m_Config.SSHHashFunctions.
		/// </summary>
		private void StoreSSHHashFunctions()
		{
			if(!m_DuringLoad)
			{
				m_Config.SSHHashFunctions =
					sshHashCipherDataSet.CipherDataTable.QueryData(
                    true //enabledOnly
                    );
				CheckConfigAltered();
			}
		}
		
		/// <summary>
		/// Same as StoreSSHCiphers, for the SSH key exchange table and m_Config.SSHKexAlgs.
		/// </summary>
		private void StoreSSHKexAlgs()
		{
			if(!m_DuringLoad)
			{
				m_Config.SSHKexAlgs =
					sshKexCipherDataSet.CipherDataTable.QueryData(
                    true //enabledOnly
                    );
				CheckConfigAltered();
			}
		}

        #endregion


        #region Licensed Services

		/// <summary>
		/// Hides the licensed services group and the status label, text box and button for HA, WLBS
		/// and Gateway, so the Show methods below can reveal only those that apply.
		/// </summary>
		private void InitLicensedServiceControls()
		{
			gbLicensedServices.Visible = false;

			lblStatusHA.Visible = false;
			txtDiagStatusHA.Visible = false;
			btnStatusHA.Visible = false;

			lblStatusWLBS.Visible = false;
			txtStatusWLBS.Visible = false;
			btnStatusWLBS.Visible = false;

			lblStatusGateway.Visible = false;
			txtStatusGateway.Visible = false;
			btnStatusGateway.Visible = false;
		}

		private void ShowHaServiceControls()
		{
			gbLicensedServices.Visible = true;

			lblStatusHA.Visible = true;
			txtDiagStatusHA.Visible = true;
			btnStatusHA.Visible = true;
		}

		/// <summary>
		/// Answers from the m_CtlHA flag, not from the controls' Visible property, so the result
		/// does not depend on whether the form is shown yet.
		/// </summary>
		private bool AreHaServiceControlsVisible()
		{
			return m_CtlHA;
		}

		private void ShowNlbServiceControls()
		{
			gbLicensedServices.Visible = true;

			lblStatusWLBS.Visible = true;
			txtStatusWLBS.Visible = true;
			btnStatusWLBS.Visible = true;
		}

		private bool AreNlbServiceControlsVisible()
		{
			return m_CtlWLBS;
		}

		private void ShowGatewayServiceControls()
		{
			gbLicensedServices.Visible = true;

			lblStatusGateway.Visible = true;
			txtStatusGateway.Visible = true;
			btnStatusGateway.Visible = true;
		}

		/// <summary>
		/// Stacks the gateway status row below any HA and NLB rows, 26 pixels per visible row. With
		/// both flags set, the label's Top is 22 + 26 + 26 = 74, the text box sits at 71 and the
		/// button at 69, which lines up their text with the label.
		/// </summary>
		private void UpdateLicensedServiceControlPositions()
		{
			lblStatusGateway.Top = 22;
			if(AreHaServiceControlsVisible())
				lblStatusGateway.Top += 26;
			if(AreNlbServiceControlsVisible())
				lblStatusGateway.Top += 26;
			
			txtStatusGateway.Top = lblStatusGateway.Top - 3;
			btnStatusGateway.Top = lblStatusGateway.Top - 5;
		}

		private bool AreGatewayServiceControlsVisible()
		{
			return m_CtlGateway;
		}

        #endregion


        #region Key Management

		/// <summary>
		/// Makes the key management service status label, text box and button visible.
		/// </summary>
		private void initKeyManagement()
		{
			label106.Visible = true;
			txtDiagKeyManagementService.Visible = true;
			btnStatusKeyManagementService.Visible = true;
		}

        #endregion


        #region SSL Ciphers

		/// <summary>
		/// Moves the current SSL cipher one place up in the table's order. When MoveUp reports a
		/// change, the grid is re-sorted ascending on the sort column so the rows show the new
		/// order. The current cell then follows the moved row; for example, a row at index 3 ends
		/// up current at index 2.
		/// </summary>
		private void btnSSLCipherUp_Click(object sender, System.EventArgs e)
		{
			if(dgSSLCiphers.RowCount > 0)
			{
				int crow = dgSSLCiphers.CurrentCell.RowIndex;
				if(cipherDataSet.CipherDataTable.MoveUp(crow))
				{
					dgSSLCiphers.Sort(colDGVCiphersSortColumn, ListSortDirection.Ascending);
					dgSSLCiphers.CurrentCell =
						dgSSLCiphers[dgSSLCiphers.CurrentCell.ColumnIndex,
						crow - 1];
				}
			}
		}
		
		/// <summary>
		/// Mirror of btnSSLCipherUp_Click: after a successful MoveDown the grid is re-sorted and
		/// the current cell moves to crow + 1.
		/// </summary>
		private void btnSSLCipherDown_Click(object sender, System.EventArgs e)
		{
			if(dgSSLCiphers.RowCount > 0)
			{
				int crow = dgSSLCiphers.CurrentCell.RowIndex;
				if(cipherDataSet.CipherDataTable.MoveDown(crow))
				{
					dgSSLCiphers.Sort(colDGVCiphersSortColumn, ListSortDirection.Ascending);
					dgSSLCiphers.CurrentCell =
						dgSSLCiphers[dgSSLCiphers.CurrentCell.ColumnIndex,
						crow + 1];
				}
			}
		}
		
		/// <summary>
		/// Toggles a cipher's enabled checkbox by hand when the current cell is a checkbox cell,
		/// reading column 0 of the current row. Unchecking is refused with a message when it would
		/// leave the table with no enabled entry, so at least one always stays enabled. A
		/// successful toggle enables btnApply. The description text only fills in the warning
		/// message.
		/// </summary>
		private void HandleCipherCellContentClick(object sender, CipherDataSet dataset,
            string description)
		{
			DataGridView dgv = (DataGridView) sender;
			
			if(dgv.CurrentCell.GetType() ==
				typeof(DataGridViewCheckBoxCell))
			{
				DataGridViewCheckBoxCell cell =
					(DataGridViewCheckBoxCell) dgv.Rows[
					dgv.CurrentRow.Index].Cells[0];
				// The value is read before the change, so true here means the click is an attempt
				// to disable this entry.
				bool currentValue = (bool) cell.Value;
				if(currentValue &&
					1 == dataset.CipherDataTable.
					CountEnabledCiphers())
				{
					MessageBox.Show("You must leave at least one " +
						description +	" enabled.", "Configuration Error",
						MessageBoxButtons.OK,
						MessageBoxIcon.Exclamation);
				}
				else
				{
					cell.Value = !currentValue;
					btnApply.Enabled = true;
				}
			}
		}

		private void dgSSLCiphers_CellContentClick(object sender,
			System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			HandleCipherCellContentClick(sender, cipherDataSet, "cipher suite");
		}

        #endregion


        #region SSL Versions

		/// <summary>
		/// Copies all five protocol checkboxes into m_Config at once, raises m_SSLVersionsChanged
		/// and calls CheckConfigAltered; it is skipped while m_DuringLoad is set.
		/// </summary>
		public void StoreSSLVersions()
		{
			if(!m_DuringLoad)
			{
				m_Config.SSL20 = cbSSL20.Checked;
				m_Config.SSL30 = cbSSL30.Checked;
				m_Config.TLS10 = cbTLS10.Checked;
				m_Config.TLS11 = cbTLS11.Checked;
				m_Config.TLS12 = cbTLS12.Checked;
				m_SSLVersionsChanged = true;
				CheckConfigAltered();
			}
		}

		private bool AllSSLVersionsDisabled()
		{
			return !cbSSL20.Checked && !cbSSL30.Checked && !cbTLS10.Checked &&
				!cbTLS11.Checked && !cbTLS12.Checked;
		}

		/// <summary>
		/// Shows a warning when no SSL/TLS version checkbox is checked and returns whether that is
		/// so, for the CheckedChanged handlers to act on.
		/// </summary>
		private bool ComplainIfAllSSLVersionsDisabled()
		{
			bool allDisabled = AllSSLVersionsDisabled();
			if(allDisabled)
			{
				MessageBox.Show("You must leave at least one SSL version enabled.",
					"Configuration Error",
					MessageBoxButtons.OK,
					MessageBoxIcon.Exclamation);
			}
			return allDisabled;
		}

		/// <summary>
		/// If this change left every version unchecked, the box is checked again. That fires this
		/// handler a second time, now with one version enabled, and that pass stores the versions.
		/// The four handlers below follow the same pattern.
		/// </summary>
		private void cbSSL20_CheckedChanged(object sender, System.EventArgs e)
		{
			if(ComplainIfAllSSLVersionsDisabled())
			{
				cbSSL20.Checked = true;
			}
			else
			{
				StoreSSLVersions();
			}
		}

		private void cbSSL30_CheckedChanged(object sender, System.EventArgs e)
		{
			if(ComplainIfAllSSLVersionsDisabled())
			{
				cbSSL30.Checked = true;
			}
			else
			{
				StoreSSLVersions();
			}
		}

		private void cbTLS10_CheckedChanged(object sender, System.EventArgs e)
		{
			if(ComplainIfAllSSLVersionsDisabled())
			{
				cbTLS10.Checked = true;
			}
			else
			{
				StoreSSLVersions();
			}
		}

		private void cbTLS11_CheckedChanged(object sender, System.EventArgs e)
		{
			if(ComplainIfAllSSLVersionsDisabled())
			{
				cbTLS11.Checked = true;
			}
			else
			{
				StoreSSLVersions();
			}
		}

		private void cbTLS12_CheckedChanged(object sender, System.EventArgs e)
		{
			if(ComplainIfAllSSLVersionsDisabled())
			{
				cbTLS12.Checked = true;
			}
			else
			{
				StoreSSLVersions();
			}
		}

        #endregion


        #region SSH Ciphers

		/// <summary>
		/// Same reorder pattern as the SSL cipher buttons, applied to the SSH cipher table and
		/// grid.
		/// </summary>
		private void btnSSHCipherUp_Click(object sender, System.EventArgs e)
		{
			if (dgSSHCiphers.RowCount > 0)
			{
				int crow = dgSSHCiphers.CurrentCell.RowIndex;
				if (sshCiphersCipherDataSet.CipherDataTable.MoveUp(crow))
				{
					dgSSHCiphers.Sort(colSSHCipherdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHCiphers.CurrentCell =
						dgSSHCiphers[dgSSHCiphers.CurrentCell.ColumnIndex,
						crow - 1];
				}
			}
		}

		private void btnSSHCipherDown_Click(object sender, System.EventArgs e)
		{
			if (dgSSHCiphers.RowCount > 0)
			{
				int crow = dgSSHCiphers.CurrentCell.RowIndex;
				if (sshCiphersCipherDataSet.CipherDataTable.MoveDown(crow))
				{
					dgSSHCiphers.Sort(colSSHCipherdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHCiphers.CurrentCell =
						dgSSHCiphers[dgSSHCiphers.CurrentCell.ColumnIndex,
						crow + 1];
				}
			}
		}

		/// <summary>
		/// Same reorder pattern, applied to the SSH hash function table and grid.
		/// </summary>
		private void btnSSHHashFunctionUp_Click(object sender, System.EventArgs e)
		{
			if (dgSSHHashFunctions.RowCount > 0)
			{
				int crow = dgSSHHashFunctions.CurrentCell.RowIndex;
				if (sshHashCipherDataSet.CipherDataTable.MoveUp(crow))
				{
					dgSSHHashFunctions.Sort(sshHashdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHHashFunctions.CurrentCell =
						dgSSHHashFunctions[dgSSHHashFunctions.CurrentCell.ColumnIndex,
						crow - 1];
				}
			}
		}

		private void btnSSHHashFunctionDown_Click(object sender, System.EventArgs e)
		{
			if (dgSSHHashFunctions.RowCount > 0)
			{
				int crow = dgSSHHashFunctions.CurrentCell.RowIndex;
				if (sshHashCipherDataSet.CipherDataTable.MoveDown(crow))
				{
					dgSSHHashFunctions.Sort(sshHashdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHHashFunctions.CurrentCell =
						dgSSHHashFunctions[dgSSHHashFunctions.CurrentCell.ColumnIndex,
						crow + 1];
				}
			}
		}

		/// <summary>
		/// Same reorder pattern, applied to the SSH key exchange table and grid.
		/// </summary>
		private void btnSSHKexAlgUp_Click(object sender, System.EventArgs e)
		{
			if (dgSSHKexAlgs.RowCount > 0)
			{
				int crow = dgSSHKexAlgs.CurrentCell.RowIndex;
				if (sshKexCipherDataSet.CipherDataTable.MoveUp(crow))
				{
					dgSSHKexAlgs.Sort(colSSHKexdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHKexAlgs.CurrentCell =
						dgSSHKexAlgs[dgSSHKexAlgs.CurrentCell.ColumnIndex,
						crow - 1];
				}
			}
		}

		private void btnSSHKexAlgDown_Click(object sender, System.EventArgs e)
		{
			if (dgSSHKexAlgs.RowCount > 0)
			{
				int crow = dgSSHKexAlgs.CurrentCell.RowIndex;
				if (sshKexCipherDataSet.CipherDataTable.MoveDown(crow))
				{
					dgSSHKexAlgs.Sort(colSSHKexdataGridViewTextBoxSortColumn, ListSortDirection.Ascending);
					dgSSHKexAlgs.CurrentCell =
						dgSSHKexAlgs[dgSSHKexAlgs.CurrentCell.ColumnIndex,
						crow + 1];
				}
			}
		}
		
		/// <summary>
		/// Each SSH grid passes its own dataset and a noun for the "at least one enabled" warning.
		/// </summary>
		private void dgSSHCiphers_CellContentClick(object sender,
			System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			HandleCipherCellContentClick(sender, sshCiphersCipherDataSet, "cipher");
		}

		private void dgSSHHashFunctions_CellContentClick(object sender,
			System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			HandleCipherCellContentClick(sender, sshHashCipherDataSet, "hash function");
		}

		private void dgSSHKexAlgs_CellContentClick(object sender,
			System.Windows.Forms.DataGridViewCellEventArgs e)
		{
			HandleCipherCellContentClick(sender, sshKexCipherDataSet, "kex algorithm");
		}

		/// <summary>
		/// Any change to a row in the SSH cipher table, whether its checkbox or its order, writes
		/// the enabled list back to m_Config through StoreSSHCiphers.
		/// </summary>
		private void SSHCiphers_CipherDataTable_RowChanged(object sender,
			System.Data.DataRowChangeEventArgs e)
		{
			StoreSSHCiphers();
		}
		
		private void SSHHashFunctions_CipherDataTable_RowChanged(object sender,
			System.Data.DataRowChangeEventArgs e)
		{
			StoreSSHHashFunctions();
		}
		
		private void SSHKexAlgs_CipherDataTable_RowChanged(object sender,
			System.Data.DataRowChangeEventArgs e)
		{
			StoreSSHKexAlgs();
		}

        #endregion


        #region Email

		/// <summary>
		/// The email handlers copy each field into m_Config as typed; the port is stored as text,
		/// without parsing here.
		/// </summary>
		private void txtEmailServerAccount_TextChanged(object sender, EventArgs e)
		{
			if(! m_DuringLoad)
			{
				m_Config.EmailServerAccount = txtEmailServerAccount.Text;
				CheckConfigAltered();
			}
		}

		private void txtEmailServerPwd_TextChanged(object sender, EventArgs e)
		{
			if(! m_DuringLoad)
			{
				m_Config.EmailServerPwd = txtEmailServerPwd.Text;
				CheckConfigAltered();
			}
		}

		private void cbEmailServerSSL_CheckedChanged(object sender, EventArgs e)
		{
			if(! m_DuringLoad)
			{
				m_Config.EmailServerSSL = cbEmailServerSSL.Checked;
				CheckConfigAltered();
			}
		}

		private void cbEmailServerIgnoreCertErrors_CheckedChanged(object sender, EventArgs e)
		{
			if(! m_DuringLoad)
			{
				m_Config.EmailServerIgnoreCertErrors = cbEmailServerIgnoreCertErrors.Checked;
				CheckConfigAltered();
			}
		}

		private void txtEmailPort_TextChanged(object sender, EventArgs e)
		{
			if(! m_DuringLoad)
			{
				m_Config.EmailServerPort = txtEmailPort.Text;
				CheckConfigAltered();
			}
		}
	
	    #endregion Email

        #region Azure Blob Handlers

        /// <summary>
        /// Both radio buttons raise CheckedChanged on a switch. Only the newly checked one sets
        /// FilesystemType, while both re-apply EnableAzureBlobControls from the Azure button's
        /// state, so the controls match whichever handler runs last.
        /// </summary>
        private void radioButtonWindows_CheckedChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				if (radioButtonWindows.Checked)
				{
					m_Config.FilesystemType = FilesystemTypes.Windows;
				}
				EnableAzureBlobControls(radioButtonAzureBlobs.Checked);
				CheckConfigAltered();
			}
		}

		private void radioButtonAzureBlobs_CheckedChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				if (radioButtonAzureBlobs.Checked)
				{
					m_Config.FilesystemType = FilesystemTypes.AzureStorageData;
				}
				EnableAzureBlobControls(radioButtonAzureBlobs.Checked);
				CheckConfigAltered();
			}
		}

		private void textBoxAzureStorageAccount_TextChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				m_Config.AzureBlobAccount = textBoxAzureStorageAccount.Text;
				CheckConfigAltered();
			}
		}

		/// <summary>
		/// The account key is copied into m_Config as it is typed, like the account and container
		/// names.
		/// </summary>
		private void textBoxAzureKey_TextChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				m_Config.AzureBlobKey = textBoxAzureKey.Text;
				CheckConfigAltered();
			}
		}
		
		private void textBoxAzureContainer_TextChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				m_Config.AzureBlobContainer = textBoxAzureContainer.Text;
				CheckConfigAltered();
			}
		}

		/// <summary>
		/// Opens a non-modal TestingWindow owned by this form and starts an Azure blob access test.
		/// The test uses the current text box values rather than m_Config, so the settings can be
		/// checked before they are applied.
		/// </summary>
		private void buttonTest_Click(object sender, EventArgs e)
		{
			TestingWindow tw = new TestingWindow();
			tw.Show(this);	// Nope, it's not modal. Just wait.
			ConfigTestAzureBlob test = new ConfigTestAzureBlob(
				textBoxAzureStorageAccount.Text,
				textBoxAzureKey.Text,
				textBoxAzureContainer.Text,
				"Testing Azure storage access...");
			tw.StartTest(test);
		}

        #endregion Azure Blob Handlers

        #region Gateway

        /// <summary>
        /// The chained assignment evaluates right to left, so the gateway checkbox state is copied
        /// into every listed control's Enabled and into m_Config.GatewayEnabled. Each tunnel port
        /// box then needs both the gateway and its own protocol checkbox to be enabled.
        /// </summary>
        private void cbGatewayEnable_CheckedChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			// The three protocol checkboxes are in this chain, so turning the gateway off greys
			// them out as well.
			m_Config.GatewayEnabled = txtGatewayServerPort.Enabled = txtGatewayHostname.Enabled = btnGatewayResetHostKeys.Enabled = txtGatewaySshKey.Enabled = btnGatewaySshViewKey.Enabled = btnGatewaySshGenerateKey.Enabled = cbSshEnable.Enabled = cbHttpsEnable.Enabled = cbFtpEnable.Enabled = cbGatewayEnable.Checked;

			// With the gateway off, all tunnel port boxes are disabled whatever the protocol
			// checkboxes say.
			if (! cbGatewayEnable.Checked)
			{
				txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = txtHTTPSTransferTunnelPort.Enabled = txtFTPTunnelPort.Enabled = txtSSHTunnelPort.Enabled = false;
			}
			else
			{
				txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = txtHTTPSTransferTunnelPort.Enabled = cbHttpsEnable.Checked;
				txtSSHTunnelPort.Enabled = cbSshEnable.Checked;
				txtFTPTunnelPort.Enabled = cbFtpEnable.Checked;
			}

			m_GatewaySettingsChanged = true;
			// m_GatewayEnabledChanged is raised only here, next to the general gateway settings
			// flag.
			m_GatewayEnabledChanged = true;
			CheckConfigAltered();
		}

		private void txtGatewayHostname_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayHostName = txtGatewayHostname.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void txtGatewayServerPort_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewaySSHPort = txtGatewayServerPort.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void cbHttpsEnable_CheckedChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			// Enables the HTTPS port range and transfer tunnel boxes together with the HTTPS flag
			// in m_Config.
			m_Config.GatewayHTTPSEnabled = txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = txtHTTPSTransferTunnelPort.Enabled = cbHttpsEnable.Checked;

			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void txtHTTPSPortRangeStart_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayTunnelHTTPSPortRangeStart = txtHTTPSPortRangeStart.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();			
		}

		private void txtHTTPSPortRangeEnd_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayTunnelHTTPSPortRangeEnd = txtHTTPSPortRangeEnd.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void txtHTTPSTransferTunnelPort_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayTunnelHTTPSTransferPort = txtHTTPSTransferTunnelPort.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void cbFtpEnable_CheckedChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			// The FTP tunnel port box follows the FTP checkbox, and so does the FTP flag in
			// m_Config.
			m_Config.GatewayFTPEnabled = txtFTPTunnelPort.Enabled = cbFtpEnable.Checked;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void txtFTPTunnelPort_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayTunnelFTPPort = txtFTPTunnelPort.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void cbSshEnable_CheckedChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			// The SSH tunnel port box follows the SSH checkbox, and so does the SSH flag in
			// m_Config.
			m_Config.GatewaySSHEnabled = txtSSHTunnelPort.Enabled = cbSshEnable.Checked;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		private void txtSSHTunnelPort_TextChanged(object sender, EventArgs e)
		{
			if (m_DuringLoad)
				return;

			m_Config.GatewayTunnelSSHPort = txtSSHTunnelPort.Text;
			m_GatewaySettingsChanged = true;
			CheckConfigAltered();
		}

		/// <summary>
		/// Shows the public key derived from the stored private key, which is empty when none has
		/// been generated yet.
		/// </summary>
		private void btnGatewaySshViewKey_Click(object sender, EventArgs e)
		{
			SSHKeyView svk = new SSHKeyView(GetGatewayPublicKey(), "", "");
			svk.ShowDialog(this);
		}

		/// <summary>
		/// Derives the public key from m_Config.GatewaySshPrivateKey, returning an empty string
		/// when no private key is stored.
		/// </summary>
		private string GetGatewayPublicKey()
		{
			if ( !String.IsNullOrEmpty(m_Config.GatewaySshPrivateKey))
				return ValvoVex.Net.Ssh.KeyUtility.GetPublicKeyFromPrivateKey(m_Config.GatewaySshPrivateKey, string.Empty);

			return string.Empty;
		}

		/// <summary>
		/// Generates a new gateway private key, stores it in m_Config, shows its fingerprint in
		/// txtGatewaySshKey, then shows the public key to copy. Confirmation is asked only when a
		/// key already exists, because the || skips the dialog for an empty key. The button is
		/// disabled for the whole run and re-enabled afterwards, whether or not the user confirmed.
		/// </summary>
		private void btnGatewaySshGenerateKey_Click(object sender, EventArgs e)
		{
			btnGatewaySshGenerateKey.Enabled = false;

			bool ok = String.IsNullOrEmpty(m_Config.GatewaySshPrivateKey) || MessageBox.Show("Changing the Gateway SSH Authentication Key" +
				" requires copying the newly-generated public key to the ValvoVex Gateway server, then restarting" +
				" the Gateway SSH Tunnel Management Service (the start/stop controls are on the Status tab).\n\n" +
				"The tunnel service will not be able to connect to the ValvoVex Gateway server until these steps are complete.\n\n" +
				"Are you sure you want to change the Gateway SSH Authentication Key?",
				"Confirm Change SSH Key", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK;

			if (ok)
			{
				this.Cursor = Cursors.WaitCursor;

				// Create new key
				String privateKey = ValvoVex.Net.Ssh.KeyUtility.CreatePrivateKey();

				m_Config.GatewaySshPrivateKey = privateKey;
				m_GatewaySettingsChanged = true;
				CheckConfigAltered();		
				// The text box shows only the fingerprint; the private key itself stays in
				// m_Config.
				txtGatewaySshKey.Text = ValvoVex.Net.Ssh.KeyUtility.GetFingerprintFromPrivateKey(privateKey);

				this.Cursor = Cursors.Default;

				// Display the public key in a window with a copy-to-clipboard button,
				// and also explain what to do with it.
				SSHKeyView svk = new SSHKeyView(GetGatewayPublicKey(), "", 
					"Copy this public key to your ValvoVex Gateway server, then restart the" +
					" Gateway SSH Tunnel Management Service running on the ValvoVex Transfer system.");
				svk.ShowDialog(this);
			}

			btnGatewaySshGenerateKey.Enabled = true;
		}

		private void btnGatewayResetHostKeys_Click(object sender, EventArgs e)
		{
			if (MessageBox.Show("Resetting Gateway SSH Server host keys will cause the Gateway SSH Tunnel Management" +
				" Service to accept the next host key it receives from each Gateway server it connects to. It will save that" + 
				" key and use it to validate subsequent connections.\n\n" +
				"Are you sure you want to reset host keys?",
				"Confirm Reset Host Keys", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK)
			{
				// Clearing the stored fingerprint is the whole reset; the change is marked as a
				// gateway setting change so it is applied with the others.
				m_Config.GatewayHostKeyFingerprint = string.Empty;
				m_GatewaySettingsChanged = true;
				CheckConfigAltered();			
			}
		}

        #endregion
    }
}
