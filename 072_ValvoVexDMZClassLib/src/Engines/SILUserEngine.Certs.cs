using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// A user's client certificates and SSH keys (certinfo rows of CertType 1: DataType 1 the
    /// certificate's thumbprint, 2 its subject CN, 4 an SSH key's fingerprint; CertType 3 an SSH
    /// key a client showed that is not yet verified; CertType 2 rows of an organization name the
    /// issuers (CN, DataType 2) it trusts) and the check of a client certificate at sign-on.
    /// </summary>
    public partial class SILUserEngine
    {
        public const int CertTypeUser = 1;
        public const int CertTypeTrustedIssuer = 2;
        public const int CertTypeUnverifiedKey = 3;
        public const int DataTypeThumbprint = 1;
        public const int DataTypeCN = 2;
        public const int DataTypeSSHKeyHash = 4;

        /// <summary>Error of a client certificate that is required and missing or unknown.</summary>
        public const int ErrClientCertRequired = 2415;

        /// <summary>
        /// Imports a client certificate of the user (base64 DER or PEM text): its thumbprint is
        /// stored; the answer is the stored &lt;Cert&gt;.
        /// </summary>
        public string UserCertImportFromString(string userId, string certText)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null)
                return string.Empty;
            X509Certificate2 cert;
            try
            {
                string b64 = Regex.Replace(certText ?? string.Empty, "-----(BEGIN|END) CERTIFICATE-----|\\s", string.Empty);
                cert = new X509Certificate2(Convert.FromBase64String(b64));
            }
            catch (Exception ex) when (ex is FormatException || ex is CryptographicException)
            {
                Fail(ErrBadValue, "Not a certificate: " + ex.Message);
                return string.Empty;
            }
            string id = AddCertRow(user, CertTypeUser, DataTypeThumbprint, cert.Thumbprint, string.Empty);
            return id.Length == 0 ? string.Empty : CertXml(Row("SELECT * FROM certinfo WHERE ID=@id", P("@id", id)));
        }

        /// <summary>
        /// Adds an SSH public key of the user (OpenSSH "type base64 [comment]" or SSH2 "BEGIN SSH2
        /// PUBLIC KEY" text): its MD5 fingerprint is stored, also as the user's SSHFingerprint; the
        /// same key held as unverified goes. The answer is the stored &lt;Cert&gt;.
        /// </summary>
        public string UserKeyAdd(string userId, string keyText)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null)
                return string.Empty;
            string fingerprint = SSHKeyFingerprint(keyText);
            if (fingerprint == null)
            {
                Fail(ErrBadValue, "Not an SSH public key");
                return string.Empty;
            }
            Exec("DELETE FROM certinfo WHERE Username=@u AND CertType=@t AND DataType=@d AND CertData=@c",
                P("@u", userId, "@t", CertTypeUnverifiedKey, "@d", DataTypeSSHKeyHash, "@c", fingerprint));
            string id = AddCertRow(user, CertTypeUser, DataTypeSSHKeyHash, fingerprint, fingerprint);
            if (id.Length == 0 || !Exec("UPDATE users SET SSHFingerprint=@f WHERE Username=@u", P("@f", fingerprint, "@u", userId)))
                return string.Empty;
            return CertXml(Row("SELECT * FROM certinfo WHERE ID=@id", P("@id", id)));
        }

        /// <summary>The user's client certificates and SSH keys (verified and not) as &lt;Cert&gt; elements in &lt;UserCerts&gt;, as the SDK reads them.</summary>
        public string UserGetCertKeyDetails(string userId)
        {
            Engine.ClearError();
            if (Managed(userId) == null)
                return string.Empty;
            DataTable t = Rows("SELECT certinfo.*, users.RealName FROM certinfo LEFT JOIN users ON users.Username=certinfo.Username " +
                "WHERE certinfo.Username=@u AND certinfo.CertType IN (@t1, @t3) ORDER BY certinfo.Timestamp, certinfo.ID",
                P("@u", userId, "@t1", CertTypeUser, "@t3", CertTypeUnverifiedKey));
            return t == null ? string.Empty : "<UserCerts>" + string.Concat(t.Rows.Cast<DataRow>().Select(CertXml)) + "</UserCerts>";
        }

        /// <summary>
        /// Checks the client certificate a file transfer server was shown at the user's sign-on
        /// (its thumbprint, subject CN and issuer CN): one of the user's certificates by
        /// thumbprint, or by CN when the organization trusts the issuer. <paramref name="passwordOptional"/>
        /// says whether the certificate alone signs on (the organization's DefaultFTPCertPlusPW is
        /// off). A missing or unknown certificate fails with 2415; <paramref name="passwordRequired"/>
        /// then says whether the certificate was required (DefaultFTPCertRequired), so a password
        /// alone does not do.
        /// </summary>
        public bool UserCheckClientCert(string userId, int interfaceType, bool reserved, object reserved2, string certCN, string thumbprint,
            string issuerCN, ref bool passwordRequired, ref bool passwordOptional)
        {
            Engine.ClearError();
            SILUser user = UserGetDetails(userId, false, false);
            if (user == null)
                return false;
            DataRow inst = Row("SELECT DefaultFTPCertRequired, DefaultFTPCertPlusPW FROM institutions WHERE ID=@i", P("@i", user.OrgID));
            bool required = inst != null && I(inst, "DefaultFTPCertRequired") == 1;
            bool plusPassword = inst == null || I(inst, "DefaultFTPCertPlusPW") != 0;
            bool known = !string.IsNullOrEmpty(thumbprint) && Count("SELECT COUNT(*) FROM certinfo WHERE Username=@u AND CertType=@t AND DataType=@d AND CertData=@c",
                P("@u", userId, "@t", CertTypeUser, "@d", DataTypeThumbprint, "@c", thumbprint.Replace(":", string.Empty).Replace(" ", string.Empty).ToUpperInvariant())) > 0;
            if (!known && !string.IsNullOrEmpty(certCN) && !string.IsNullOrEmpty(issuerCN))
                known = Count("SELECT COUNT(*) FROM certinfo WHERE Username=@u AND CertType=@t AND DataType=@d AND CertData=@c", P("@u", userId, "@t", CertTypeUser, "@d", DataTypeCN, "@c", certCN)) > 0
                        && Count("SELECT COUNT(*) FROM certinfo WHERE InstID=@i AND CertType=@t AND DataType=@d AND CertData=@c", P("@i", user.OrgID, "@t", CertTypeTrustedIssuer, "@d", DataTypeCN, "@c", issuerCN)) > 0;
            if (!known)
            {
                passwordRequired = required;
                return Fail(ErrClientCertRequired, string.IsNullOrEmpty(thumbprint) && string.IsNullOrEmpty(certCN)
                    ? "No client certificate was shown" : "The client certificate " + certCN + " is not one of user " + user.LoginName);
            }
            passwordRequired = plusPassword;
            passwordOptional = !plusPassword;
            return true;
        }

        /// <summary>
        /// The MD5 fingerprint (colon-separated hex) of an SSH public key in OpenSSH or SSH2 text
        /// form, or null when the text holds none.
        /// </summary>
        internal static string SSHKeyFingerprint(string keyText)
        {
            string text = (keyText ?? string.Empty).Trim();
            string b64;
            if (text.StartsWith("---- BEGIN SSH2 PUBLIC KEY ----", StringComparison.Ordinal))
            {
                // SSH2 form: header lines ("Name: value", continued with a trailing backslash) before the base64 body.
                var body = new StringBuilder();
                bool continued = false;
                foreach (string line in text.Split('\n').Select(l => l.Trim()).Skip(1))
                {
                    if (line.StartsWith("---- END", StringComparison.Ordinal))
                        break;
                    bool header = continued || line.Contains(":");
                    continued = header && line.EndsWith("\\", StringComparison.Ordinal);
                    if (!header)
                        body.Append(line);
                }
                b64 = body.ToString();
            }
            else
            {
                string[] parts = text.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
                b64 = parts.Length >= 2 ? parts[1] : string.Empty;
            }
            byte[] blob;
            try
            {
                blob = Convert.FromBase64String(b64);
            }
            catch (FormatException)
            {
                return null;
            }
            // The key blob starts with its algorithm name as an SSH string (4-byte length, then "ssh-..." or "ecdsa-...").
            if (blob.Length < 8)
                return null;
            int n = (blob[0] << 24) | (blob[1] << 16) | (blob[2] << 8) | blob[3];
            if (n <= 0 || n > 64 || 4 + n > blob.Length)
                return null;
            string algorithm = Encoding.ASCII.GetString(blob, 4, n);
            if (!algorithm.StartsWith("ssh-", StringComparison.Ordinal) && !algorithm.StartsWith("ecdsa-", StringComparison.Ordinal))
                return null;
            using (MD5 md5 = MD5.Create())
                return string.Join(":", md5.ComputeHash(blob).Select(b => b.ToString("x2")));
        }

        private string AddCertRow(SILUser user, int certType, int dataType, string data, string sshFingerprint)
        {
            string existing = Value("SELECT ID FROM certinfo WHERE Username=@u AND CertType=@t AND DataType=@d AND CertData=@c",
                P("@u", user.ID, "@t", certType, "@d", dataType, "@c", data));
            if (existing.Length > 0)
            {
                Fail(ErrAlreadyExists, "User " + user.LoginName + " already has this " + (dataType == DataTypeSSHKeyHash ? "key" : "certificate"));
                return string.Empty;
            }
            string id = string.Empty;
            Globs.objUtility.MakeNewCertID(ref id);
            if (string.IsNullOrEmpty(id))
            {
                Fail(ErrDatabase, "No new certificate ID");
                return string.Empty;
            }
            return Exec("INSERT INTO certinfo (ID, InstID, Username, CertType, CertData, DataType, LoginName, SSHFingerprint, RootCert, Timestamp) VALUES (@id, @i, @u, @t, @c, @d, @l, @f, 0, @now)",
                P("@id", id, "@i", user.OrgID, "@u", user.ID, "@t", certType, "@c", data, "@d", dataType, "@l", user.LoginName, "@f", sshFingerprint, "@now", DateTime.Now)) ? id : string.Empty;
        }

        private static string CertXml(DataRow r)
        {
            if (r == null)
                return string.Empty;
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Cert");
            foreach (string field in new[] { "ID", "InstID", "Username", "LoginName", "RealName", "CertType", "DataType", "CertData" })
                SILUtility.MakeTag(sb, field, S(r, field));
            SILUtility.MakeTag(sb, "Verified", I(r, "CertType") == CertTypeUser ? 1 : 0);
            SILUtility.MakeTag(sb, "Timestamp", D(r, "Timestamp") == DateTime.MinValue ? string.Empty : SILUtility.MakeStandardTimeDate(D(r, "Timestamp")));
            SILUtility.EndTag(sb, "Cert");
            return sb.ToString();
        }
    }
}
