using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ConfigTool
{
    /// <summary>
    /// A table whose rows are of one typed row class, for the tool's data sets.
    /// </summary>
    public abstract class TypedTable<TRow> : DataTable where TRow : DataRow
    {
        protected TypedTable(string name) : base(name) { }

        protected override Type GetRowType() { return typeof(TRow); }

        public TRow this[int index] { get { return (TRow)Rows[index]; } }

        public IEnumerable<TRow> TypedRows { get { return Rows.Cast<TRow>().Where(r => r.RowState != DataRowState.Deleted && r.RowState != DataRowState.Detached); } }

        protected DataColumn AddColumn(string name, Type type, object defaultValue)
        {
            DataColumn column = Columns.Add(name, type);
            column.DefaultValue = defaultValue;
            return column;
        }

        public TRow NewTypedRow() { return (TRow)NewRow(); }

        /// <summary>
        /// Rows in the order of their SortOrder column (the order the grids show).
        /// </summary>
        protected List<TRow> Ordered(string sortColumn)
        {
            return TypedRows.OrderBy(r => (int)r[sortColumn]).ToList();
        }

        /// <summary>
        /// Swaps the row at position index (in sort order) with its neighbour; false at either end.
        /// </summary>
        protected bool Swap(string sortColumn, int index, int offset)
        {
            List<TRow> rows = Ordered(sortColumn);
            int other = index + offset;
            if (index < 0 || index >= rows.Count || other < 0 || other >= rows.Count)
                return false;
            object order = rows[index][sortColumn];
            rows[index][sortColumn] = rows[other][sortColumn];
            rows[other][sortColumn] = order;
            return true;
        }

        protected int NextOrder(string sortColumn)
        {
            return TypedRows.Select(r => (int)r[sortColumn]).DefaultIfEmpty(-1).Max() + 1;
        }

        /// <summary>
        /// Splits a stored list: entries separated by ';', fields by '|'.
        /// </summary>
        protected static IEnumerable<string[]> SplitEntries(string data)
        {
            return (data ?? string.Empty).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(e => e.Split('|'));
        }

        protected static string Field(string[] fields, int index)
        {
            return index < fields.Length ? fields[index] : string.Empty;
        }
    }

    /// <summary>
    /// An ordered list of algorithms (SSL cipher suites, SSH ciphers, hash functions, key exchange),
    /// stored as "flag|name,flag|name,...": "n" marks a disabled entry; an enabled one is "u" in the
    /// SSL list and "y" in the SSH lists.
    /// </summary>
    public class CipherDataSet : DataSet
    {
        public CipherDataSet()
        {
            DataSetName = "CipherDataSet";
            CipherDataTable = new CipherDataTableDataTable();
            Tables.Add(CipherDataTable);
        }

        public CipherDataTableDataTable CipherDataTable { get; private set; }

        public class CipherDataTableDataTable : TypedTable<CipherDataTableRow>
        {
            private string m_EnabledFlag = "y";

            public CipherDataTableDataTable() : base("CipherDataTable")
            {
                AddColumn("Enabled", typeof(bool), true);
                AddColumn("Cipher", typeof(string), string.Empty);
                AddColumn("SortOrder", typeof(int), 0);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CipherDataTableRow(builder); }

            public void LoadData(string data, bool ssl)
            {
                m_EnabledFlag = ssl ? "u" : "y";
                Clear();
                int order = 0;
                foreach (string entry in (data ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int bar = entry.IndexOf('|');
                    CipherDataTableRow row = NewTypedRow();
                    row.Enabled = bar < 0 || entry.Substring(0, bar) != "n";
                    row.Cipher = bar < 0 ? entry : entry.Substring(bar + 1);
                    row.SortOrder = order++;
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public string QueryData(bool enabledOnly)
            {
                return string.Join(",", Ordered("SortOrder").Where(r => !enabledOnly || r.Enabled)
                    .Select(r => (r.Enabled ? m_EnabledFlag : "n") + "|" + r.Cipher));
            }

            public bool MoveUp(int index) { return Swap("SortOrder", index, -1); }

            public bool MoveDown(int index) { return Swap("SortOrder", index, 1); }

            public int CountEnabledCiphers() { return TypedRows.Count(r => r.Enabled); }
        }

        public class CipherDataTableRow : DataRow
        {
            internal CipherDataTableRow(DataRowBuilder builder) : base(builder) { }
            public bool Enabled { get { return (bool)this["Enabled"]; } set { this["Enabled"] = value; } }
            public string Cipher { get { return (string)this["Cipher"]; } set { this["Cipher"] = value; } }
            public int SortOrder { get { return (int)this["SortOrder"]; } set { this["SortOrder"] = value; } }
        }
    }

    /// <summary>
    /// The organizations of the server (for the per-organization bindings), read from the database.
    /// </summary>
    public class OrganizationDataTable : TypedTable<OrganizationRow>
    {
        public OrganizationDataTable(string name) : base(name)
        {
            AddColumn("ID", typeof(int), 0);
            AddColumn("Name", typeof(string), string.Empty);
        }

        protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new OrganizationRow(builder); }

        public void LoadData()
        {
            Clear();
            using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
            {
                if (!conn.Connect())
                    throw new ApplicationException("Unable to connect to the database to read the organizations");
                using (IDataReader reader = conn.DoRead_DR("SELECT ID, Name FROM institutions ORDER BY ID", null))
                {
                    while (reader.Read())
                    {
                        OrganizationRow row = NewTypedRow();
                        row.ID = Convert.ToInt32(reader["ID"]);
                        row.Name = Convert.ToString(reader["Name"]);
                        Rows.Add(row);
                    }
                }
            }
            AcceptChanges();
        }
    }

    public class OrganizationRow : DataRow
    {
        internal OrganizationRow(DataRowBuilder builder) : base(builder) { }
        public int ID { get { return (int)this["ID"]; } set { this["ID"] = value; } }
        public string Name { get { return (string)this["Name"]; } set { this["Name"] = value; } }
    }

    /// <summary>
    /// SSH server keys (name and private key; "(default)" is the server's own key) and the
    /// alternative bindings (server IP, key name, organization), stored as
    /// "ServerIP|KeyName|OrgID;...".
    /// </summary>
    public class SSHAltBindings : DataSet
    {
        public SSHAltBindings()
        {
            DataSetName = "SSHAltBindings";
            Organizations = new OrganizationDataTable("Organizations");
            ServerKeys = new ServerKeysDataTable();
            AlternativeBindings = new AlternativeBindingsDataTable();
            Tables.Add(Organizations);
            Tables.Add(ServerKeys);
            Tables.Add(AlternativeBindings);
        }

        public OrganizationDataTable Organizations { get; private set; }
        public ServerKeysDataTable ServerKeys { get; private set; }
        public AlternativeBindingsDataTable AlternativeBindings { get; private set; }

        public class ServerKeysDataTable : TypedTable<ServerKeysRow>
        {
            public ServerKeysDataTable() : base("ServerKeys")
            {
                DataColumn name = AddColumn("Name", typeof(string), string.Empty);
                name.Unique = true;
                AddColumn("Fingerprint", typeof(string), string.Empty);
                AddColumn("PrivateKey", typeof(string), string.Empty);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new ServerKeysRow(builder); }

            public void LoadData(SILDictionary<string, string> keys)
            {
                Clear();
                foreach (KeyValuePair<string, string> key in keys)
                {
                    ServerKeysRow row = NewTypedRow();
                    row.Name = key.Key;
                    row.PrivateKey = key.Value ?? string.Empty;
                    row.Fingerprint = Fingerprint(row.PrivateKey);
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public SILDictionary<string, string> QueryData()
            {
                SILDictionary<string, string> keys = new SILDictionary<string, string>(string.Empty);
                foreach (ServerKeysRow row in TypedRows)
                    keys.Add(row.Name, row.PrivateKey);
                return keys;
            }

            public void AddServerKeysRow(ServerKeysRow row) { Rows.Add(row); }

            public void RemoveServerKeysRow(ServerKeysRow row) { Rows.Remove(row); }

            /// <summary>
            /// The fingerprint of a stored key, or an empty string when it cannot be read.
            /// </summary>
            internal static string Fingerprint(string privateKey)
            {
                try { return string.IsNullOrEmpty(privateKey) ? string.Empty : ValvoVex.Net.Ssh.KeyUtility.GetFingerprintFromPrivateKey(privateKey); }
                catch (Exception) { return string.Empty; }
            }
        }

        public class ServerKeysRow : DataRow
        {
            internal ServerKeysRow(DataRowBuilder builder) : base(builder) { }
            public string Name { get { return (string)this["Name"]; } set { this["Name"] = value; } }
            public string Fingerprint { get { return (string)this["Fingerprint"]; } set { this["Fingerprint"] = value; } }
            public string PrivateKey { get { return (string)this["PrivateKey"]; } set { this["PrivateKey"] = value; } }
        }

        public class AlternativeBindingsDataTable : TypedTable<AlternativeBindingsRow>
        {
            public AlternativeBindingsDataTable() : base("AlternativeBindings")
            {
                AddColumn("ServerIP", typeof(string), string.Empty);
                AddColumn("ServerKeyName", typeof(string), string.Empty);
                AddColumn("OrgID", typeof(int), 0);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new AlternativeBindingsRow(builder); }

            public void LoadData(string data)
            {
                Clear();
                foreach (string[] fields in SplitEntries(data))
                {
                    AlternativeBindingsRow row = NewTypedRow();
                    row.ServerIP = Field(fields, 0);
                    row.ServerKeyName = Field(fields, 1);
                    row.OrgID = int.TryParse(Field(fields, 2), out int org) ? org : 0;
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public string QueryData()
            {
                return string.Join(";", TypedRows.Select(r => r.ServerIP + "|" + r.ServerKeyName + "|" + r.OrgID));
            }

            public void AddAlternativeBindingsRow(AlternativeBindingsRow row) { Rows.Add(row); }

            public void RemoveAlternativeBindingsRow(AlternativeBindingsRow row) { Rows.Remove(row); }
        }

        public class AlternativeBindingsRow : DataRow
        {
            internal AlternativeBindingsRow(DataRowBuilder builder) : base(builder) { }
            public string ServerIP { get { return (string)this["ServerIP"]; } set { this["ServerIP"] = value; } }
            public string ServerKeyName { get { return (string)this["ServerKeyName"]; } set { this["ServerKeyName"] = value; } }
            public int OrgID { get { return (int)this["OrgID"]; } set { this["OrgID"] = value; } }
        }
    }

    /// <summary>
    /// The NAT map for passive FTP: server IP, the address given to clients and which clients get it,
    /// in order, stored as "ServerIP|NATIP|ClientIPs;...".
    /// </summary>
    public class NATForPassive : DataSet
    {
        public NATForPassive()
        {
            DataSetName = "NATForPassive";
            AddressMap = new AddressMapDataTable();
            Tables.Add(AddressMap);
        }

        public AddressMapDataTable AddressMap { get; private set; }

        public class AddressMapDataTable : TypedTable<AddressMapRow>
        {
            public AddressMapDataTable() : base("AddressMap")
            {
                AddColumn("ServerIP", typeof(string), string.Empty);
                AddColumn("NATIP", typeof(string), string.Empty);
                AddColumn("ClientIPs", typeof(string), string.Empty);
                AddColumn("SortOrder", typeof(int), 0);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new AddressMapRow(builder); }

            public void LoadData(string data)
            {
                Clear();
                int order = 0;
                foreach (string[] fields in SplitEntries(data))
                {
                    AddressMapRow row = NewTypedRow();
                    row.ServerIP = Field(fields, 0);
                    row.NATIP = Field(fields, 1);
                    row.ClientIPs = Field(fields, 2);
                    row.SortOrder = order++;
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public string QueryData()
            {
                return string.Join(";", Ordered("SortOrder").Select(r => r.ServerIP + "|" + r.NATIP + "|" + r.ClientIPs));
            }

            public bool MoveUp(int index) { return Swap("SortOrder", index, -1); }

            public bool MoveDown(int index) { return Swap("SortOrder", index, 1); }

            public void AddAddressMapRow(AddressMapRow row)
            {
                row.SortOrder = NextOrder("SortOrder");
                Rows.Add(row);
            }

            public void RemoveAddressMapRow(AddressMapRow row) { Rows.Remove(row); }
        }

        public class AddressMapRow : DataRow
        {
            internal AddressMapRow(DataRowBuilder builder) : base(builder) { }
            public string ServerIP { get { return (string)this["ServerIP"]; } set { this["ServerIP"] = value; } }
            public string NATIP { get { return (string)this["NATIP"]; } set { this["NATIP"] = value; } }
            public string ClientIPs { get { return (string)this["ClientIPs"]; } set { this["ClientIPs"] = value; } }
            public int SortOrder { get { return (int)this["SortOrder"]; } set { this["SortOrder"] = value; } }
        }
    }

    /// <summary>
    /// Where non-secure FTP is allowed: server IP and client IPs, in order, stored as
    /// "ServerIP|ClientIPs;...".
    /// </summary>
    public class FTPNonSecure : DataSet
    {
        public FTPNonSecure()
        {
            DataSetName = "FTPNonSecure";
            AddressMap = new AddressMapDataTable();
            Tables.Add(AddressMap);
        }

        public AddressMapDataTable AddressMap { get; private set; }

        public class AddressMapDataTable : TypedTable<AddressMapRow>
        {
            public AddressMapDataTable() : base("AddressMap")
            {
                AddColumn("ServerIP", typeof(string), string.Empty);
                AddColumn("ClientIP", typeof(string), string.Empty);
                AddColumn("SortOrder", typeof(int), 0);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new AddressMapRow(builder); }

            public void LoadData(string data)
            {
                Clear();
                int order = 0;
                foreach (string[] fields in SplitEntries(data))
                {
                    AddressMapRow row = NewTypedRow();
                    row.ServerIP = Field(fields, 0);
                    row.ClientIP = Field(fields, 1);
                    row.SortOrder = order++;
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public string QueryData()
            {
                return string.Join(";", Ordered("SortOrder").Select(r => r.ServerIP + "|" + r.ClientIP));
            }

            public bool MoveUp(int index) { return Swap("SortOrder", index, -1); }

            public bool MoveDown(int index) { return Swap("SortOrder", index, 1); }

            public void AddAddressMapRow(AddressMapRow row)
            {
                row.SortOrder = NextOrder("SortOrder");
                Rows.Add(row);
            }

            public void RemoveAddressMapRow(AddressMapRow row) { Rows.Remove(row); }
        }

        public class AddressMapRow : DataRow
        {
            internal AddressMapRow(DataRowBuilder builder) : base(builder) { }
            public string ServerIP { get { return (string)this["ServerIP"]; } set { this["ServerIP"] = value; } }
            public string ClientIP { get { return (string)this["ClientIP"]; } set { this["ClientIP"] = value; } }
            public int SortOrder { get { return (int)this["SortOrder"]; } set { this["SortOrder"] = value; } }
        }
    }

    /// <summary>
    /// FTP certificates: the organizations, the machine's certificate store (each certificate with a
    /// record ID) and the alternative certificates per server IP and organization, stored as
    /// "ServerIP|Issuer|SerialNumber|OrgID;...".
    /// </summary>
    public class FTPCertificates : DataSet
    {
        public FTPCertificates()
        {
            DataSetName = "FTPCertificates";
            Organization = new OrganizationDataTable("Organization");
            CertificateStore = new CertificateStoreDataTable();
            AlternativeCertificates = new AlternativeCertificatesDataTable(CertificateStore);
            Tables.Add(Organization);
            Tables.Add(CertificateStore);
            Tables.Add(AlternativeCertificates);
        }

        public OrganizationDataTable Organization { get; private set; }
        public CertificateStoreDataTable CertificateStore { get; private set; }
        public AlternativeCertificatesDataTable AlternativeCertificates { get; private set; }

        public class CertificateStoreDataTable : TypedTable<CertificateStoreRow>
        {
            public CertificateStoreDataTable() : base("CertificateStore")
            {
                AddColumn("ID", typeof(int), 0);
                AddColumn("Issuer", typeof(string), string.Empty);
                AddColumn("SerialNumber", typeof(string), string.Empty);
                AddColumn("SubjectName", typeof(string), string.Empty);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new CertificateStoreRow(builder); }

            /// <summary>
            /// The certificates with a private key in the machine's personal store.
            /// </summary>
            public void LoadData()
            {
                Clear();
                X509Store store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
                store.Open(OpenFlags.ReadOnly);
                try
                {
                    foreach (X509Certificate2 cert in store.Certificates)
                    {
                        if (cert.HasPrivateKey)
                            Add(cert.Issuer, cert.SerialNumber, cert.Subject);
                    }
                }
                finally
                {
                    store.Close();
                }
                AcceptChanges();
            }

            private CertificateStoreRow Add(string issuer, string serial, string subject)
            {
                CertificateStoreRow row = NewTypedRow();
                row.ID = TypedRows.Select(r => r.ID).DefaultIfEmpty(0).Max() + 1;
                row.Issuer = issuer;
                row.SerialNumber = serial;
                row.SubjectName = subject;
                Rows.Add(row);
                return row;
            }

            /// <summary>
            /// The record ID of the certificate, or 0 when it is not in the store.
            /// </summary>
            public int FindID(string issuer, string serial)
            {
                CertificateStoreRow row = TypedRows.FirstOrDefault(r => r.Issuer == issuer && string.Equals(r.SerialNumber, serial, StringComparison.OrdinalIgnoreCase));
                return row == null ? 0 : row.ID;
            }

            /// <summary>
            /// As FindID; a certificate that is not in the store is added, shown as not found.
            /// </summary>
            public int FindOrAddID(string issuer, string serial)
            {
                int id = FindID(issuer, serial);
                if (id == 0)
                    id = Add(issuer, serial, string.IsNullOrEmpty(issuer) ? "(none)" : "(not found) " + issuer + " " + serial).ID;
                return id;
            }

            public CertificateStoreRow FindByID(int id)
            {
                return TypedRows.FirstOrDefault(r => r.ID == id);
            }
        }

        public class CertificateStoreRow : DataRow
        {
            internal CertificateStoreRow(DataRowBuilder builder) : base(builder) { }
            public int ID { get { return (int)this["ID"]; } set { this["ID"] = value; } }
            public string Issuer { get { return (string)this["Issuer"]; } set { this["Issuer"] = value; } }
            public string SerialNumber { get { return (string)this["SerialNumber"]; } set { this["SerialNumber"] = value; } }
            public string SubjectName { get { return (string)this["SubjectName"]; } set { this["SubjectName"] = value; } }
        }

        public class AlternativeCertificatesDataTable : TypedTable<AlternativeCertificatesRow>
        {
            private readonly CertificateStoreDataTable m_Store;

            public AlternativeCertificatesDataTable(CertificateStoreDataTable store) : base("AlternativeCertificates")
            {
                m_Store = store;
                AddColumn("ServerIP", typeof(string), string.Empty);
                AddColumn("CertificateID", typeof(int), 0);
                AddColumn("OrgID", typeof(int), 0);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new AlternativeCertificatesRow(builder); }

            public void LoadData(string data)
            {
                Clear();
                foreach (string[] fields in SplitEntries(data))
                {
                    AlternativeCertificatesRow row = NewTypedRow();
                    row.ServerIP = Field(fields, 0);
                    row.CertificateID = m_Store.FindOrAddID(Field(fields, 1), Field(fields, 2));
                    row.OrgID = int.TryParse(Field(fields, 3), out int org) ? org : 0;
                    Rows.Add(row);
                }
                AcceptChanges();
            }

            public string QueryData()
            {
                return string.Join(";", TypedRows.Select(r =>
                {
                    CertificateStoreRow cert = m_Store.FindByID(r.CertificateID);
                    return r.ServerIP + "|" + (cert == null ? string.Empty : cert.Issuer) + "|" + (cert == null ? string.Empty : cert.SerialNumber) + "|" + r.OrgID;
                }));
            }

            public void AddAlternativeCertificatesRow(AlternativeCertificatesRow row) { Rows.Add(row); }

            public void RemoveAlternativeCertificatesRow(AlternativeCertificatesRow row) { Rows.Remove(row); }
        }

        public class AlternativeCertificatesRow : DataRow
        {
            internal AlternativeCertificatesRow(DataRowBuilder builder) : base(builder) { }
            public string ServerIP { get { return (string)this["ServerIP"]; } set { this["ServerIP"] = value; } }
            public int CertificateID { get { return (int)this["CertificateID"]; } set { this["CertificateID"] = value; } }
            public int OrgID { get { return (int)this["OrgID"]; } set { this["OrgID"] = value; } }
        }
    }

    /// <summary>
    /// The web farm's nodes and when each last reported in, read from the database.
    /// </summary>
    public class WebfarmStatus : DataSet
    {
        public WebfarmStatus()
        {
            DataSetName = "WebfarmStatus";
            _NodeStatus = new NodeStatusDataTable();
            Tables.Add(_NodeStatus);
        }

        public NodeStatusDataTable _NodeStatus { get; private set; }

        public class NodeStatusDataTable : TypedTable<NodeStatusRow>
        {
            public NodeStatusDataTable() : base("NodeStatus")
            {
                AddColumn("NodeID", typeof(int), 0);
                AddColumn("LastPing", typeof(DateTime), DateTime.MinValue);
                AddColumn("LastPingAge", typeof(TimeSpan), TimeSpan.Zero);
            }

            protected override DataRow NewRowFromBuilder(DataRowBuilder builder) { return new NodeStatusRow(builder); }

            public void RefreshData()
            {
                using (DbConn conn = new DbConn(SystemSettings.DatabaseSettings()))
                {
                    if (!conn.Connect())
                        throw new ApplicationException("Unable to connect to the database to read the web farm status");
                    Clear();
                    using (IDataReader reader = conn.DoRead_DR("SELECT NodeID, LastTouch, NOW() AS DBNow FROM nodestatus ORDER BY NodeID", null))
                    {
                        while (reader.Read())
                        {
                            NodeStatusRow row = NewTypedRow();
                            row.NodeID = Convert.ToInt32(reader["NodeID"]);
                            row.LastPing = reader["LastTouch"] is DBNull ? DateTime.MinValue : Convert.ToDateTime(reader["LastTouch"]);
                            row.LastPingAge = Convert.ToDateTime(reader["DBNow"]) - row.LastPing;
                            Rows.Add(row);
                        }
                    }
                    AcceptChanges();
                }
            }
        }

        public class NodeStatusRow : DataRow
        {
            internal NodeStatusRow(DataRowBuilder builder) : base(builder) { }
            public int NodeID { get { return (int)this["NodeID"]; } set { this["NodeID"] = value; } }
            public DateTime LastPing { get { return (DateTime)this["LastPing"]; } set { this["LastPing"] = value; } }
            public TimeSpan LastPingAge { get { return (TimeSpan)this["LastPingAge"]; } set { this["LastPingAge"] = value; } }
        }
    }
}
