using System;
using System.Data;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.About;

namespace ValvoVex.DMZ.ConfigTool
{
    /// <summary>
    /// A plain dialog: captioned fields one under another, then OK and Cancel.
    /// </summary>
    public class EditorDialog : Form
    {
        private readonly TableLayoutPanel m_Fields = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(8) };
        protected readonly Button btnOK = new Button { Text = "OK", DialogResult = DialogResult.None };
        protected readonly Button btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };

        public EditorDialog()
        {
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MaximizeBox = MinimizeBox = false;
            var content = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, WrapContents = false };
            var buttons = new FlowLayoutPanel { AutoSize = true, Padding = new Padding(8) };
            buttons.Controls.Add(btnOK);
            buttons.Controls.Add(btnCancel);
            content.Controls.Add(m_Fields);
            content.Controls.Add(buttons);
            Controls.Add(content);
            Load += (s, e) => ClientSize = content.PreferredSize;
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            btnOK.Click += (s, e) =>
            {
                string error = Accept();
                if (error != null)
                {
                    MessageBox.Show(this, error, "Invalid Entry", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                DialogResult = DialogResult.OK;
                Close();
            };
        }

        protected T AddField<T>(string caption, T control) where T : Control
        {
            m_Fields.Controls.Add(new Label { Text = caption, AutoSize = true, Anchor = AnchorStyles.Left });
            if (control.Width < 250 && !(control is CheckBox) && !(control is Button))
                control.Width = 250;
            m_Fields.Controls.Add(control);
            return control;
        }

        /// <summary>
        /// Takes the entered values; returns an error text to keep the dialog open, or null.
        /// </summary>
        protected virtual string Accept() { return null; }

        protected static ComboBox OrganizationCombo(DataTable organizations, int orgID)
        {
            var combo = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = "Name", ValueMember = "ID", DataSource = organizations };
            combo.HandleCreated += (s, e) => combo.SelectedValue = orgID;
            return combo;
        }

        protected static int SelectedID(ComboBox combo)
        {
            return combo.SelectedValue == null ? 0 : Convert.ToInt32(combo.SelectedValue);
        }
    }

    /// <summary>
    /// The files path as a network share, with the account that opens it, and a test of it.
    /// </summary>
    public class UNCConfig : EditorDialog
    {
        private readonly TextBox txtUNC;
        private readonly TextBox txtUsername;
        private readonly TextBox txtPassword;

        public UNCConfig(string unc, string username, string password)
        {
            Text = "Files Path UNC Settings";
            txtUNC = AddField("UNC path:", new TextBox { Text = unc });
            txtUsername = AddField("Username:", new TextBox { Text = username });
            txtPassword = AddField("Password:", new TextBox { Text = password, UseSystemPasswordChar = true });
            Button test = AddField(string.Empty, new Button { Text = "Test", AutoSize = true });
            test.Click += (s, e) =>
            {
                TestingWindow tw = new TestingWindow();
                tw.Show(this);
                tw.StartTest(new ConfigTestUNC(txtUNC.Text, txtUsername.Text, txtPassword.Text, "Testing access to " + txtUNC.Text + "..."));
            };
        }

        public string UNC { get; private set; }
        public string Username { get; private set; }
        public string Password { get; private set; }

        protected override string Accept()
        {
            UNC = txtUNC.Text;
            Username = txtUsername.Text;
            Password = txtPassword.Text;
            return null;
        }
    }

    /// <summary>
    /// A list of IP masks, one a line; stored joined by commas. IPList is null after Cancel.
    /// </summary>
    public class IPListEditor : EditorDialog
    {
        private readonly TextBox txtList;
        private string m_IPList;

        public IPListEditor()
        {
            Text = "IP Addresses";
            txtList = AddField("IP addresses or masks (one a line):", new TextBox { Multiline = true, Height = 150, ScrollBars = ScrollBars.Vertical });
            Shown += (s, e) => txtList.Text = string.Join(Environment.NewLine, (m_IPList ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(m => m.Trim()));
            FormClosed += (s, e) => { if (DialogResult != DialogResult.OK) m_IPList = null; };
        }

        public string IPList { get { return m_IPList; } set { m_IPList = value; } }

        protected override string Accept()
        {
            m_IPList = string.Join(",", txtList.Lines.Select(l => l.Trim()).Where(l => l.Length > 0));
            return null;
        }
    }

    /// <summary>
    /// The MySQL connection string templates (pooled and non-pooled; {0} server, {1} database,
    /// {2} user, {3} password).
    /// </summary>
    public class MySQLAdvanced : EditorDialog
    {
        private readonly TextBox txtPooled;
        private readonly TextBox txtNonPooled;

        public MySQLAdvanced()
        {
            Text = "MySQL Advanced Settings";
            txtPooled = AddField("Pooled connection string:", new TextBox { Width = 500 });
            txtNonPooled = AddField("Non-pooled connection string:", new TextBox { Width = 500 });
            Shown += (s, e) => { txtPooled.Text = Config.DBMyPooledConnectionString; txtNonPooled.Text = Config.DBMyNonPooledConnectionString; };
        }

        public ConfigEditor Config { get; set; }

        protected override string Accept()
        {
            if (txtPooled.Text != Config.DBMyPooledConnectionString) Config.DBMyPooledConnectionString = txtPooled.Text;
            if (txtNonPooled.Text != Config.DBMyNonPooledConnectionString) Config.DBMyNonPooledConnectionString = txtNonPooled.Text;
            return null;
        }
    }

    /// <summary>
    /// The SQL Server connection string templates (the dialect is shown only).
    /// </summary>
    public class MSSQLAdvanced : EditorDialog
    {
        private readonly TextBox txtPooled;
        private readonly TextBox txtNonPooled;
        private readonly TextBox txtDialect;

        public MSSQLAdvanced()
        {
            Text = "SQL Server Advanced Settings";
            txtPooled = AddField("Pooled connection string:", new TextBox { Width = 500 });
            txtNonPooled = AddField("Non-pooled connection string:", new TextBox { Width = 500 });
            txtDialect = AddField("Dialect:", new TextBox { ReadOnly = true });
            Shown += (s, e) => { txtPooled.Text = Config.DBMSPooledConnectionString; txtNonPooled.Text = Config.DBMSNonPooledConnectionString; txtDialect.Text = Config.DBMSDialect; };
        }

        public ConfigEditor Config { get; set; }

        protected override string Accept()
        {
            if (txtPooled.Text != Config.DBMSPooledConnectionString) Config.DBMSPooledConnectionString = txtPooled.Text;
            if (txtNonPooled.Text != Config.DBMSNonPooledConnectionString) Config.DBMSNonPooledConnectionString = txtNonPooled.Text;
            return null;
        }
    }

    /// <summary>
    /// Picks a certificate of the machine's store.
    /// </summary>
    public class CertSelector : EditorDialog
    {
        private readonly ListBox lstCerts;

        public CertSelector(FTPCertificates certificates, FTPCertificates.CertificateStoreRow selected)
        {
            Text = "Select Certificate";
            lstCerts = AddField("Certificates:", new ListBox { Width = 500, Height = 200, DisplayMember = "SubjectName" });
            foreach (FTPCertificates.CertificateStoreRow row in certificates.CertificateStore.TypedRows)
                lstCerts.Items.Add(new CertItem(row));
            lstCerts.SelectedItem = lstCerts.Items.Cast<CertItem>().FirstOrDefault(i => i.Row == selected);
        }

        public FTPCertificates.CertificateStoreRow SelectedDataRow { get; private set; }

        protected override string Accept()
        {
            if (lstCerts.SelectedItem == null)
                return "Please select a certificate.";
            SelectedDataRow = ((CertItem)lstCerts.SelectedItem).Row;
            return null;
        }

        internal class CertItem
        {
            public CertItem(FTPCertificates.CertificateStoreRow row) { Row = row; }
            public FTPCertificates.CertificateStoreRow Row { get; }
            public override string ToString() { return Row.SubjectName; }
        }
    }

    /// <summary>
    /// An alternative FTP certificate: server IP, certificate and organization.
    /// </summary>
    public class FTPAltCertEditor : EditorDialog
    {
        private readonly TextBox txtServerIP;
        private readonly ComboBox cmbCert;
        private readonly ComboBox cmbOrg;

        public FTPAltCertEditor(FTPCertificates certificates, FTPCertificates.AlternativeCertificatesRow row)
        {
            DataRow = row ?? certificates.AlternativeCertificates.NewTypedRow();
            txtServerIP = AddField("Server IP:", new TextBox { Text = DataRow.ServerIP });
            cmbCert = AddField("Certificate:", new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, DisplayMember = "SubjectName", ValueMember = "ID", DataSource = certificates.CertificateStore, Width = 400 });
            cmbCert.HandleCreated += (s, e) => cmbCert.SelectedValue = DataRow.CertificateID;
            cmbOrg = AddField("Organization:", OrganizationCombo(certificates.Organization, DataRow.OrgID));
        }

        public FTPCertificates.AlternativeCertificatesRow DataRow { get; private set; }

        protected override string Accept()
        {
            if (txtServerIP.Text.Trim().Length == 0)
                return "Please enter a server IP address.";
            DataRow.ServerIP = txtServerIP.Text.Trim();
            DataRow.CertificateID = SelectedID(cmbCert);
            DataRow.OrgID = SelectedID(cmbOrg);
            return null;
        }
    }

    /// <summary>
    /// A NAT mapping for passive FTP.
    /// </summary>
    public class FTPNATEditor : EditorDialog
    {
        private readonly TextBox txtServerIP;
        private readonly TextBox txtNATIP;
        private readonly TextBox txtClients;

        public FTPNATEditor(NATForPassive map, NATForPassive.AddressMapRow row)
        {
            DataRow = row ?? map.AddressMap.NewTypedRow();
            txtServerIP = AddField("Server IP:", new TextBox { Text = DataRow.ServerIP });
            txtNATIP = AddField("NAT IP given to clients:", new TextBox { Text = DataRow.NATIP });
            txtClients = AddField("Client IPs:", new TextBox { Text = DataRow.ClientIPs });
        }

        public NATForPassive.AddressMapRow DataRow { get; private set; }

        protected override string Accept()
        {
            if (txtServerIP.Text.Trim().Length == 0 || txtNATIP.Text.Trim().Length == 0)
                return "Please enter the server IP and the NAT IP.";
            DataRow.ServerIP = txtServerIP.Text.Trim();
            DataRow.NATIP = txtNATIP.Text.Trim();
            DataRow.ClientIPs = txtClients.Text.Trim();
            return null;
        }
    }

    /// <summary>
    /// Where non-secure FTP is allowed: server IP and client IPs.
    /// </summary>
    public class FTPNonSecureEditor : EditorDialog
    {
        private readonly TextBox txtServerIP;
        private readonly TextBox txtClientIP;

        public FTPNonSecureEditor(FTPNonSecure map, FTPNonSecure.AddressMapRow row)
        {
            DataRow = row ?? map.AddressMap.NewTypedRow();
            txtServerIP = AddField("Server IP:", new TextBox { Text = DataRow.ServerIP });
            txtClientIP = AddField("Client IPs:", new TextBox { Text = DataRow.ClientIP });
        }

        public FTPNonSecure.AddressMapRow DataRow { get; private set; }

        protected override string Accept()
        {
            if (txtServerIP.Text.Trim().Length == 0)
                return "Please enter the server IP.";
            DataRow.ServerIP = txtServerIP.Text.Trim();
            DataRow.ClientIP = txtClientIP.Text.Trim();
            return null;
        }
    }

    /// <summary>
    /// An SSH server key: its name and private key. A new key is made when the dialog opens for
    /// one (keyTypeAndSize "type|bits" from SSHKeyTypeForm).
    /// </summary>
    public class SSHKeyEditor : EditorDialog
    {
        private readonly TextBox txtName;
        private readonly TextBox txtFingerprint;
        private readonly SSHAltBindings m_Bindings;

        public SSHKeyEditor(SSHAltBindings bindings, SSHAltBindings.ServerKeysRow row, string keyTypeAndSize)
        {
            m_Bindings = bindings;
            DataRow = row ?? bindings.ServerKeys.NewTypedRow();
            if (row == null)
            {
                DataRow.PrivateKey = ValvoVex.Net.Ssh.KeyUtility.CreatePrivateKey();
                DataRow.Fingerprint = SSHAltBindings.ServerKeysDataTable.Fingerprint(DataRow.PrivateKey);
            }
            txtName = AddField("Key name:", new TextBox { Text = DataRow.Name });
            AddField("Key type:", new Label { Text = string.IsNullOrEmpty(keyTypeAndSize) ? "(existing key)" : keyTypeAndSize.Replace('|', ' '), AutoSize = true });
            txtFingerprint = AddField("Fingerprint:", new TextBox { Text = DataRow.Fingerprint, ReadOnly = true, Width = 400 });
        }

        public SSHAltBindings.ServerKeysRow DataRow { get; private set; }

        protected override string Accept()
        {
            string name = txtName.Text.Trim();
            if (name.Length == 0)
                return "Please enter a key name.";
            if (m_Bindings.ServerKeys.TypedRows.Any(r => r != DataRow && r.Name == name))
                return "A key named \"" + name + "\" already exists.";
            DataRow.Name = name;
            return null;
        }
    }

    /// <summary>
    /// An alternative SSH binding: server IP, server key and organization.
    /// </summary>
    public class SSHAltBindingEditor : EditorDialog
    {
        private readonly TextBox txtServerIP;
        private readonly ComboBox cmbKey;
        private readonly ComboBox cmbOrg;

        public SSHAltBindingEditor(SSHAltBindings bindings, SSHAltBindings.AlternativeBindingsRow row)
        {
            DataRow = row ?? bindings.AlternativeBindings.NewTypedRow();
            txtServerIP = AddField("Server IP:", new TextBox { Text = DataRow.ServerIP });
            cmbKey = AddField("Server key:", new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList });
            cmbKey.Items.AddRange(bindings.ServerKeys.TypedRows.Select(r => (object)r.Name).ToArray());
            cmbKey.SelectedItem = DataRow.ServerKeyName;
            cmbOrg = AddField("Organization:", OrganizationCombo(bindings.Organizations, DataRow.OrgID));
        }

        public SSHAltBindings.AlternativeBindingsRow DataRow { get; private set; }

        protected override string Accept()
        {
            if (txtServerIP.Text.Trim().Length == 0 || cmbKey.SelectedItem == null)
                return "Please enter the server IP and choose a server key.";
            DataRow.ServerIP = txtServerIP.Text.Trim();
            DataRow.ServerKeyName = (string)cmbKey.SelectedItem;
            DataRow.OrgID = SelectedID(cmbOrg);
            return null;
        }
    }
}

namespace ValvoVex.DMZ.Core.About
{
    using ValvoVex.DMZ.ConfigTool;

    /// <summary>
    /// Shows a settings test running (on a worker thread) and its result.
    /// </summary>
    public class TestingWindow : Form
    {
        private readonly Label lblMessage = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };
        private readonly Button btnClose = new Button { Text = "Close", Dock = DockStyle.Bottom, Enabled = false };

        public TestingWindow()
        {
            Text = "Testing";
            Size = new Size(420, 160);
            StartPosition = FormStartPosition.CenterParent;
            Controls.Add(lblMessage);
            Controls.Add(btnClose);
            btnClose.Click += (s, e) => Close();
        }

        public void StartTest(IConfigTest test)
        {
            lblMessage.Text = test.BeginMessage;
            Cursor = Cursors.WaitCursor;
            new Thread(() =>
            {
                bool ok = test.RunTest();
                BeginInvoke(new GenericDelegate(() =>
                {
                    lblMessage.Text = test.EndMessage;
                    lblMessage.ForeColor = ok ? Color.DarkGreen : Color.DarkRed;
                    Cursor = Cursors.Default;
                    btnClose.Enabled = true;
                }));
            }) { IsBackground = true }.Start();
        }
    }
}
