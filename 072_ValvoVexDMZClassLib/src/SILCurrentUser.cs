using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The identity the program acts as (objUser) and the organization it acts in. Console programs act
    /// as the built-in Automation user, a system administrator of the chosen organization.
    /// </summary>
    public partial class SILCurrentUser
    {
        public const string AUTOMATION_USERNAME = "Automation";
        public const string ANONYMOUS_USERNAME = "Anonymous";
        /// <summary>Permission of a system administrator.</summary>
        public const int PERMISSION_SYSADMIN = 40;

        private readonly SILGlobals m_globs;
        private SILDictionary<string, string> m_inst = new SILDictionary<string, string>(string.Empty);

        public SILCurrentUser(SILGlobals globs)
        {
            m_globs = globs;
        }

        public string Username { get; private set; } = string.Empty;

        public int Permission { get; private set; }

        public new int InstID { get; set; }

        /// <summary>The current organization's row (column name to text; missing columns give "").</summary>
        public SILDictionary<string, string> Inst => m_inst;

        public string InstName => m_inst["Name"];

        /// <summary>The current organization's messaging setting (1 on, 0 off).</summary>
        public int InstMessaging => Org.Messaging;
        public string InstBaseURL => m_inst["BaseURL"];
        public string InstNoteSig => m_inst["NoteSig"];
        public string InstMessagesFolderID => m_inst["MessagesFolderID"];
        public string InstEmailNoteFlags => m_inst["EmailNoteFlags"];
        public string InstStylesheetFile => m_inst["StylesheetFile"];
        public string InstFormResponseEmail => m_inst["FormResponseEmail"];
        public string InstTechName => m_inst["TechName"];
        public string InstTechPhone => m_inst["TechPhone"];
        public string InstTechEmail => m_inst["TechEmail"];
        public string InstPassLength => m_inst["PassLength"];
        public string InstPassStrength => m_inst["PassStrength"];

        /// <summary>
        /// The group entries of a directory (objects of the group class under the path, named by the
        /// mask), keyed by DN, with the attributes of the macro list; the backup server is asked when
        /// the primary fails. Null when neither answers.
        /// </summary>
        public System.Collections.Hashtable LookupLDAPGroups(string primaryPath, string primaryLogin, string primaryPassword, string backupPath,
            string backupLogin, string backupPassword, string groupObjClass, string membershipField, string mask, System.Collections.ArrayList macroList)
        {
            foreach (var server in new[] { new[] { primaryPath, primaryLogin, primaryPassword }, new[] { backupPath, backupLogin, backupPassword } })
            {
                if (string.IsNullOrEmpty(server[0]))
                    continue;
                try
                {
                    var client = new ValvoVex.Net.Ldap.LdapAdminClient(server[0], server[1], server[2], m_globs.objDebug.GetDebug());
                    client.UserObjClass = groupObjClass;
                    client.MacroList = macroList;
                    var groups = string.IsNullOrEmpty(mask) || mask == "*" ? client.SearchForUsersAll() : client.SearchForUsers(mask);
                    if (groups != null)
                        return groups;
                    m_globs.objDebug.Log(LogLev.Warning, "SILCurrentUser.LookupLDAPGroups: " + server[0] + ": " + client.ErrorMessages);
                }
                catch (Exception ex)
                {
                    m_globs.objDebug.Log(LogLev.Warning, "SILCurrentUser.LookupLDAPGroups: " + server[0] + ": " + ex.Message);
                }
            }
            return null;
        }

        /// <summary>
        /// The groups a directory user belongs to through the membership attribute of the user entry:
        /// group DN to the group name the template makes of the group entry. Names already looked up
        /// are taken from (and added to) <paramref name="knownGroups"/>.
        /// </summary>
        public System.Collections.Hashtable GetLDAPGroupsByUserObj(string primaryPath, string primaryLogin, string primaryPassword, string backupPath,
            string backupLogin, string backupPassword, string membershipField, string groupNameTemplate, System.Collections.Hashtable user,
            System.Collections.Hashtable knownGroups)
        {
            var groups = new System.Collections.Hashtable();
            object value = string.IsNullOrEmpty(membershipField) || user == null ? null : user[membershipField.ToLowerInvariant()];
            System.Collections.IEnumerable dns = value is string one ? new object[] { one } : value as System.Collections.IEnumerable;
            if (dns == null)
                return groups;
            foreach (object o in dns)
            {
                string dn = Convert.ToString(o, CultureInfo.InvariantCulture);
                string name = knownGroups?[dn] as string;
                if (name == null)
                {
                    System.Collections.Hashtable entry = null;
                    foreach (var server in new[] { new[] { primaryPath, primaryLogin, primaryPassword }, new[] { backupPath, backupLogin, backupPassword } })
                    {
                        if (string.IsNullOrEmpty(server[0]))
                            continue;
                        try
                        {
                            var client = new ValvoVex.Net.Ldap.LdapAdminClient(server[0], server[1], server[2], m_globs.objDebug.GetDebug());
                            client.MacroList = SILUtility.GetMacroList(groupNameTemplate);
                            entry = client.GetEntryByDN(dn);
                            if (entry != null)
                                break;
                        }
                        catch (Exception ex)
                        {
                            m_globs.objDebug.Log(LogLev.Warning, "SILCurrentUser.GetLDAPGroupsByUserObj: " + dn + ": " + ex.Message);
                        }
                    }
                    if (entry == null)
                        continue;
                    name = m_globs.objUtility.ProcessMacros(groupNameTemplate, entry);
                    if (knownGroups != null)
                        knownGroups[dn] = name;
                }
                groups[dn] = name;
            }
            return groups;
        }

        /// <summary>
        /// Whether a directory user's groups (DN to name) let the user in under the group check: rule
        /// 0 no group may match the masks, rule 1 some group must match them, any other rule lets
        /// everyone in.
        /// </summary>
        public bool LDAPGroupsAllowed(System.Collections.Hashtable groups, int rule, string masks)
        {
            if (rule != 0 && rule != 1)
                return true;
            var names = (groups ?? new System.Collections.Hashtable()).Values.Cast<object>().Select(n => Convert.ToString(n, CultureInfo.InvariantCulture));
            return rule == 0
                ? names.All(n => m_globs.objUtility.ItemAllowedByMask(n, masks, "0"))
                : names.Any(n => m_globs.objUtility.ItemAllowedByMask(n, masks, "1"));
        }

        /// <summary>The current organization's settings that a program may change for its own run (the note signature).</summary>
        public SILOrgSettings Org => new SILOrgSettings(m_inst);

        /// <summary>
        /// Acts as the Automation user (system administrator) in the given organization and loads
        /// that organization's settings; an organization not (yet) in the database leaves them empty.
        /// </summary>
        public void ActAsAutomation(int instId = 0)
        {
            Username = AUTOMATION_USERNAME;
            Permission = PERMISSION_SYSADMIN;
            LoadInst(instId);
        }

        /// <summary>Acts as the anonymous user of the given organization.</summary>
        public void ActAsAnonymous(int instId = 0)
        {
            Username = ANONYMOUS_USERNAME;
            Permission = 0;
            LoadInst(instId);
        }

        private void LoadInst(int instId)
        {
            InstID = instId;
            var row = m_globs.objWrap.DoReadQueryRow("SELECT * FROM institutions WHERE ID=" + instId.ToString(CultureInfo.InvariantCulture), false);
            m_inst = row ?? new SILDictionary<string, string>(string.Empty);
        }

        /// <summary>The language code if it is one of the installed languages, else the default "en".</summary>
        public string CheckUserLangCode(string langCode)
        {
            if (!string.IsNullOrEmpty(langCode) && m_globs.objI11N.LanguageExists(langCode))
                return langCode;
            return SILI11N.DEFAULT_LANG;
        }

        /// <summary>True when the address is a loopback address or one of this machine's own.</summary>
        public bool IsIPLocal(string ipAddress)
        {
            if (!System.Net.IPAddress.TryParse(ipAddress, out var ip))
                return false;
            if (System.Net.IPAddress.IsLoopback(ip))
                return true;
            try
            {
                foreach (var local in System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName()))
                    if (local.Equals(ip))
                        return true;
            }
            catch (System.Net.Sockets.SocketException)
            {
            }
            return false;
        }
    }

    /// <summary>Random numbers and organization keys (objCrypt).</summary>
    public partial class SILCrypt : siLockCRYPTLib.siLockCryptAPI
    {
        private readonly SILGlobals m_globs;
        private DataFilePath m_encryptFile;
        private System.IO.MemoryStream m_encryptBuffer;

        public SILCrypt(SILGlobals globs)
        {
            m_globs = globs;
        }

        /// <summary>Name of the application the keys belong to.</summary>
        public string AppName { get; set; } = string.Empty;

        public string LastError { get; private set; } = string.Empty;

        /// <summary>A random number from 0 up to, not including, <paramref name="limit"/>.</summary>
        public int MakeRandomInt(int limit)
        {
            return (int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(limit);
        }

        /// <summary>The text of the last error (the COM interface's name of LastError).</summary>
        public string ErrorString => LastError;

        /// <summary>
        /// Starts storing a file of the organization in the file store, encrypted; the data file
        /// is named "folder ID/file ID". Returns 0, or 1 with LastError.
        /// </summary>
        public int EncryptToFileStart(string instId, string dataFile)
        {
            string[] parts = (dataFile ?? string.Empty).Split('/');
            if (parts.Length != 2 || !int.TryParse(instId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int org)
                || !int.TryParse(parts[0], NumberStyles.Integer, CultureInfo.InvariantCulture, out int folder))
            {
                LastError = "Invalid data file " + dataFile + " of organization " + instId;
                return 1;
            }
            m_encryptFile = new DataFilePath(org, folder, parts[1]);
            m_encryptBuffer = new System.IO.MemoryStream();
            LastError = string.Empty;
            return 0;
        }

        /// <summary>Adds the first <paramref name="count"/> bytes of the buffer to the file started. Returns 0, or 1 with LastError.</summary>
        public int EncryptToFileContinueArray(byte[] buffer, int count)
        {
            if (m_encryptBuffer == null)
            {
                LastError = "No file was started";
                return 1;
            }
            m_encryptBuffer.Write(buffer, 0, count);
            return 0;
        }

        /// <summary>Encrypts the content into the file store with the organization's key. Returns 0, or 1 with LastError.</summary>
        public int EncryptToFileFinish()
        {
            try
            {
                if (m_encryptBuffer == null)
                    throw new InvalidOperationException("No file was started");
                Encryption.EncryptToFile(m_encryptFile, m_encryptBuffer.ToArray(), m_globs.FileSystemFactory.Create());
                LastError = string.Empty;
                return 0;
            }
            catch (Exception ex)
            {
                LastError = "Unable to store the file: " + ex.Message;
                return 1;
            }
            finally
            {
                m_encryptBuffer = null;
                m_encryptFile = null;
            }
        }

        /// <summary>The stored form of a password in the organization (the organization-keyed password hash).</summary>
        public string CreatePWHashWithInst(string password, string instId)
        {
            return ApplicationHashing.ComputePasswordHash(password ?? string.Empty, int.Parse(instId, CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// Sets the organization's key from a passphrase (registry Institutions\id\Key, via Core's
        /// org key provider). Returns 0, or 1 with LastError on failure.
        /// </summary>
        public int SetInstitutionKey(string instId, string passphrase)
        {
            try
            {
                new OrgKeyRegistryProvider(new RegUtilityServiceWrapper()).SetOrgKey(int.Parse(instId, CultureInfo.InvariantCulture), passphrase);
                LastError = string.Empty;
                return 0;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                return 1;
            }
        }
    }

    /// <summary>String encryption through Core's EncryptUtility (objSNIEncryption).</summary>
    public class SILSNIEncryption
    {
        public string EncryptString(string plainText, string key) => EncryptUtility.Encrypt(plainText, key);

        public string DecryptString(string cipherText, string key) => EncryptUtility.Decrypt(cipherText, key);
    }

    /// <summary>A view of the current organization's row through which a program changes a setting for its run.</summary>
    public class SILOrgSettings
    {
        private readonly SILDictionary<string, string> m_inst;

        public SILOrgSettings(SILDictionary<string, string> inst)
        {
            m_inst = inst;
        }

        public string Name => m_inst["Name"];

        public string NoteSig
        {
            get => m_inst["NoteSig"];
            set => m_inst["NoteSig"] = value;
        }

        /// <summary>Whether the organization's users can send secure messages (1) or not (0).</summary>
        public int Messaging
        {
            get => int.TryParse(m_inst["Messaging"], NumberStyles.Integer, CultureInfo.InvariantCulture, out int m) ? m : 0;
            set => m_inst["Messaging"] = value.ToString(CultureInfo.InvariantCulture);
        }
    }
}
