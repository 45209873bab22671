/*
 * Handles user edits on the FTP, SSH, miscellaneous, service and webfarm-status parts of the main
 * configuration form. Most handlers copy a control's value, or a snapshot of a whole grid table
 * taken through QueryData, into the shared m_Config object. They then set whichever restart flag
 * the setting needs (m_SSHNeedsRestart, m_FTPNeedsRestart, m_AllNeedsRestart or
 * m_FTPPassivePortChanged) and call CheckConfigAltered. Handlers that write m_Config from change
 * events return early while m_DuringLoad is set, so filling controls from the configuration is not
 * counted as an edit. Grid rows are added, edited and removed through modal editor dialogs that
 * work on bound typed data tables, and a timer refreshes and styles the webfarm node status grid.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using System;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;

namespace ValvoVex.DMZ.ConfigTool
{
	/// <summary>
	/// Summary description for MainWindow.
	/// </summary>
	public partial class MainWindow : Form
	{

		#region Handlers

		/// <summary>
		/// Toggles the WLBS service through HandleServiceStartStop, passing a stop action and a
		/// start action. WLBSUtility reports failure as a false return, so each action throws
		/// instead. Because the actions return nothing, a failed stop or start would otherwise go
		/// unseen by the caller.
		/// </summary>
		private void btnStatusWLBS_Click(object sender, System.EventArgs e)
		{
			HandleServiceStartStop(this.btnStatusWLBS,
				new Action(() =>
				{
					if (!WLBSUtility.StopWLBS()) throw new Exception("WLBS service did not stop.");
				}),
				new Action(() =>
				{
					if (!WLBSUtility.StartWLBS()) throw new Exception("WLBS service did not start.");
				}),
				"");
		} // btnStatusWLBS_Click()

		private void btnStatusGateway_Click(object sender, System.EventArgs e)
		{
			// Uses the overload that takes a DMZServices value, so no custom stop and start
			// actions are needed here.
			HandleServiceStartStop(DMZServices.Gateway, this.btnStatusGateway, "");
		} // btnStatusGateway_Click()

		private void txtMiscRetention_TextChanged(object sender, System.EventArgs e)
		{
			// Setting a TextBox's Text while the form loads raises TextChanged too. Returning here
			// keeps loaded values from being written back and from marking the configuration as
			// altered.
			if (m_DuringLoad) return;
			// Stored as raw text with no parsing here. Unlike the SSH and FTP fields, the
			// miscellaneous settings set no restart flag.
			m_Config.MiscStatRetention = txtMiscRetention.Text;
			CheckConfigAltered();
		} // txtMiscRetention_TextChanged

		private void txtMiscInterval_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			m_Config.MiscStatInterval = txtMiscInterval.Text;
			CheckConfigAltered();
		} // txtMiscInterval_TextChanged

		private void txtMiscSkipCount_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			m_Config.MiscStatSkipCount = txtMiscSkipCount.Text;
			CheckConfigAltered();
		} // txtMiscSkipCount_TextChanged

		private void txtMiscIgnoreDNS_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			// Also reached indirectly when btnMiscIgnoreDNS_Click writes the IP list editor's
			// result into this text box.
			m_Config.MiscIPMasks = txtMiscIgnoreDNS.Text;
			CheckConfigAltered();
		} // txtMiscIgnoreDNS_TextChanged

		private void txtMiscSessionTimeout_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			m_Config.MiscMaxTimeout = txtMiscSessionTimeout.Text;
			CheckConfigAltered();
		} // txtMiscSessionTimeout_TextChanged

		private void txtMiscHTTPDataTimeout_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			m_Config.MiscHTTPDataTimeout = txtMiscHTTPDataTimeout.Text;
			CheckConfigAltered();
		} // txtMiscHTTPDataTimeout_TextChanged

		private void txtMiscDiskLow_TextChanged(object sender, System.EventArgs e)
		{
			if (m_DuringLoad) return;
			m_Config.MiscMinDiskSpace = txtMiscDiskLow.Text;
			CheckConfigAltered();
		} // txtMiscDiskLow_TextChanged

		private void btnSSHView_Click(object sender, System.EventArgs e)
		{
			// Shows the public key in both of the formats held by the configuration. The dialog is
			// modal and owned by this window.
			SSHKeyView keyView = new SSHKeyView(m_Config.SSHPublicKeyOpenSSHFormat, m_Config.SSHPublicKeySSH2Format, "");
			keyView.ShowDialog(this);
		} // btnSSHView_Click

		private void txtSSHKey_TextChanged(object sender, System.EventArgs e)
		{

		} // txtSSHKey_TextChanged

		private void txtSSHPort_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: SSH Port
			if (m_DuringLoad) return;
			// Any change to the SSH listening port requires an SSH restart, so the flag is set on
			// every keystroke that changes the text.
			m_Config.SSHPort = txtSSHPort.Text;
			m_SSHNeedsRestart = true;
			CheckConfigAltered();
		} // txtSSHPort_TextChanged

		private void txtSSHBindIP_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: SSH Bind to IP
			if (m_DuringLoad) return;
			m_Config.SSHAddress = txtSSHBindIP.Text;
			m_SSHNeedsRestart = true;
			CheckConfigAltered();
		} // txtSSHBindIP_TextChanged

		/// <summary>
		/// Replaces the whole SSHServerKeys setting with a fresh snapshot of the ServerKeys table
		/// rather than applying just the changed cell. Public so code outside these handlers can
		/// push the table after changing it.
		/// </summary>
		public void StoreSSHServerKeys()
		{
			if (m_DuringLoad) return;
			m_Config.SSHServerKeys = sshAltBindings1.ServerKeys.QueryData();
			m_SSHNeedsRestart = true;
			CheckConfigAltered();
		} // StoreSSHServerKeys

		/// <summary>
		/// Every cell edit in the server key grid pushes the full table back into the
		/// configuration.
		/// </summary>
		private void dgSSHServerKeys_CellValueChanged(object sender, DataGridViewCellEventArgs e)
		{
			this.StoreSSHServerKeys();
		} // dgSSHServerKeys_CellValueChanged

		/// <summary>
		/// Same snapshot pattern as StoreSSHServerKeys, but for the AlternativeBindings table. It
		/// also marks SSH for restart.
		/// </summary>
		public void StoreAltSSHBindings()
		{
			if (m_DuringLoad) return;
			m_Config.SSHAltBindings = sshAltBindings1.AlternativeBindings.QueryData();
			m_SSHNeedsRestart = true;
			CheckConfigAltered();
		} // StoreAltSSHBindings

		private void dgSSHAltBindings_CellValueChanged(object sender, DataGridViewCellEventArgs e)
		{
			this.StoreAltSSHBindings();
		} // dgSSHAltBindings_CellValueChanged

		#region FTP Certs - General

		private void btnFTPDefaultCert_Click(object sender, System.EventArgs e)
		{
			// Finds the certificate store row matching the configured default issuer and serial
			// number. The selector dialog receives that row as the current choice.
			int index = ftpCertificates1.CertificateStore.FindID(
				m_Config.FTPCertDefaultIssuer, m_Config.FTPCertDefaultSerial);
			FTPCertificates.CertificateStoreRow rowCert =
				ftpCertificates1.CertificateStore.FindByID(index);
			using (CertSelector frm = new CertSelector(ftpCertificates1, rowCert))
			{
				// Nothing is changed on cancel. On OK the issuer and serial identify the
				// certificate in the configuration, while the text box only shows its subject
				// name.
				if (frm.ShowDialog() == DialogResult.OK)
				{
					m_Config.FTPCertDefaultIssuer = frm.SelectedDataRow.Issuer;
					m_Config.FTPCertDefaultSerial = frm.SelectedDataRow.SerialNumber;
					txtFTPDefaultCert.Text = frm.SelectedDataRow.SubjectName;
					// RESTART: FTP Default Certificate
					m_FTPNeedsRestart = true;
					CheckConfigAltered();
				}
			}
		} // btnFTPDefaultCert_Click

		#endregion
		#region FTP Certs - Alternate Certificates

		/// <summary>
		/// Snapshots the alternative certificate table into the configuration. Any change to it
		/// requires an FTP restart.
		/// </summary>
		private void StoreAltFTPCerts()
		{
			if (m_DuringLoad) return;
			m_Config.FTPCertAlt = ftpCertificates1.AlternativeCertificates.QueryData();
			// RESTART: FTP Alternative Certificates
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // StoreAltFTPCerts()

		private void dgFTPCertsAlt_CellValueChanged(object sender, DataGridViewCellEventArgs e)
		{
			StoreAltFTPCerts();
		} // dgFTPCertsAlt_CellValueChanged

		#endregion
		#region FTP Certs - Passive IP NAT

		/// <summary>
		/// The NAT map for passive mode is saved without setting an FTP restart flag, unlike the
		/// non-secure address map below.
		/// </summary>
		public void StoreNATAddressMap()
		{
			if (m_DuringLoad) return;
			m_Config.NATAddressMap = natForPassive1.AddressMap.QueryData();
			CheckConfigAltered();
		} // StoreNATAddressMap()

		public void StoreNonSecureMap()
		{
			if (m_DuringLoad) return;
			m_Config.NonSecureMap = ftpNonSecure1.AddressMap.QueryData();
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // StoreNonSecureMap()

		private void btnFTPIPNATUp_Click(object sender, System.EventArgs e)
		{
			// The RowCount check avoids reading the current cell of an empty grid.
			if (dgFTPNAT.RowCount > 0)
			{
				int index = dgFTPNAT.CurrentCell.RowIndex;
				// MoveUp returns false when the row cannot move, for example when it is already
				// first. The grid is then left untouched.
				if (natForPassive1.AddressMap.MoveUp(index))
				{
					// Re-sorting on the order column makes the grid show the new position. The
					// current cell then moves to index - 1 so the selection follows the moved row.
					// Example: row 3 moves up, the sort places it at 2, and the cell at row 2
					// becomes current.
					dgFTPNAT.Sort(colFTPNATSortColumn, ListSortDirection.Ascending);
					dgFTPNAT.CurrentCell = dgFTPNAT[dgFTPNAT.CurrentCell.ColumnIndex, index - 1];
				}
			}
		} // btnFTPIPNATUp_Click

		private void btnFTPIPNATDown_Click(object sender, System.EventArgs e)
		{
			if (dgFTPNAT.RowCount > 0)
			{
				int index = dgFTPNAT.CurrentCell.RowIndex;
				// Mirror of the up button: a successful MoveDown re-sorts the grid and places the
				// current cell at index + 1.
				if (natForPassive1.AddressMap.MoveDown(index))
				{
					dgFTPNAT.Sort(colFTPNATSortColumn, ListSortDirection.Ascending);
					dgFTPNAT.CurrentCell = dgFTPNAT[dgFTPNAT.CurrentCell.ColumnIndex, index + 1];
				}
			}
		} // btnFTPIPNATDown_Click

		private void btnPathsFilesAdvanced_Click(object sender, System.EventArgs e)
		{
			var unc = string.Empty;

			// Only a path beginning with two backslashes, a UNC path, is offered to the dialog. A
			// local path such as C:\data starts the dialog with an empty UNC field.
			if (m_Config.PathFiles.StartsWith(@"\\"))
				unc = m_Config.PathFiles;

			using (UNCConfig frm = new UNCConfig(unc,
				m_Config.PathFilesUsername,
				m_Config.PathFilesPassword))
			{
				if (frm.ShowDialog() == DialogResult.OK)
				{
					// Check for UNC change
					if (!unc.Equals(frm.UNC))
					{
						// Writes the new UNC both to the configuration and to the path text box in
						// one chained assignment.
						m_Config.PathFiles = txtPathFiles.Text = frm.UNC;
						m_AllNeedsRestart = true;
					}

					// Check for username change
					if (!m_Config.PathFilesUsername.Equals(frm.Username))
					{
						m_Config.PathFilesUsername = frm.Username;
						m_AllNeedsRestart = true;
					}

					// Check for password change
					if (!m_Config.PathFilesPassword.Equals(frm.Password))
					{
						m_Config.PathFilesPassword = frm.Password;
						m_AllNeedsRestart = true;
					}

					CheckConfigAltered();
				}
			}
		} // btnPathsFilesAdvanced_Click

		/// <summary>
		/// Every edit to a NAT grid cell saves the whole address map.
		/// </summary>
		private void dgFTPNAT_CellValueChanged(object sender, DataGridViewCellEventArgs e)
		{
			this.StoreNATAddressMap();
		} // dgFTPNAT_CellValueChanged

		#endregion
		#region FTP Certs - Allow Non-Secure

		private void dgFTPNonSecure_CellValueChanged(object sender, DataGridViewCellEventArgs e)
		{
			this.StoreNonSecureMap();
		} // dgFTPNonSecure_CellValueChanged

		private void btnFTPIPNSecureUp_Click(object sender, System.EventArgs e)
		{
			// Same move-and-reselect logic as the NAT buttons, applied to the non-secure address
			// grid and its own sort column.
			if (dgFTPNonSecure.RowCount > 0)
			{
				int index = dgFTPNonSecure.CurrentCell.RowIndex;
				if (ftpNonSecure1.AddressMap.MoveUp(index))
				{
					dgFTPNonSecure.Sort(colFTPNSSortColumn, ListSortDirection.Ascending);
					dgFTPNonSecure.CurrentCell = dgFTPNonSecure[dgFTPNonSecure.CurrentCell.ColumnIndex, index - 1];
				}
			}
		} // btnFTPIPNSecureUp_Click

		private void btnFTPIPNSecureDown_Click(object sender, System.EventArgs e)
		{
			if (dgFTPNonSecure.RowCount > 0)
			{
				int index = dgFTPNonSecure.CurrentCell.RowIndex;
				if (ftpNonSecure1.AddressMap.MoveDown(index))
				{
					dgFTPNonSecure.Sort(colFTPNSSortColumn, ListSortDirection.Ascending);
					dgFTPNonSecure.CurrentCell = dgFTPNonSecure[dgFTPNonSecure.CurrentCell.ColumnIndex, index + 1];
				}
			}
		} // btnFTPIPNSecureDown_Click

		private void cbFTPIPNSecureEnabled_CheckedChanged(object sender, EventArgs e)
		{
			// Only user changes touch the configuration. The UI-state line at the end still runs
			// during load, so the dependent controls match the loaded checkbox.
			if (!m_DuringLoad)
			{
				if (cbFTPIPNSecureEnabled.Checked)
				{
					const string strMessage =
						"Checking this box will allow non-secure transfers.\r\n" +
						"Are you sure you want to do this?";
					// Asks for confirmation only when the box becomes checked; unchecking needs
					// none. Answering No unchecks it, which raises this handler again. That nested
					// call finds the value equal to the configuration and just disables the
					// dependent controls.
					DialogResult response = MessageBox.Show(strMessage, "Enable Non-Secure",
						MessageBoxButtons.YesNo, MessageBoxIcon.Warning);
					if (response == DialogResult.No)
					{
						cbFTPIPNSecureEnabled.Checked = false;
					}
				}
				// Comparing with the stored value means a declined confirmation, which leaves the
				// box back at its configured state, flags no restart.
				if (cbFTPIPNSecureEnabled.Checked != m_Config.AllowNonSecure)
				{
					// RESTART: FTP Allow Non-Secure
					m_Config.AllowNonSecure = cbFTPIPNSecureEnabled.Checked;
					m_FTPNeedsRestart = true;
					CheckConfigAltered();
				}
			}

			// handle UI states
			dgFTPNonSecure.Enabled = btnFTPNonSecureAdd.Enabled = btnFTPNonSecureEdit.Enabled = btnFTPNonSecureRemove.Enabled = btnFTPIPNSecureUp.Enabled = btnFTPIPNSecureDown.Enabled = cbNATNonSecureFTP.Enabled = cbFTPIPNSecureEnabled.Checked;
		}

		private void cbNATNonSecureFTP_CheckedChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				// Applying NAT to non-secure transfers takes effect only after an FTP restart.
				m_Config.NATNonSecure = cbNATNonSecureFTP.Checked;
				// RESTART: FTP Apply NAT to Non-Secure
				m_FTPNeedsRestart = true;
				CheckConfigAltered();
			}
		}

		#endregion
		#region FTP Ports - Ports

		private void txtFTPPortsExplicit_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Explicit Port
			if (m_DuringLoad) return;
			// Each FTP port field is stored as text and marks FTP for restart. The port number is
			// not checked here.
			m_Config.FTPExplicitPort = txtFTPPortsExplicit.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsExplicit_TextChanged

		private void txtFTPPortsImplicit_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Implicit Port
			if (m_DuringLoad) return;
			m_Config.FTPImplicitPort = txtFTPPortsImplicit.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsImplicit_TextChanged

		private void txtFTPPortsExplicitOptional_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Explicit Optional SSL Port
			if (m_DuringLoad) return;
			m_Config.FTPExplicitPortCert = txtFTPPortsExplicitOptional.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsExplicitOptional_TextChanged

		private void txtFTPPortsImplicitOptional_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Implicit Optional SSL Port
			if (m_DuringLoad) return;
			m_Config.FTPImplicitPortCert = txtFTPPortsImplicitOptional.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsImplicitOptional_TextChanged

		private void txtFTPPortsActive_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Active Port
			if (m_DuringLoad) return;
			m_Config.FTPActiveDataPort = txtFTPPortsActive.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsActive_TextChanged

		private void txtFTPPortsPassiveFrom_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Passive Port Range From & To, and show PASV Ports Changed message
			if (m_DuringLoad) return;
			// Changing either end of the passive port range also sets m_FTPPassivePortChanged,
			// separately from the restart flag.
			m_Config.FTPPassiveDataPortMin = txtFTPPortsPassiveFrom.Text;
			m_FTPNeedsRestart = true;
			m_FTPPassivePortChanged = true;
			CheckConfigAltered();
		} // txtFTPPortsPassiveFrom_TextChanged

		private void txtFTPPortsPassiveTo_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Passive Port Range From & To, and show PASV Ports Changed message
			if (m_DuringLoad) return;
			m_Config.FTPPassiveDataPortMax = txtFTPPortsPassiveTo.Text;
			m_FTPNeedsRestart = true;
			m_FTPPassivePortChanged = true;
			CheckConfigAltered();
		} // txtFTPPortsPassiveTo_TextChanged

		private void txtFTPPortsBindIP_TextChanged(object sender, System.EventArgs e)
		{
			// RESTART: FTP Bind to IP
			if (m_DuringLoad) return;
			m_Config.FTPBindToIP = txtFTPPortsBindIP.Text;
			m_FTPNeedsRestart = true;
			CheckConfigAltered();
		} // txtFTPPortsBindIP_TextChanged

		private void cbFTPPortsEnforcePassiveRange_CheckedChanged(object sender, System.EventArgs e)
		{
			// no restart necessary: FTP Passive Enforce Port Range
			if (m_DuringLoad) return;
			// This setting and the two checkboxes after it update the configuration without
			// setting any restart flag.
			m_Config.FTPEnforcePassivePortRange = cbFTPPortsEnforcePassiveRange.Checked;
			CheckConfigAltered();
		} // cbFTPPortsEnforcePassiveRange_CheckedChanged

		private void cbFTPPortsRequirePassive_CheckedChanged(object sender, EventArgs e)
		{
			// no restart necessary: FTP Require Passive Transfers
			if (m_DuringLoad) return;
			m_Config.FTPRequirePassiveTransfers = cbFTPPortsRequirePassive.Checked;
			CheckConfigAltered();
		}

		private void cbFTPPortsAllowCCC_CheckedChanged(object sender, EventArgs e)
		{
			// no restart necessary: FTP Allow use of CCC Command
			if (m_DuringLoad) return;
			m_Config.FTPAllowCCC = cbFTPPortsAllowCCC.Checked;
			CheckConfigAltered();
		}

		#endregion
		#region Services - Resilience

#pragma warning disable IDE1006 // Naming Styles
		private void btnResilMonitor_Click_1(object sender, EventArgs e)
#pragma warning restore IDE1006 // Naming Styles
		{
			// Launches MIDMZCfg.exe from a ValvoVex folder under Program Files and passes "resil"
			// as the argument.
			ProcessUtility.Run(
				FileUtility.ConcatDirs(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), "ValvoVex", "MIDMZCfg.exe"),
				"resil");
		} // btnResilMonitor_Click()

		#endregion
		#region Miscellaneous - Monitor Command

#pragma warning disable IDE1006 // Naming Styles
		private void button1_Click_1(object sender, EventArgs e)
#pragma warning restore IDE1006 // Naming Styles
		{
			// Starts the same MIDMZCfg.exe as the resilience button, but with no arguments.
			ProcessUtility.Run(
				FileUtility.ConcatDirs(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), "ValvoVex", "MIDMZCfg.exe"),
				string.Empty);
		}

		#endregion
		#region Miscellaneous - Local Network Addresses

		private void btnMiscIgnoreDNS_Click(object sender, System.EventArgs e)
		{
			using (IPListEditor editor = new IPListEditor())
			{
				// The dialog's result is not checked. The text box is updated whenever IPList is
				// non-null afterwards, and its TextChanged handler then copies the list into
				// m_Config.
				editor.IPList = m_Config.MiscIPMasks;
				editor.ShowDialog(this);
				if (editor.IPList != null)
				{
					txtMiscIgnoreDNS.Text = editor.IPList;
				}
			}
		} // btnMiscIgnoreDNS_Click

		#endregion
		#region Database - MS SQL

		private void rdoMSSQLAuthType_Windows_CheckedChanged(object sender, EventArgs e)
		{
			// Windows authentication needs no SQL user name or password, so those fields are
			// disabled. The configuration is not changed here.
			if (rdoMSSQLAuthType_Windows.Checked)
			{
				txtDBMSUser.Enabled = false;
				txtDBMSPass1.Enabled = false;
				txtDBMSPass2.Enabled = false;
			}
			else
			{
				txtDBMSUser.Enabled = true;
				txtDBMSPass1.Enabled = true;
				txtDBMSPass2.Enabled = true;
			}
		} // rdoMSSQLAuthType_Windows_CheckedChanged

		#endregion
		#region FTP Certs handlers by group

		#region FTP Certs - Alternative Certificates Management

		private void btnFTPAltCertAdd_Click(object sender, System.EventArgs e)
		{
			// Passing null as the row makes the editor build a new row. That row is added to the
			// table only on OK.
			using (FTPAltCertEditor editor = new FTPAltCertEditor(ftpCertificates1, null))
			{
				editor.Text = "Add FTP Alternate Certificate";
				if (editor.ShowDialog() == DialogResult.OK)
				{
					ftpCertificates1.AlternativeCertificates.AddAlternativeCertificatesRow(editor.DataRow);
				}
			}
		} // btnFTPAltCertAdd_Click

		private void btnFTPAltCertEdit_Click(object sender, System.EventArgs e)
		{
			// Editing needs exactly one selected row. The editor changes that bound row in place,
			// so the dialog result is not needed.
			if (dgFTPCertsAlt.SelectedRows.Count == 1)
			{
				FTPCertificates.AlternativeCertificatesRow row =
					(FTPCertificates.AlternativeCertificatesRow)
					GetDataRow(dgFTPCertsAlt.SelectedRows[0]);
				using (FTPAltCertEditor editor = new FTPAltCertEditor(ftpCertificates1, row))
				{
					editor.Text = "Edit FTP Alternate Certificate";
					editor.ShowDialog();
				}
			}
			else
			{
				MessageBox.Show("Please select a single row to edit.", "Invalid Selection", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPAltCertEdit_Click

		private void btnFTPAltCertRemove_Click(object sender, System.EventArgs e)
		{
			if (dgFTPCertsAlt.SelectedRows.Count > 0)
			{
				// Walks the selection from last to first. Removing a bound row can drop it from
				// SelectedRows, and a backward walk keeps the indices still to be visited valid.
				for (int count = dgFTPCertsAlt.SelectedRows.Count - 1; count >= 0; count--)
				{
					FTPCertificates.AlternativeCertificatesRow row =
						(FTPCertificates.AlternativeCertificatesRow)
						GetDataRow(dgFTPCertsAlt.SelectedRows[count]);
					ftpCertificates1.AlternativeCertificates.RemoveAlternativeCertificatesRow(row);
				}
			}
			else
			{
				MessageBox.Show("Please select one or more rows to remove.", "No Rows Selected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPAltCertRemove_Click

		/// <summary>
		/// Maps a grid row to the DataRow behind it. This expects the row to be bound through a
		/// DataRowView, as rows of a grid bound to a DataTable are.
		/// </summary>
		private DataRow GetDataRow(DataGridViewRow Row)
		{
			return ((DataRowView)Row.DataBoundItem).Row;
		}

		#endregion
		#region FTPs Certs - NAT Management

		private void btnFTPNATAdd_Click(object sender, System.EventArgs e)
		{
			// Same add pattern as the alternate certificate editor, applied to the passive-mode
			// NAT address map.
			using (FTPNATEditor editor = new FTPNATEditor(natForPassive1, null))
			{
				editor.Text = "Add FTP NAT Mapping";
				if (editor.ShowDialog() == DialogResult.OK)
				{
					natForPassive1.AddressMap.AddAddressMapRow(editor.DataRow);
				}
			}
		} // btnFTPNATAdd_Click

		private void btnFTPNATEdit_Click(object sender, System.EventArgs e)
		{
			// Exactly one row must be selected. The editor works directly on the bound NAT row.
			if (dgFTPNAT.SelectedRows.Count == 1)
			{
				NATForPassive.AddressMapRow row =
					(NATForPassive.AddressMapRow)
					GetDataRow(dgFTPNAT.SelectedRows[0]);
				using (FTPNATEditor editor = new FTPNATEditor(natForPassive1, row))
				{
					editor.Text = "Edit FTP NAT Mapping";
					editor.ShowDialog();
				}
			}
			else
			{
				MessageBox.Show("Please select a single row to edit.", "Invalid Selection", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPNATEdit_Click

		private void btnFTPNATRemove_Click(object sender, System.EventArgs e)
		{
			if (dgFTPNAT.SelectedRows.Count > 0)
			{
				// Reverse iteration for the same reason as the certificate removal loop.
				for (int count = dgFTPNAT.SelectedRows.Count - 1; count >= 0; count--)
				{
					NATForPassive.AddressMapRow row =
						(NATForPassive.AddressMapRow)
						GetDataRow(dgFTPNAT.SelectedRows[count]);
					natForPassive1.AddressMap.RemoveAddressMapRow(row);
				}
			}
			else
			{
				MessageBox.Show("Please select one or more rows to remove.", "No Rows Selected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPNATRemove_Click

		#endregion
		#region FTP Cert handlers - Allow Non-Secure Management

		private void btnFTPNonSecureAdd_Click(object sender, System.EventArgs e)
		{
			// The non-secure address editor follows the same add, edit and remove pattern as the
			// NAT editor, on its own data set.
			using (FTPNonSecureEditor editor = new FTPNonSecureEditor(ftpNonSecure1, null))
			{
				editor.Text = "Add FTP Non-Secure IP Addresses";
				if (editor.ShowDialog() == DialogResult.OK)
				{
					ftpNonSecure1.AddressMap.AddAddressMapRow(editor.DataRow);
				}
			}
		} // btnFTPNonSecureAdd_Click

		private void btnFTPNonSecureEdit_Click(object sender, System.EventArgs e)
		{
			if (dgFTPNonSecure.SelectedRows.Count == 1)
			{
				FTPNonSecure.AddressMapRow row =
					(FTPNonSecure.AddressMapRow)
					GetDataRow(dgFTPNonSecure.SelectedRows[0]);
				using (FTPNonSecureEditor editor = new FTPNonSecureEditor(ftpNonSecure1, row))
				{
					editor.Text = "Edit FTP Non-Secure IP Addresses";
					editor.ShowDialog();
				}
			}
			else
			{
				MessageBox.Show("Please select a single row to edit.", "Invalid Selection", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPNonSecureEdit_Click

		private void btnFTPNonSecureRemove_Click(object sender, System.EventArgs e)
		{
			if (dgFTPNonSecure.SelectedRows.Count > 0)
			{
				for (int count = dgFTPNonSecure.SelectedRows.Count - 1; count >= 0; count--)
				{
					FTPNonSecure.AddressMapRow row =
						(FTPNonSecure.AddressMapRow)
						GetDataRow(dgFTPNonSecure.SelectedRows[count]);
					ftpNonSecure1.AddressMap.RemoveAddressMapRow(row);
				}
			}
			else
			{
				MessageBox.Show("Please select one or more rows to remove.", "No Rows Selected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnFTPNonSecureRemove_Click

		#endregion

		#region FTP Cert handlers - Active Connection Limit Management

		private void numFTPConnectionLimit_ValueChanged(object sender, EventArgs e)
		{
			if (!m_DuringLoad)
			{
				// The numeric value is stored as its string form, matching the other text-based
				// FTP settings. No restart flag is set.
				m_Config.FTPActiveConnectionLimit = numFTPConnectionLimit.Value.ToString();
				CheckConfigAltered();
			}
		}

		#endregion
		#endregion
		#region Webfarm Status

		#region Timer Event Handlers

		private void tmrWebfarmStatusRefresh_Tick(object sender, System.EventArgs e)
		{
			// Skips the refresh unless the webfarm tab is showing. If tabWebfarm is null the check
			// passes and the refresh runs.
			if (null != tabWebfarm && tabWebfarm != tabControl1.SelectedTab)
				return;

			// if another thread already has this lock, they are already running the code we would have run here
			if (!System.Threading.Monitor.TryEnter(m_WebfarmStatusLockObj))
				return;

			// TryEnter does not block, so an overlapping tick returns at once instead of waiting.
			// The lock is released in finally whether the refresh succeeds or throws.
			try
			{
				// actual work to do
				webfarmStatus1._NodeStatus.RefreshData();
				// Styles must be recomputed after each data refresh because LastPingAge values
				// change.
				this.UpdateWebfarmStatusStyles();
				// Time shown in 24-hour hours, minutes and seconds.
				lblWebfarmStatusRefresh.Text = "Last Refresh: " + DateTime.Now.ToString("HH:mm:ss");
				lblWebfarmStatusLoading.Visible = false;
			}
			catch (Exception x)
			{
				MessageBox.Show(x.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				// Disabling the timer after an error keeps the same message box from appearing
				// again on every tick.
				tmrWebfarmStatusRefresh.Enabled = false;
			}
			finally
			{
				System.Threading.Monitor.Exit(m_WebfarmStatusLockObj);
			}
		} // tmrWebfarmStatusRefresh_Tick

		private void UpdateWebfarmStatusStyles()
		{
			// Every row starts from a copy of the grid's default style. This clears any formatting
			// left from an earlier refresh before the rules are applied again.
			var defaultStyle = dgNodeStatus.DefaultCellStyle;
			foreach (DataGridViewRow gridRow in dgNodeStatus.Rows)
			{
				WebfarmStatus.NodeStatusRow nodeRow = (WebfarmStatus.NodeStatusRow)GetDataRow(gridRow);

				// start out with a fresh copy of default style; we'll change it for this row only
				gridRow.DefaultCellStyle = new DataGridViewCellStyle(defaultStyle);

				// apply special formatting to the row
				//  - blue background for this node
				//  - italics if the last ping is more than a minute old
				//  - red font if the last ping is more than an hour old
				if (nodeRow.NodeID == SystemSettings.NodeID)
					gridRow.DefaultCellStyle.BackColor = System.Drawing.Color.AliceBlue;
				// The thresholds add up. A row with a 90-second ping age is italic, and one with a
				// 2-hour age is both italic and red.
				if (nodeRow.LastPingAge > TimeSpan.FromSeconds(60))
					gridRow.DefaultCellStyle.Font = new System.Drawing.Font(
						defaultStyle.Font, System.Drawing.FontStyle.Italic);
				if (nodeRow.LastPingAge > TimeSpan.FromMinutes(60))
					gridRow.DefaultCellStyle.ForeColor = System.Drawing.Color.Red;
			}
		} // UpdateWebfarmStatusStyles()

		private void nudWebfarmStatusRefresh_ValueChanged(object sender, System.EventArgs e)
		{
			// Converts seconds to milliseconds. The int cast drops fractions, so 2.5 becomes 2000
			// ms and 5 becomes 5000 ms.
			this.tmrWebfarmStatusRefresh.Interval = (int)nudWebfarmStatusRefresh.Value * 1000;
		} // nudWebfarmStatusRefresh_ValueChanged

		#endregion
		#region Control Event Handlers

		private void dgNodeStatus_SelectionChanged(object sender, System.EventArgs e)
		{
			// EDGE CASE: the mouse click handler cannot call .ClearSelection because .CurrentCell is readonly while
			// the mouse button is down, and ClearSelection depends on changing .CurrentCell. Choosing not to mess
			// with cell/row/column selection being enabled or cells being readonly during use to strip selection or
			// prevent click from changing selection on mousedown. Could hypothetically handle on mousedown custom
			// otherwise but this is easier, and accomplishes what is needed.
			dgNodeStatus.CurrentCell = null;
		}

		private void dgNodeStatus_CellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
		{
			// FRIENDLIER MATH: if sufficiently large enough, skip parts to make times more readable. seconds are always show
			if (dgNodeStatus.Columns[e.ColumnIndex].ValueType == typeof(TimeSpan))
			{
				// Zero parts are left out, and seconds are always written. Example: 1 day, 2
				// hours, 0 minutes and 5 seconds shows as "1d 2h 5s", and a zero span shows as
				// "0s".
				TimeSpan value = (TimeSpan)e.Value;
				string text = string.Empty;
				if (value.Days > 0)
					text += value.Days + "d ";
				if (value.Hours > 0)
					text += value.Hours + "h ";
				if (value.Minutes > 0)
					text += value.Minutes + "m ";
				text += value.Seconds + "s";
				e.Value = text;
			}
		}

		#endregion
		#endregion

		#region SSH Keys UI

		#region SSH Keys - Server Keys Management

		private void btnSSHKeyAdd_Click(object sender, System.EventArgs e)
		{
			// The key type and size are chosen first. Only after OK is the editor opened with that
			// choice, and on OK its new row is added to ServerKeys.
			SSHKeyTypeForm sshKeyTypeForm = new SSHKeyTypeForm();
			DialogResult sshKeyResult = sshKeyTypeForm.ShowDialog();
			if (DialogResult.OK == sshKeyResult)
			{
				using (SSHKeyEditor editor = new SSHKeyEditor(sshAltBindings1, null, sshKeyTypeForm.GetKeyTypeAndSize()))
				{
					editor.Text = "Add SSH Server Key";
					if (editor.ShowDialog() == DialogResult.OK)
					{
						sshAltBindings1.ServerKeys.AddServerKeysRow(editor.DataRow);
					}
				}
			}
		} // btnSSHKeyAdd_Click

		private void btnSSHKeyEdit_Click(object sender, System.EventArgs e)
		{
			if (dgSSHServerKeys.SelectedRows.Count == 1)
			{
				SSHAltBindings.ServerKeysRow row =
					(SSHAltBindings.ServerKeysRow)
					GetDataRow(dgSSHServerKeys.SelectedRows[0]);
				// An existing key already has its type, so an empty type string is passed.
				using (SSHKeyEditor editor = new SSHKeyEditor(sshAltBindings1, row, string.Empty))
				{
					editor.Text = "Edit SSH Server Key";
					editor.ShowDialog();
				}
			}
			else
			{
				MessageBox.Show("Please select a single row to edit.", "Invalid Selection", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}

			// EDGE CASE: user may select 3 exportable, then single click on any row, then click make DEFAULT button,
			// and would be trying to make key that cannot be exported as the default key. Prevent all this (exported
			// keys should always be exportable).
			EnableDisableSSHKeyButtons();
		} // btnSSHKeyEdit_Click

		private void btnSSHKeyRemove_Click(object sender, System.EventArgs e)
		{
			if (dgSSHServerKeys.SelectedRows.Count > 0)
			{
				// Reverse iteration for the same reason as the other removal loops.
				for (int count = dgSSHServerKeys.SelectedRows.Count - 1; count >= 0; count--)
				{
					SSHAltBindings.ServerKeysRow row =
						(SSHAltBindings.ServerKeysRow)
						GetDataRow(dgSSHServerKeys.SelectedRows[count]);
					this.sshAltBindings1.ServerKeys.RemoveServerKeysRow(row);
				}
			}
			else
			{
				MessageBox.Show("Please select one or more rows to remove.", "No Rows Selected", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		} // btnSSHKeyRemove_Click

		/// <summary>
		/// Returns true if any alternative binding names this key as its ServerKeyName. The
		/// comparison is exact and case-sensitive, and every row is checked.
		/// </summary>
		private bool IsSSHKeyUsedInAltBindings(string keyName)
		{
			bool keyIsUsed = false;
			foreach (DataGridViewRow myRow in dgSSHAltBindings.Rows)
			{
				if (((SSHAltBindings.AlternativeBindingsRow)GetDataRow(myRow)).ServerKeyName ==
					keyName)
				{
					keyIsUsed = true;
				}
			}
			return keyIsUsed;
		}

		/// <summary>
		/// Gives the first row named "(default)" the supplied name. If setting Name throws, the
		/// error is shown and false is returned. If no row is named "(default)", nothing is renamed
		/// and true is returned.
		/// </summary>
		private bool RenameDefaultSSHKey(string newName)
		{
			bool success = true;
			foreach (DataGridViewRow myRow in dgSSHServerKeys.Rows)
			{
				SSHAltBindings.ServerKeysRow keyRow =
					(SSHAltBindings.ServerKeysRow)GetDataRow(myRow);
				if (keyRow.Name == "(default)")
				{
					try
					{
						keyRow.Name = newName;
						break;
					}
					catch (System.Exception x)
					{
						success = false;
						MessageBox.Show(x.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
						break;
					}
				}
			}
			return success;
		}

		private void btnMakeSSHKeyDefault_Click(object sender, System.EventArgs e)
		{
			// the selection may happen to be 0-N rows even though this doesn't always match the enabled state of the button. users can do silly things like press
			// the enabled button, move the mouse off the button, and continue holding down left mouse button to click twice more elsewhere in the ui. since user has
			// intent to change selection during that time, the enabled state of button changes. we need to handle this extra possibility here and do nothing.
			if (1 == dgSSHServerKeys.SelectedRows.Count)
			{
				// yes, we want exactly ONE selected row
				SSHAltBindings.ServerKeysRow row =
					(SSHAltBindings.ServerKeysRow)
					GetDataRow(dgSSHServerKeys.SelectedRows[0]);
				string keyName = row.Name;
				// A key used by an alternative binding cannot become the default, so the user gets
				// a message and nothing changes.
				if (this.IsSSHKeyUsedInAltBindings(keyName))
				{
					string strMessage = "Sorry, \"" + keyName + "\" is used in Alternate Bindings.\n" +
						"You must remove the key from Alternate Bindings " +
						"if you want to make it the default server key.";
					string strCaption = "Unable to make this key the default";
					MessageBox.Show(strMessage, strCaption, MessageBoxButtons.OK);
				}
				else
				{
					DateTime now = System.DateTime.Now;
					const string samplenow = "yyyy-MM-dd_HHmmss";
					// The old default gets a name built from the current local time in
					// yyyy-MM-dd_HHmmss format, so repeated swaps get different names.
					string keyNameDefault = "OldDefault-" + now.ToString(samplenow);
					string strMessage = "Are you sure you want to make \"" + keyName + "\" " +
						"the default SSH server key?" +
						"\nThe current default key will be renamed to " +
						"\"" + keyNameDefault + "\"," +
						"\n and \"" + keyName + "\" will be renamed to be the default.";
					string strCaption = "Confirm SSH key rename";
					DialogResult result = MessageBox.Show(strMessage, strCaption, MessageBoxButtons.OKCancel);
					if (DialogResult.OK == result)
					{
						// The old default is renamed first, so only the selected row ends up named
						// "(default)". If that rename fails, the selected row keeps its name.
						if (this.RenameDefaultSSHKey(keyNameDefault))
						{
							row.Name = "(default)";
						}
					}
				}
			}
			else
			{
				// Covers a selection that no longer has exactly one row when the click lands.
				MessageBox.Show("Select exactly one key to make the default", "Unable to determine which key to make default");
			}

			// after rename, the row is no longer exportable, so need to refresh UI
			EnableDisableSSHKeyButtons();
		} // btnMakeSSHKeyDefault_Click
		#endregion
		#region SSH Keys - Alternative Bindings Management

		private void btnSSHAltBindAdd_Click(object sender, System.EventArgs e)
		{
			// Passing a null row opens the editor in add mode. On OK its new row goes into
			// AlternativeBindings.
			using (SSHAltBindingEditor editor = new SSHAltBindingEditor(sshAltBindings1, null))
			{
				editor.Text = "Add SSH Alternative Binding";
				if (editor.ShowDialog() == DialogResult.OK)
				{
					sshAltBindings1.AlternativeBindings.AddAlternativeBindingsRow(editor.DataRow);
				}
			}
		} // btnSSHAltBindAdd_Click

		#endregion


		#endregion

		#endregion

	} // class MainWindow
} // namespace ValvoVex.DMZ.ConfigTool
