/*
 * Moves settings between the m_Config object and the window's controls, and saves them.
 * MainWindow_Shown hides the TLS 1.1/1.2 boxes on systems without support and then calls
 * LoadConfig. PopulateControls copies every setting into its control, hooks DataTable events so
 * edits to grid-backed lists are written back through the Store methods, and ends by decoding the
 * license, which can add the Web Farm and Gateway tabs. Text-change handlers write edits into
 * m_Config unless m_DuringLoad is set, and CheckConfigAltered keeps Apply enabled only while
 * m_Config reports unsaved changes. SaveSettingsCommon validates, saves and reports the needed
 * restarts, then clears the shared restart flags.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Windows.Forms;
using System.IO.Compression;
using Microsoft.Win32;
using System.Diagnostics.Eventing.Reader;

using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.ControlPanel.Licensing;
using ValvoVex.DMZ.Core.Crypto;
using ValvoVex.DMZ.Core.Credentials;
using ValvoVex.DMZ.Core.Data;
using ValvoVex.DMZ.Core.Diagnostics;
using ValvoVex.DMZ.Core.FileTransfer;
using ValvoVex.DMZ.Core.Licensing;
using ValvoVex.DMZ.Core.Management;
using ValvoVex.DMZ.Core.Net;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Core.ControlPanel.XMLSynconizer;
using ValvoVex.DMZ.UI.Winform.Extensions;
using SNICOMSECLib;
using Ssh = ValvoVex.Net.Ssh;

using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

using System.Windows.Forms.VisualStyles;
using ValvoVex.DMZ.Core.Management.X509;
using System.Data;
using System.Runtime.CompilerServices;
using ValvoVex.DMZ.ConfigTool.Extensions;
using System.Net.Security;
using get = ValvoVex.DMZ.Core.SystemSettings;
using Microsoft.Azure.Storage.Blob.Protocol;
using Microsoft.Azure.Storage.Blob;
using Microsoft.Azure.Storage;
using BlobProperties = Microsoft.Azure.Storage.Blob.BlobProperties;

namespace ValvoVex.DMZ.ConfigTool
{
    public partial class MainWindow : System.Windows.Forms.Form
    {
        /// <summary>
        /// Fills every tab from m_Config in one pass: paths, filesystem, e-mail, database,
        /// diagnostics, misc, SSH, FTPS, ciphers, Gateway and license. It also subscribes the
        /// table-change handlers, and each call adds them again.
        /// </summary>
        public void PopulateControls()
        {
            //
            // Populate controls with data
            //
            txtPathWebApp.Text = m_Config.PathWebApp;
            txtPathNonWeb.Text = m_Config.PathNonWeb;
            txtPathFiles.Text = m_Config.PathFiles;
            txtPathLogs.Text = m_Config.PathLogs;
            txtPathISAPI.Text = m_Config.PathISAPI;
            txtPathDatabase.Text = m_Config.PathDatabase;
            txtPathMachine.Text = m_Config.URLMachine;
            txtPathMachine2.Text = m_Config.URLMachine2;
            txtPathBaseURL.Text = m_Config.URLBase;
            cbIgnoreCertProblems.Checked = m_Config.IgnoreMachineCertProblems;

            // Any filesystem type other than Local is shown as Azure Blob, and the Azure account,
            // key and container boxes are enabled to match.
            if (m_Config.FilesystemType == FilesystemTypes.Local)
            {
                radioButtonWindows.Checked = true;
                EnableAzureBlobControls(false);
            }
            else
            {
                radioButtonAzureBlobs.Checked = true;
                EnableAzureBlobControls(true);
            }

            textBoxAzureStorageAccount.Text = m_Config.AzureBlobAccount;
            textBoxAzureKey.Text = m_Config.AzureBlobKey;
            textBoxAzureContainer.Text = m_Config.AzureBlobContainer;

            // E-Mail Tab
            txtEmailServer.Text = m_Config.EmailServer;
            txtEmailTimeout.Text = m_Config.EmailTimeout;
            txtEmailReturn.Text = m_Config.EmailDefaultFrom;
            txtEmailErrors.Text = m_Config.EmailErrorsTo;
            txtEmailCriticalErrors.Text = m_Config.EmailCriticalErrorsTo;
            txtEmailServerAccount.Text = m_Config.EmailServerAccount;
            txtEmailServerPwd.Text = m_Config.EmailServerPwd;
            txtEmailPort.Text = m_Config.EmailServerPort;
            cbEmailServerSSL.Checked = m_Config.EmailServerSSL;
            cbEmailServerIgnoreCertErrors.Checked = m_Config.EmailServerIgnoreCertErrors;


            // Only the exact string "SQLServer" selects the MSSQL group. It also disables the
            // database path controls, which apply only to the other engine, whose MySQL group is
            // shown instead.
            if (m_Config.DBEngine == "SQLServer")
            {
                lblPathDatabase.Enabled = false;
                txtPathDatabase.Enabled = false;
                btnPathDatabase.Enabled = false;
                lblPathDatabaseExample.Enabled = false;
                gbMSSQL.Visible = true;
                gbMySQL.Visible = false;
                // Only the AZURE_SQL dialect changes the type label; any other dialect leaves
                // textBoxDbType2 as it was.
                if (!string.IsNullOrEmpty(m_Config.DBMSDialect) && m_Config.DBMSDialect == AZURE_SQL)
                {
                    textBoxDbType2.Text = AZURE_SQL_DISPLAY;
                }
            }
            else
            {
                lblPathDatabase.Enabled = true;
                txtPathDatabase.Enabled = true;
                btnPathDatabase.Enabled = true;
                lblPathDatabaseExample.Enabled = true;
                gbMSSQL.Visible = false;
                gbMySQL.Visible = true;
            }

            txtDBMyServer.Text = m_Config.DBMyServer;
            txtDBMyDBName.Text = m_Config.DBMyDatabase;
            txtDBMyUser.Text = m_Config.DBMyUser;
            txtDBMyPass1.Text = m_Config.DBMyPassword;
            txtDBMyPass2.Text = m_Config.DBMyPassword;
            // The real root password is not loaded. A fixed mask fills both boxes instead, and
            // SaveSettingsCommon treats that exact mask as "unchanged".
            if (RootPasswordExists())
            {
                rootPwdTxt.Text = "**********";
                rootPwdConfirmTxt.Text = "**********";
            }

            txtDBMSServer.Text = m_Config.DBMSServer;
            txtDBMSName.Text = m_Config.DBMSDatabase;
            txtDBMSUser.Text = m_Config.DBMSUser;
            txtDBMSPass1.Text = m_Config.DBMSPassword;
            txtDBMSPass2.Text = m_Config.DBMSPassword;
            // The authentication radio button is set from the connection string itself. If it
            // mentions "UID" or "User Id", SQL Server authentication is chosen; otherwise Windows
            // authentication is assumed.
            if (m_Config.DBMSPooledConnectionString.CaseInsensitiveContains("UID", "User Id"))
                rdoMSSQLAuthType_SQLServer.Checked = true;
            else
                rdoMSSQLAuthType_Windows.Checked = true;

            // Web and SSH levels are stored in steps of ten, so "30" maps to list index 3. A value
            // outside "0" to "60" matches no case and leaves the selection unchanged.
            switch (m_Config.DiagWebLevel)
            {
                case "0": cbDiagWebLevel.SelectedIndex = 0; break;
                case "10": cbDiagWebLevel.SelectedIndex = 1; break;
                case "20": cbDiagWebLevel.SelectedIndex = 2; break;
                case "30": cbDiagWebLevel.SelectedIndex = 3; break;
                case "40": cbDiagWebLevel.SelectedIndex = 4; break;
                case "50": cbDiagWebLevel.SelectedIndex = 5; break;
                case "60": cbDiagWebLevel.SelectedIndex = 6; break;
            }
            nudDiagWebSize.Value = this.ConvertToMB(m_Config.DiagWebSize);

            // FTP levels are stored as single digits, so "3" maps to index 3, unlike the web and
            // SSH steps of ten.
            switch (m_Config.DiagFTPLevel)
            {
                case "0": cbDiagFTPLevel.SelectedIndex = 0; break;
                case "1": cbDiagFTPLevel.SelectedIndex = 1; break;
                case "2": cbDiagFTPLevel.SelectedIndex = 2; break;
                case "3": cbDiagFTPLevel.SelectedIndex = 3; break;
                case "4": cbDiagFTPLevel.SelectedIndex = 4; break;
                case "5": cbDiagFTPLevel.SelectedIndex = 5; break;
                case "6": cbDiagFTPLevel.SelectedIndex = 6; break;
            }
            nudDiagFTPSize.Value = this.ConvertToMB(m_Config.DiagFTPSize);

            switch (m_Config.DiagSSHLevel)
            {
                case "0": cbDiagSSHLevel.SelectedIndex = 0; break;
                case "10": cbDiagSSHLevel.SelectedIndex = 1; break;
                case "20": cbDiagSSHLevel.SelectedIndex = 2; break;
                case "30": cbDiagSSHLevel.SelectedIndex = 3; break;
                case "40": cbDiagSSHLevel.SelectedIndex = 4; break;
                case "50": cbDiagSSHLevel.SelectedIndex = 5; break;
                case "60": cbDiagSSHLevel.SelectedIndex = 6; break;
            }
            nudDiagSSHSize.Value = this.ConvertToMB(m_Config.DiagSSHSize);

            chkDiagFlushOnWrite.Checked = m_Config.DiagFlushOnWrite;
            // The flush interval is set before EnableDebugControls, so the box already holds its
            // value when it is enabled or greyed out by the flush-on-write checkbox.
            nudDiagFlushIntervalSeconds.Value = m_Config.DiagFlushIntervalSeconds;
            EnableDebugControls();

            txtMiscRetention.Text = m_Config.MiscStatRetention;
            txtMiscInterval.Text = m_Config.MiscStatInterval;
            txtMiscSkipCount.Text = m_Config.MiscStatSkipCount;
            txtMiscDiskLow.Text = m_Config.MiscMinDiskSpace;
            txtMiscIgnoreDNS.Text = m_Config.MiscIPMasks;
            txtMiscSessionTimeout.Text = m_Config.MiscMaxTimeout;
            txtMiscHTTPDataTimeout.Text = m_Config.MiscHTTPDataTimeout;
            // SSH
            txtSSHKey.Text = m_Config.SSHPrivateKeyFingerPrint;
            txtSSHPort.Text = m_Config.SSHPort;
            txtSSHBindIP.Text = m_Config.SSHAddress;

            // From here on, every new, changed or deleted row in the SSH server-key and
            // alternative-binding tables calls the matching Store method. That keeps m_Config in
            // step with the grid.
            sshAltBindings1.ServerKeys.TableNewRow += new System.Data.DataTableNewRowEventHandler(this.ServerKeys_TableNewRow);
            sshAltBindings1.ServerKeys.RowDeleted += new System.Data.DataRowChangeEventHandler(this.ServerKeys_RowDeleted);
            sshAltBindings1.ServerKeys.RowChanged += new System.Data.DataRowChangeEventHandler(this.ServerKeys_RowChanged);
            sshAltBindings1.AlternativeBindings.TableNewRow += new System.Data.DataTableNewRowEventHandler(this.AlternativeBindings_TableNewRow);
            sshAltBindings1.AlternativeBindings.RowDeleted += new System.Data.DataRowChangeEventHandler(this.AlternativeBindings_RowDeleted);
            sshAltBindings1.AlternativeBindings.RowChanged += new System.Data.DataRowChangeEventHandler(this.AlternativeBindings_RowChanged);

            // FTPS
            int defaultCertRecordID = ftpCertificates1.CertificateStore.FindOrAddID(m_Config.FTPCertDefaultIssuer, m_Config.FTPCertDefaultSerial);
            txtFTPDefaultCert.Text = ftpCertificates1.CertificateStore.FindByID(defaultCertRecordID).SubjectName;

            ftpCertificates1.AlternativeCertificates.TableNewRow += new System.Data.DataTableNewRowEventHandler(this.AlternativeCertificates_TableNewRow);
            ftpCertificates1.AlternativeCertificates.RowDeleted += new System.Data.DataRowChangeEventHandler(this.AlternativeCertificates_RowDeleted);
            ftpCertificates1.AlternativeCertificates.RowChanged += new System.Data.DataRowChangeEventHandler(this.AlternativeCertificates_RowChanged);

            cbNATNonSecureFTP.Checked = m_Config.NATNonSecure;

            // The NAT map rows are loaded before the handlers are attached, so loading them does
            // not fire StoreNATAddressMap. Later edits do fire it.
            natForPassive1.AddressMap.LoadData(m_Config.NATAddressMap);
            natForPassive1.AddressMap.TableNewRow += new System.Data.DataTableNewRowEventHandler(this.AddressMap_TableNewRow);
            natForPassive1.AddressMap.RowDeleted += new System.Data.DataRowChangeEventHandler(this.AddressMap_RowDeleted);
            natForPassive1.AddressMap.RowChanged += new System.Data.DataRowChangeEventHandler(this.AddressMap_RowChanged);

            // A single chained assignment enables or disables the non-secure address list, its
            // buttons and the NAT non-secure checkbox together, all following AllowNonSecure.
            cbFTPIPNSecureEnabled.Checked = m_Config.AllowNonSecure;
            btnFTPNonSecureAdd.Enabled = dgFTPNonSecure.Enabled = btnFTPNonSecureEdit.Enabled = btnFTPNonSecureRemove.Enabled = btnFTPIPNSecureUp.Enabled =
            btnFTPIPNSecureDown.Enabled = cbNATNonSecureFTP.Enabled = m_Config.AllowNonSecure;

            ftpNonSecure1.AddressMap.LoadData(m_Config.NonSecureMap);
            ftpNonSecure1.AddressMap.TableNewRow += new System.Data.DataTableNewRowEventHandler(this.NSAddressMap_TableNewRow);
            ftpNonSecure1.AddressMap.RowDeleted += new System.Data.DataRowChangeEventHandler(this.NSAddressMap_RowDeleted);
            ftpNonSecure1.AddressMap.RowChanged += new System.Data.DataRowChangeEventHandler(this.NSAddressMap_RowChanged);

            txtFTPPortsExplicit.Text = m_Config.FTPExplicitPort;
            txtFTPPortsImplicit.Text = m_Config.FTPImplicitPort;
            txtFTPPortsExplicitOptional.Text = m_Config.FTPExplicitPortCert;
            txtFTPPortsImplicitOptional.Text = m_Config.FTPImplicitPortCert;
            txtFTPPortsBindIP.Text = m_Config.FTPBindToIP;
            txtFTPPortsActive.Text = m_Config.FTPActiveDataPort;
            txtFTPPortsPassiveFrom.Text = m_Config.FTPPassiveDataPortMin;
            txtFTPPortsPassiveTo.Text = m_Config.FTPPassiveDataPortMax;
            // The connection limit is stored as a string and converted for the numeric box, so a
            // non-numeric value throws here.
            numFTPConnectionLimit.Value = Convert.ToDecimal(m_Config.FTPActiveConnectionLimit);
            cbFTPPortsEnforcePassiveRange.Checked = m_Config.FTPEnforcePassivePortRange;
            cbFTPPortsRequirePassive.Checked = m_Config.FTPRequirePassiveTransfers;
            cbFTPPortsAllowCCC.Checked = m_Config.FTPAllowCCC;


            // Each of the four cipher tables (SSL ciphers, SSH ciphers, SSH hashes, SSH key
            // exchange) gets its own RowChanged handler. Only the SSL one is defined in this part
            // of the class.
            this.cipherDataSet.CipherDataTable.RowChanged += new System.Data.DataRowChangeEventHandler(this.CipherDataTable_RowChanged);
            sshCiphersCipherDataSet.CipherDataTable.RowChanged += new System.Data.DataRowChangeEventHandler(this.SSHCiphers_CipherDataTable_RowChanged);
            sshHashCipherDataSet.CipherDataTable.RowChanged += new System.Data.DataRowChangeEventHandler(this.SSHHashFunctions_CipherDataTable_RowChanged);
            sshKexCipherDataSet.CipherDataTable.RowChanged += new System.Data.DataRowChangeEventHandler(this.SSHKexAlgs_CipherDataTable_RowChanged);

            cbSSL20.Checked = m_Config.SSL20;
            cbSSL30.Checked = m_Config.SSL30;
            cbTLS10.Checked = m_Config.TLS10;
            cbTLS11.Checked = m_Config.TLS11;
            cbTLS12.Checked = m_Config.TLS12;

            //
            // Gateway Tab
            //
            cbGatewayEnable.Checked = m_Config.GatewayEnabled;
            txtGatewayHostname.Text = m_Config.GatewayHostName;
            txtGatewayServerPort.Text = m_Config.GatewaySSHPort;
            // Only the private key is stored, so the fingerprint shown is computed from it each
            // time. An empty key shows an empty box rather than calling KeyUtility.
            txtGatewaySshKey.Text = string.IsNullOrEmpty(m_Config.GatewaySshPrivateKey) ? string.Empty : Ssh.KeyUtility.GetFingerprintFromPrivateKey(m_Config.GatewaySshPrivateKey);
            txtSSHTunnelPort.Text = m_Config.GatewayTunnelSSHPort;
            txtFTPTunnelPort.Text = m_Config.GatewayTunnelFTPPort;
            txtHTTPSTransferTunnelPort.Text = m_Config.GatewayTunnelHTTPSTransferPort;
            txtHTTPSPortRangeStart.Text = m_Config.GatewayTunnelHTTPSPortRangeStart;
            txtHTTPSPortRangeEnd.Text = m_Config.GatewayTunnelHTTPSPortRangeEnd;
            cbFtpEnable.Checked = m_Config.GatewayFTPEnabled;
            cbSshEnable.Checked = m_Config.GatewaySSHEnabled;
            cbHttpsEnable.Checked = m_Config.GatewayHTTPSEnabled;

            // When the Gateway is off, every Gateway control is disabled, whatever the individual
            // FTP, SSH and HTTPS flags say.
            if (!m_Config.GatewayEnabled)
            {
                // gateway not enabled - disable controls
                txtGatewayServerPort.Enabled = txtGatewayHostname.Enabled = btnGatewayResetHostKeys.Enabled = txtGatewaySshKey.Enabled = btnGatewaySshViewKey.Enabled =
                btnGatewaySshGenerateKey.Enabled = txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = txtHTTPSTransferTunnelPort.Enabled =
                txtSSHTunnelPort.Enabled = txtFTPTunnelPort.Enabled = cbFtpEnable.Enabled = cbSshEnable.Enabled = cbHttpsEnable.Enabled = false;
            }
            else
            {
                // gateway enabled
                txtGatewayServerPort.Enabled = txtGatewayHostname.Enabled = btnGatewayResetHostKeys.Enabled = txtGatewaySshKey.Enabled = btnGatewaySshViewKey.Enabled =
                btnGatewaySshGenerateKey.Enabled = txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = true;

                // tunnels conditionally enabled
                txtFTPTunnelPort.Enabled = m_Config.GatewayFTPEnabled;
                txtSSHTunnelPort.Enabled = m_Config.GatewaySSHEnabled;
                // This overrides the unconditional enable a few lines above. The HTTPS range boxes
                // end up following GatewayHTTPSEnabled, not just GatewayEnabled.
                txtHTTPSPortRangeStart.Enabled = txtHTTPSPortRangeEnd.Enabled = txtHTTPSTransferTunnelPort.Enabled = m_Config.GatewayHTTPSEnabled;
            }

            // Decoding the license runs last because it may add tabs and show licensed service
            // controls on the window that was just filled.
            LoadConfigLicenseFeatures();
        }

        /// <summary>
        /// Flushing on every write makes the periodic flush interval meaningless, so the interval
        /// box, its label and its unit label are enabled only while flush-on-write is unchecked.
        /// </summary>
        private void EnableDebugControls()
        {
            this.nudDiagFlushIntervalSeconds.Enabled = this.lblDiagFlushIntervalSecondsUnit.Enabled = !this.chkDiagFlushOnWrite.Checked;
            this.lblDiagFlushIntervalSeconds.Enabled = this.nudDiagFlushIntervalSeconds.Enabled;
        }

        /// <summary>
        /// The three handlers for each table all call the same Store method, so the whole table is
        /// written back after an add, a change or a delete.
        /// </summary>
        private void AlternativeBindings_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreAltSSHBindings();
        }

        private void AlternativeBindings_RowDeleted(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreAltSSHBindings();
        }

        private void AlternativeBindings_TableNewRow(object sender, System.Data.DataTableNewRowEventArgs e)
        {
            this.StoreAltSSHBindings();
        }

        private void ServerKeys_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreSSHServerKeys();
        }

        private void ServerKeys_RowDeleted(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreSSHServerKeys();
        }

        private void ServerKeys_TableNewRow(object sender, System.Data.DataTableNewRowEventArgs e)
        {
            this.StoreSSHServerKeys();
        }

        private void NSAddressMap_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreNonSecureMap();
        }

        private void NSAddressMap_RowDeleted(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreNonSecureMap();
        }

        private void NSAddressMap_TableNewRow(object sender, System.Data.DataTableNewRowEventArgs e)
        {
            this.StoreNonSecureMap();
        }

        private void AddressMap_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreNATAddressMap();
        }

        private void AddressMap_RowDeleted(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreNATAddressMap();
        }

        private void AddressMap_TableNewRow(object sender, System.Data.DataTableNewRowEventArgs e)
        {
            this.StoreNATAddressMap();
        }

        private void AlternativeCertificates_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreAltFTPCerts();
        }

        private void AlternativeCertificates_RowDeleted(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreAltFTPCerts();
        }

        private void AlternativeCertificates_TableNewRow(object sender, System.Data.DataTableNewRowEventArgs e)
        {
            this.StoreAltFTPCerts();
        }

        private void CipherDataTable_RowChanged(object sender, System.Data.DataRowChangeEventArgs e)
        {
            this.StoreSSLCiphers();
        }

        public int ConvertToMB(string bytes)
        {
            return (int)Math.Ceiling(Convert.ToDouble(bytes) / 1024 / 1024);
        }

        /// <summary>
        /// LicenseType "1" means a license key; any other value, including an empty one, falls back
        /// to decoding the license file.
        /// </summary>
        public void LoadConfigLicenseFeatures()
        {
            if (m_Config.LicenseType == "1")
                DecodeLicenseKey();
            else
                DecodeLicenseFile();
        }

        //Tries to decode the stored license key and read out the features from that
        public void DecodeLicenseKey()
        {
            try
            {
                // The list is cleared first, so a repeated decode does not add the same features
                // twice.
                lvLicenseStatus.Items.Clear();
                txtLicenseInfo.Text = "License key: " + m_Config.LicenseKey;

                // m_Config does the decoding, and ProcessFeatures then fills the status list. Any
                // exception, including one from ProcessFeatures, is caught and shown in a message
                // box.
                var features = this.m_Config.DecodeLicenseKey();
                ProcessFeatures(features);
            }
            catch (Exception e)
            {
                MessageBox.Show("Error reading license key: " + e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        //Tries to decode the stored license file and read out the features from that
        private void DecodeLicenseFile()
        {
            try
            {
                lvLicenseStatus.Items.Clear();

                // The decoded features are copied into a List so Find can pick out the serial
                // entry, which is identified by its Feature value and not by position.
                var licInfo = new List<LicenseFeatureInfo>(m_Config.DecodeLicenseFile());

                LicenseFeatureInfo serial = licInfo.Find(f => f.Feature.Equals(LicenseFeatures.LicenseSerial));
                txtLicenseInfo.Text = "License file serial number: " + serial.Serial;

                ProcessFeatures(licInfo);
            }
            catch (Exception e)
            {
                MessageBox.Show("Error reading license file: " + e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// For each feature, marks it NotAvailable once its expiry is in the past, adds a row to
        /// the license list, and turns on the Web Farm or Gateway extensions when a matching
        /// feature is not NotAvailable.
        /// </summary>
        private void ProcessFeatures(IEnumerable<LicenseFeatureInfo> features)
        {
            DateTime now = DateTime.Now;

            // Called once before the loop, so the licensed service controls are set up before any
            // feature can show them.
            InitLicensedServiceControls();

            foreach (var feature in features)
            {
                // The expiry check overwrites the decoded Status. A feature that expired yesterday
                // is listed as NotAvailable even if it was decoded as Available or Expiring.
                DateTime expiry = feature.Expiration;
                if (now > expiry)
                {
                    feature.Status = LicenseFeatureStatus.NotAvailable;
                }

                ListViewItem item = lvLicenseStatus.Items.Add(feature.Status.ToString());
                item.SubItems.Add(feature.Description);
                // A DateTime.MinValue expiration is shown as a blank date; other dates are shown
                // as year-month-day.
                item.SubItems.Add(feature.Expiration == DateTime.MinValue ? string.Empty : feature.Expiration.ToString("yyyy-MM-dd"));
                // The image index follows the status: 2 for Available, 1 for Expiring, and 0 for
                // NotAvailable or any other value.
                switch (feature.Status)
                {
                    case LicenseFeatureStatus.Available:
                        item.ImageIndex = 2;
                        break;
                    case LicenseFeatureStatus.Expiring:
                        item.ImageIndex = 1;
                        break;
                    case LicenseFeatureStatus.NotAvailable:
                    default:
                        item.ImageIndex = 0;
                        break;
                }

                //Check for Web Farm - control panel extension
                if (feature.Description.StartsWith("Web Farm") && feature.Status != LicenseFeatureStatus.NotAvailable)
                {
                    // The Web Farm tab and HA controls appear only when the licensed feature is
                    // present and the registry value marks this machine as a farm node.
                    if (RegUtility.SILRegValueExists("Farm", "AppNode")) //check if this node is part of a web farm
                    {
                        m_CtlHA = true;
                        ShowHaServiceControls();
                        UpdateLicensedServiceControlPositions();
                        InitWebfarmsTab();
                    }

                    // The NLB controls are shown when WLBS reports either Running or Stopped. Both
                    // states are accepted because either one means WLBS is installed.
                    if (ListUtility.InList(WLBSUtility.GetWLBSStatus(), WLBSUtility.WLBSStatus.Running, WLBSUtility.WLBSStatus.Stopped)) //check if WLBS is installed
                    {
                        m_CtlWLBS = true;
                        ShowNlbServiceControls();
                        UpdateLicensedServiceControlPositions();
                    }
                }

                // Check for Gateway - control panel extension
                if (feature.Description.Contains("Gateway") && feature.Status != LicenseFeatureStatus.NotAvailable)
                {
                    // Gateway is matched by "Contains", not "StartsWith", so any feature
                    // description that mentions Gateway turns on the tab and its service controls.
                    m_CtlGateway = true;
                    InitGatewayTab();
                    ShowGatewayServiceControls();
                    UpdateLicensedServiceControlPositions();
                }
            }
        }

        /// <summary>
        /// The Contains check makes this idempotent. The node-ID label uses its own text as a
        /// format string, so formatting it twice would lose the placeholder. The refresh timer is
        /// also started only once.
        /// </summary>
        private void InitWebfarmsTab()
        {
            if (!this.tabControl1.TabPages.Contains(tabWebfarm))
            {
                this.tabControl1.TabPages.Add(tabWebfarm);
                lblWebfarmNodeID.Text = string.Format(lblWebfarmNodeID.Text, SystemSettings.NodeID.ToString());

                // Start Refresh Timer on the Webfarms Tab
                this.tmrWebfarmStatusRefresh.Enabled = true;
            }
        }

        /// <summary>
        /// Initializes the Gateway tab only if the tab is not already visible.
        /// </summary>
        private void InitGatewayTab()
        {
            // A tab that is already shown is not added a second time, even when several Gateway
            // features are licensed.
            if (!this.tabControl1.TabPages.Contains(tabGateway))
            {
                this.tabControl1.TabPages.Add(tabGateway);
            }
        }

        private void MainWindow_Shown(object sender, System.EventArgs e)
        {
            // On systems without TLS 1.1/1.2 support, those checkboxes are hidden before the
            // configuration loads. They still receive values from m_Config, but the user cannot
            // see or change them.
            if (!Utilities.OSSupportsTLS11And12())
            {
                cbTLS11.Visible = false;
                cbTLS12.Visible = false;
            }
            LoadConfig();
        }

        /// <summary>
        /// Returns the chosen path, or null when the dialog is cancelled, so callers must treat
        /// null as "no change". A single shared dialog is reused, and its description is
        /// overwritten on each call.
        /// </summary>
        private string SelectAFolder(string Description)
        {
            folderBrowserDialogShared.Description = Description;
            if (folderBrowserDialogShared.ShowDialog(this) == DialogResult.OK)
                return folderBrowserDialogShared.SelectedPath;
            else
                return null;
        }

        private void btnHelp_Click(object sender, EventArgs e)
        {
            string url = "";
            // For local documentation, the help URL is built from URLMachine by cutting it after
            // its last slash. For example, a URL ending ".../app/page.aspx" becomes ".../app" with
            // the doc path appended.
            if (m_Config.LocalDoc)
            {
                url = m_Config.URLMachine;
                int slash = url.LastIndexOf("/");
                url = url.Substring(0, slash);
                url += "/doc/Admin/en/index.htm#23464.htm"; //default help page id
            }
            else
            {
                // URL                    
                url = "http://docs.priveren.com/ValvoVex/Transfer";
                url += "2021";
                url += "/Help/Admin/en/index.htm#23464.htm"; //default help page id
            }
            Utilities.LaunchHelpURL(url);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The cipher table's query string, in the form produced by QueryData(false), goes straight
        /// to the BCryptSetSSLCipherSuites call on a new SNICOMSecAPIClass instance.
        /// </summary>
        private void SaveSSLCiphersToLiveSystem()
        {
            string sslCipherRequest = cipherDataSet.CipherDataTable.QueryData(false);
            SNICOMSecAPIClass snicom = new SNICOMSecAPIClass();
            snicom.BCryptSetSSLCipherSuites(sslCipherRequest);
        }

        /// <summary>
        /// Shared by Apply (bApplyOnly true, the window stays open) and OK (closes after a
        /// successful save). Exceptions from any step are shown as a warning. The finally block
        /// always recomputes the Apply state and restores the cursor.
        /// </summary>
        private void SaveSettingsCommon(bool bApplyOnly)
        {
            try
            {
                // Apply is disabled for the duration of the save. The finally block re-enables it
                // only if m_Config still reports changes.
                this.btnApply.Enabled = false;
                this.Cursor = Cursors.WaitCursor;

                this.m_Config.Validate();

                // The stored Azure settings are read before Save, so the comparison further down
                // sees the old values and can tell whether the save changed them.
                var existingAzureSettings = new DefaultConfigurationProvider().GetConfiguration<AzureBlobSettings>();

                this.m_Config.Save();

                // Cipher changes take effect on the live system only after the configuration has
                // saved; a validation or save failure skips this step.
                if (m_SSLCiphersChanged)
                {
                    SaveSSLCiphersToLiveSystem();
                }
                // detect password change and take the appropriate actions
                string pwd1 = rootPwdTxt.Text;
                string pwd2 = rootPwdConfirmTxt.Text;
                // When both boxes still hold the mask from PopulateControls, or both are empty,
                // the password is left alone. Only matching, newly typed text calls
                // UpdateRootPassword.
                if (pwd1 == pwd2)
                {
                    if (pwd1 != "" && pwd1 != "**********")
                    {
                        // we need to do something
                        UpdateRootPassword();
                    }
                }
                else
                {
                    // m_Config is already saved at this point. This return skips the restart
                    // messages, the clearing of the flags and the closing of the window, but the
                    // finally block still runs.
                    MessageBox.Show("Root passwords do not match.", "Alert", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }

                // The restart notices form a chain in which only the first true condition is
                // shown: Azure changes, then SSL versions, then the files-path flag, then FTP
                // and/or SSH. The Gateway notice below is shown separately.
                if (existingAzureSettings.Account != m_Config.AzureBlobAccount
                    || existingAzureSettings.Key != m_Config.AzureBlobKey
                    || existingAzureSettings.Container != m_Config.AzureBlobContainer)
                {
                    MessageBox.Show("Changes were made to the Filesystem settings which require " +
                        "ALL services to be restarted (Status tab, Stop All/Start All) before the changes will take effect.", "Alert", 
                        MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else if (m_SSLVersionsChanged)
                {
                    MessageBox.Show("Changes were made to the SSL version settings which require the server to be rebooted " +
                        "before the changes will take effect.", "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else if (m_AllNeedsRestart)
                {
                    MessageBox.Show("Changes were made to the Files path UNC settings which require " +
                        "ALL services to be restarted (Status tab, Stop All/Start All), in addition to running the IISRESET command, " +
                        "before the changes will take effect.", "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else if (m_FTPNeedsRestart)
                {
                    string message = "Changes were made to the FTP settings which require the service be restarted before the changes will take effect.";
                    if (m_SSHNeedsRestart)
                    {
                        message = "Changes were made to the FTP and SSH settings which require the services be restarted before the changes will take effect.";
                    }
                    // The passive-port note is added only when the Gateway notice will not appear.
                    // If gateway settings also changed, that notice already asks for the same
                    // service restart.
                    if (m_FTPPassivePortChanged && !m_GatewaySettingsChanged && m_Config.GatewayEnabled && m_Config.GatewayFTPEnabled)
                    {
                        message += "\n\nChanges were made to the Passive Port range which require the Gateway SSH Tunnel Management Service be restarted before the changes will take effect.";
                    }
                    MessageBox.Show(message, "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else if (m_SSHNeedsRestart)
                {
                    MessageBox.Show("Changes were made to the SSH settings which require the service be restarted before the changes will take effect.", "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // Turning the Gateway on or off also switches its service between Automatic and
                // Manual start, so the service follows the enabled setting across reboots.
                if (m_GatewaySettingsChanged)
                {
                    if (m_GatewayEnabledChanged)
                    {
                        DMZManagementUtility.ChangeServiceStartMode(DMZServices.Sftp_Gateway, m_Config.GatewayEnabled ? ServiceUtility.ServiceStartMode.Automatic : ServiceUtility.ServiceStartMode.Manual);
                    }

                    MessageBox.Show("Changes were made to the Gateway settings which require the Gateway SSH Tunnel Management Service be restarted before the changes will take effect.", "Alert", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }

                // in case some message was not shown earlier, clear the flags
                m_FTPNeedsRestart = m_FTPPassivePortChanged = m_SSHNeedsRestart = m_AllNeedsRestart = m_GatewaySettingsChanged = m_GatewayEnabledChanged = false;
                //
                // Close if not apply, but since we already saved, don't revert
                //
                if (!bApplyOnly)
                    Close();
            }
            catch (Exception e)
            {
                // Errors, including validation errors, leave the restart flags set and the window
                // open, so the user can correct the values and try again.
                MessageBox.Show(e.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            finally
            {
                // Runs on every exit path, including the password-mismatch return, so Apply always
                // reflects m_Config.IsAltered afterwards.
                CheckConfigAltered();
                this.Cursor = Cursors.Default;
            }
        }


        private void btnApply_Click(object sender, EventArgs e)
        {
            SaveSettingsCommon(true);
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            SaveSettingsCommon(false);
        }

        /// <summary>
        /// Apply is enabled exactly when m_Config has unsaved changes. Each text handler calls this
        /// after writing its value.
        /// </summary>
        private void CheckConfigAltered()
        {
            this.btnApply.Enabled = this.m_Config.IsAltered;
        }

        private void txtPathWebApp_TextChanged(object sender, System.EventArgs e)
        {
            // While m_DuringLoad is set, text set by the loading code is not written back into
            // m_Config and does not mark it altered.
            if (!this.m_DuringLoad)
            {
                this.m_Config.PathWebApp = this.txtPathWebApp.Text;
                this.CheckConfigAltered();
            }
        }

        private void txtPathNonWeb_TextChanged(object sender, System.EventArgs e)
        {
            if (!this.m_DuringLoad)
            {
                this.m_Config.PathNonWeb = this.txtPathNonWeb.Text;
                this.CheckConfigAltered();
            }
        }

        private void txtPathFiles_TextChanged(object sender, System.EventArgs e)
        {
            if (!this.m_DuringLoad)
            {
                this.m_Config.PathFiles = this.txtPathFiles.Text;
                // A Files path that is not local, such as a UNC share, sets m_AllNeedsRestart.
                // That flag makes SaveSettingsCommon show the notice to restart all services and
                // reset IIS.
                if (!FileUtility.IsLocal(this.m_Config.PathFiles))
                {
                    this.m_AllNeedsRestart = true;
                }
                this.CheckConfigAltered();
            }
        }
    }
}
