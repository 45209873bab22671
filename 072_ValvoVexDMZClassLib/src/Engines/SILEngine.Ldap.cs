using System;
using System.Collections;
using System.Security.Cryptography.X509Certificates;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILEngine
    {
        /// <summary>
        /// The login name of the directory user a client certificate belongs to (certtouser.aspx, for
        /// each LDAP source of an organization that takes user names from client certificates): the
        /// primary server, or the backup server when the primary cannot be searched, is searched with
        /// the administrator's credentials for the objects of the user class whose
        /// <paramref name="ldapField"/> equals a value of the certificate, chosen by
        /// <paramref name="certValue"/>: 0 the subject CN, 1 the subject alternative name, 2 the whole
        /// subject, 3 the subject's e-mail address (E). Exactly one object must match. With
        /// <paramref name="subjectMustMatchLDAPCert"/> one of the certificates in the object's
        /// <paramref name="clientCertField"/> must have the subject of the client certificate too.
        /// Gives the object's <paramref name="usernameField"/>, or "" when no single user matches
        /// (ErrorDescription tells why). Server type 1 is Active Directory.
        /// </summary>
        public string FindLDAPUserWithCertAndBackupServer(int ldapServerType, string primaryServer, string primaryAdminLogin, string primaryAdminPassword,
            string backupServer, string backupAdminLogin, string backupAdminPassword, string userObjClass, string usernameField,
            string clientCertField, int certValue, string ldapField, X509Certificate2 clientCert, bool subjectMustMatchLDAPCert)
        {
            const string method = "SILEngine.FindLDAPUserWithCertAndBackupServer";
            ClearError();
            string subject = clientCert?.Subject ?? string.Empty;
            string value;
            switch (certValue)
            {
                case 0: value = m_globs.objUtility.ExtractFieldFromCertSubject(subject, "CN"); break;
                case 1: value = m_globs.objUtility.ExtractSubjectAlternativeNameFromCert(clientCert); break;
                case 2: value = subject; break;
                case 3: value = m_globs.objUtility.ExtractFieldFromCertSubject(subject, "E"); break;
                default: value = string.Empty; break;
            }
            if (string.IsNullOrEmpty(value) || string.IsNullOrEmpty(ldapField) || string.IsNullOrEmpty(usernameField))
            {
                SetError(3204, "The client certificate gives no value " + certValue + " to match against the directory field '" + ldapField + "'");
                m_globs.objDebug.Log(LogLev.Debug, method + ": " + ErrorDescription);
                return string.Empty;
            }

            // The user search ANDs the match with the user class and a present login attribute, so
            // every object found is keyed by its own login name.
            Hashtable users = null;
            foreach (var server in new[] { new[] { primaryServer, primaryAdminLogin, primaryAdminPassword }, new[] { backupServer, backupAdminLogin, backupAdminPassword } })
            {
                if (string.IsNullOrEmpty(server[0]))
                    continue;
                try
                {
                    var client = new ValvoVex.Net.Ldap.LdapAdminClient(server[0], server[1], server[2], m_globs.objDebug.GetDebug());
                    if (ldapServerType == 1)
                        client.IsActiveDirectory = true;
                    client.UserObjClass = userObjClass;
                    client.UsernameField = usernameField;
                    client.AdditionalSearchClause = ldapField + "=" + ValvoVex.Net.Ldap.LdapClient.EscapeLdapSearchFilter(value);
                    client.MacroList = new ArrayList { usernameField.ToLowerInvariant() };
                    if (!string.IsNullOrEmpty(clientCertField))
                        client.MacroList.Add(clientCertField.ToLowerInvariant());
                    users = client.SearchForUsersAll();
                    if (users != null)
                        break;
                    m_globs.objDebug.Log(LogLev.Warning, method + ": " + server[0] + ": " + client.ErrorMessages);
                }
                catch (Exception ex)
                {
                    m_globs.objDebug.Log(LogLev.Warning, method + ": " + server[0] + ": " + ex.Message);
                }
            }
            if (users == null)
            {
                SetError(3203, "Unable to search the directory servers " + primaryServer + " and " + backupServer);
                return string.Empty;
            }
            if (users.Count != 1)
            {
                SetError(3204, users.Count + " directory users have " + ldapField + " '" + value + "' of the client certificate");
                m_globs.objDebug.Log(LogLev.Debug, method + ": " + ErrorDescription);
                return string.Empty;
            }
            Hashtable user = null;
            foreach (DictionaryEntry e in users)
                user = (Hashtable)e.Value;
            if (subjectMustMatchLDAPCert)
            {
                bool matched = false;
                foreach (X509Certificate cert in m_globs.objUtility.GetCertsFromLDAPUserHash(user, clientCertField))
                    matched |= string.Equals(cert.Subject, subject, StringComparison.OrdinalIgnoreCase);
                if (!matched)
                {
                    SetError(3204, "No certificate of directory user " + user["mi:dn"] + " has the subject '" + subject + "' of the client certificate");
                    m_globs.objDebug.Log(LogLev.Debug, method + ": " + ErrorDescription);
                    return string.Empty;
                }
            }
            string loginName = Convert.ToString(((object[])user[usernameField.ToLowerInvariant()])[0]);
            m_globs.objDebug.Log(LogLev.Debug, method + ": client certificate '" + subject + "' belongs to directory user '" + loginName + "'");
            return loginName;
        }
    }
}
