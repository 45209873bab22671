using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The engine of the programs (objEngine): the org, user and folder operations, the audit log,
    /// notifications, and the last error (ErrorCode/ErrorDescription) of any of them.
    /// </summary>
    public partial class SILEngine
    {
        private readonly SILGlobals m_globs;

        public SILEngine(SILGlobals globs)
        {
            m_globs = globs;
            orgEngine = new SILOrgEngine(this, globs);
            userEngine = new SILUserEngine(this, globs);
            folderEngine = new SILFolderEngine(this, globs);
        }

        public int ErrorCode { get; set; }

        public string ErrorDescription { get; set; } = string.Empty;

        public SILOrgEngine orgEngine { get; }

        public SILUserEngine userEngine { get; }

        public SILFolderEngine folderEngine { get; }

        /// <summary>
        /// Tests the content scanning server (antivirus, or DLP when <paramref name="isDLP"/>) of the
        /// settings: an ICAP OPTIONS request to its URL must be answered with success. On failure
        /// ErrorDescription tells why. The scanner ID and the last argument are not used.
        /// </summary>
        public bool SysTestCScan(string scannerId, bool isDLP, bool reserved)
        {
            ClearError();
            CScanSettings settings = SILGlobals.GetCScanSettings(this, false, isDLP);
            try
            {
                using (var client = new ValvoVex.Net.Icap.IcapClient(settings.ServerURL))
                {
                    client.ConnectionTimeout = settings.ConnTimeoutSecs;
                    client.MaxConnectionAttempts = Math.Max(1, settings.MaxAttempts);
                    client.Connect();
                    client.Options();
                    var response = client.GetResponse();
                    if (!response.IsSuccess)
                    {
                        SetError(3600, "Content scanning server " + settings.ServerURL + " answered " + response.StatusCode + " " + response.StatusDescription);
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                SetError(3600, "Content scanning server " + settings.ServerURL + " could not be reached: " + ex.Message);
                return false;
            }
        }

        public void ClearError()
        {
            ErrorCode = 0;
            ErrorDescription = string.Empty;
        }

        public void SetError(int code, string description)
        {
            ErrorCode = code;
            ErrorDescription = description;
            m_globs.objDebug.Log(LogLev.Error, "SILEngine error " + code + ": " + description);
        }

        /// <summary>
        /// Writes one row to the audit log table (log). The arguments after the action follow the
        /// table's columns: org, user, folder, file, target, address, error number, four parameters,
        /// message, transfer size, agent, duration, certificate, virtual folder, scanner, interface.
        /// </summary>
        public void LogAuditLong(Enum action, object instId, string username, object folderId, string folderPath,
            object fileId, string fileName, string targetId, string targetName, string ipAddress, int errorNumber,
            string parm1 = "", string parm2 = "", string parm3 = "", object parm4 = null, string message = "",
            object xferSize = null, string agentBrand = "", string agentVersion = "", object duration = null,
            string cert = "", string virtualFolderId = "", string virtualFolderPath = "", string cscanName = "")
        {
            string Number(object v) { string t = SILDBWrap.MakeNonNull(v); return t.Length == 0 ? "0" : t; }
            var values = new SILDictionary<string, string>(string.Empty);
            values.Add("LogTime", m_globs.objWrap.NiceNow(true));
            values.Add("Action", AuditLogActions.GetActionString(action));
            values.Add("InstID", Number(instId));
            values.Add("Username", username ?? string.Empty);
            values.Add("FolderID", Number(folderId));
            values.Add("FolderPath", folderPath ?? string.Empty);
            values.Add("FileID", Number(fileId));
            values.Add("FileName", fileName ?? string.Empty);
            values.Add("TargetID", targetId ?? string.Empty);
            values.Add("TargetName", targetName ?? string.Empty);
            values.Add("IPAddress", ipAddress ?? string.Empty);
            values.Add("Error", errorNumber.ToString(CultureInfo.InvariantCulture));
            values.Add("Parm1", parm1 ?? string.Empty);
            values.Add("Parm2", parm2 ?? string.Empty);
            values.Add("Parm3", parm3 ?? string.Empty);
            values.Add("Parm4", SILDBWrap.MakeNonNull(parm4));
            values.Add("Message", message ?? string.Empty);
            values.Add("XferSize", Number(xferSize));
            values.Add("AgentBrand", agentBrand ?? string.Empty);
            values.Add("AgentVersion", agentVersion ?? string.Empty);
            values.Add("ResilNode", m_globs.ResiliencyNode);
            values.Add("Duration", Number(duration));
            values.Add("Cert", cert ?? string.Empty);
            values.Add("VirtualFolderID", Number(virtualFolderId));
            values.Add("VirtualFolderPath", virtualFolderPath ?? string.Empty);
            values.Add("CScanName", cscanName ?? string.Empty);
            string table = "log";
            SILDictionary<string, string> none = null;
            if (m_globs.objWrap.DoInsertQuery(ref table, ref values, ref none) != (int)SILConst.EXIT_SUCCESS)
                SetError(3000, "Unable to write audit log entry: " + m_globs.objWrap.LastError);
        }

        /// <summary>Whether login names must be unique across all organizations ("1") or only within one ("0").</summary>
        public bool SysChangeEnforceUniqueLoginNames(string enforce)
        {
            ClearError();
            try
            {
                SystemSettings.EnforceUniqueLoginNames = SILUtility.StrToBool(enforce);
                return true;
            }
            catch (Exception ex)
            {
                SetError(3001, "Unable to change the unique login names setting: " + ex.Message);
                return false;
            }
        }
    }

    /// <summary>Organization (institution) operations.</summary>
    public partial class SILOrgEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILOrgEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        /// <summary>
        /// Adds an organization and returns its ID, or -1 on failure (see ErrorDescription). The
        /// first organization in an empty table gets ID 0 (the system organization), later ones the
        /// next free ID. A non-empty passphrase becomes the organization's key.
        /// </summary>
        public int InstAdd(string name, string passphrase, string passphraseConfirm, string description,
            string techName = "", string techPhone = "", string techEmail = "", string baseUrl = "")
        {
            m_engine.ClearError();
            if (string.IsNullOrEmpty(name))
            {
                m_engine.SetError(2000, "An organization needs a name");
                return -1;
            }
            if ((passphrase ?? string.Empty) != (passphraseConfirm ?? string.Empty))
            {
                m_engine.SetError(2001, "The passphrases do not match");
                return -1;
            }
            var wrap = m_globs.objWrap;
            string count = wrap.GetValue("SELECT COUNT(*) FROM institutions", "");
            if (count == SILDBWrap.ERROR_VALUE)
            {
                m_engine.SetError(2002, "Unable to read institutions: " + wrap.LastError);
                return -1;
            }
            int newId = 0;
            if (count != "0")
                newId = int.Parse(wrap.GetValue("SELECT MAX(ID) FROM institutions", ""), CultureInfo.InvariantCulture) + 1;

            var values = new SILDictionary<string, string>(string.Empty);
            values.Add("ID", newId.ToString(CultureInfo.InvariantCulture));
            values.Add("Name", name);
            values.Add("TechName", techName ?? string.Empty);
            values.Add("TechPhone", techPhone ?? string.Empty);
            values.Add("TechEmail", techEmail ?? string.Empty);
            values.Add("BaseURL", baseUrl ?? string.Empty);
            values.Add("NoteSig", string.Empty);
            values.Add("SchemeID", SILOrganization.GetDefaultScheme().Id.ToString(CultureInfo.InvariantCulture));
            string table = "institutions";
            SILDictionary<string, string> none = null;
            if (wrap.DoInsertQuery(ref table, ref values, ref none) != (int)SILConst.EXIT_SUCCESS)
            {
                m_engine.SetError(2003, "Unable to add organization " + name + ": " + wrap.LastError);
                return -1;
            }

            // Every organization's folders hang below its root folder.
            var actAs = m_globs.objUser;
            int prevInst = actAs.InstID;
            actAs.ActAsAutomation(newId);
            string rootId = m_engine.folderEngine.FolderAddRoot();
            actAs.ActAsAutomation(prevInst);
            if (rootId == "0")
            {
                wrap.DoUpdateQuery("DELETE FROM institutions WHERE ID=@id", new Dictionary<string, object> { { "@id", newId } });
                return -1;
            }

            if (!string.IsNullOrEmpty(passphrase))
            {
                int rc = m_globs.objCrypt.SetInstitutionKey(newId.ToString(CultureInfo.InvariantCulture), passphrase);
                if (rc != 0)
                {
                    wrap.DoUpdateQuery("DELETE FROM institutions WHERE ID=@id", new Dictionary<string, object> { { "@id", newId } });
                    wrap.DoUpdateQuery("DELETE FROM folders WHERE InstID=@id", new Dictionary<string, object> { { "@id", newId } });
                    m_engine.SetError(2004, "Unable to set the key of organization " + name + ": " + m_globs.objCrypt.LastError);
                    return -1;
                }
            }
            m_globs.objDebug.Log(LogLev.MoreDebug, "SILOrgEngine.InstAdd: added organization " + newId + " '" + name + "' (" + description + ")");
            return newId;
        }

        /// <summary>Whether full names must be unique within the organization: "1" yes, "0" no.</summary>
        public bool InstChangeRequireUniqueFullNames(int instId, string requireUnique)
        {
            m_engine.ClearError();
            if (!m_globs.objWrap.DoUpdateQuery("UPDATE institutions SET RequireUniqueFullNames=@r WHERE ID=@id",
                new Dictionary<string, object> { { "@r", SILUtility.StrToBool(requireUnique) ? 1 : 0 }, { "@id", instId } }))
            {
                m_engine.SetError(2005, "Unable to change the unique full names setting of organization " + instId + ": " + m_globs.objWrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>Sets the rights (folder relationship bits) users get on their own home folders.</summary>
        public void InstChangeHomeFolderRelationship(ref string instId, ref string relationship, int reserved)
        {
            m_engine.ClearError();
            if (!m_globs.objWrap.DoUpdateQuery("UPDATE institutions SET HomeFolderRelationship=@r WHERE ID=@id",
                new Dictionary<string, object> { { "@r", relationship }, { "@id", instId } }))
                m_engine.SetError(2006, "Unable to change the home folder rights of organization " + instId + ": " + m_globs.objWrap.LastError);
        }

        /// <summary>
        /// Sets the organization's sign-on method (institutions.AuthMethod); enabled "0" keeps the
        /// organization's own user database.
        /// </summary>
        public bool InstChangeAuthMethod(int instId, string authMethod, string enabled)
        {
            m_engine.ClearError();
            string method = SILUtility.StrToBool(enabled) ? authMethod : "0";
            if (!m_globs.objWrap.DoUpdateQuery("UPDATE institutions SET AuthMethod=@m WHERE ID=@id",
                new Dictionary<string, object> { { "@m", method }, { "@id", instId } }))
            {
                m_engine.SetError(2007, "Unable to change the sign-on method of organization " + instId + ": " + m_globs.objWrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Adds an external authentication source to the organization and returns its ID in
        /// <paramref name="authId"/>. Source type "0" is LDAP, "1" Active Directory; method
        /// "ldap_lookupauth" looks the user up before binding; position "top" puts the source first.
        /// </summary>
        public bool InstAddAuthSource(string name, string method, string sourceType, string reserved, string position, string instId, ref string authId)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            string max = wrap.GetValue("SELECT MAX(ID) FROM authsources", "");
            string maxPriority = wrap.GetValue("SELECT MAX(Priority) FROM authsources WHERE InstID=" + wrap.QuoteForSQL(instId), "");
            if (max == SILDBWrap.ERROR_VALUE || maxPriority == SILDBWrap.ERROR_VALUE)
            {
                m_engine.SetError(2008, "Unable to read the authentication sources: " + wrap.LastError);
                return false;
            }
            int id = (max.Length == 0 ? 0 : int.Parse(max, CultureInfo.InvariantCulture)) + 1;
            int priority = 1;
            if (position == "top")
                wrap.DoUpdateQuery("UPDATE authsources SET Priority=Priority+1 WHERE InstID=@i", new Dictionary<string, object> { { "@i", instId } });
            else if (maxPriority.Length > 0)
                priority = int.Parse(maxPriority, CultureInfo.InvariantCulture) + 1;
            if (!wrap.DoUpdateQuery("INSERT INTO authsources (ID, InstID, Name, SourceType, Priority, Enabled, LDAPAuthType, LDAPServerType) VALUES (@id, @i, @n, 0, @p, 0, @a, @t)",
                new Dictionary<string, object> { { "@id", id }, { "@i", instId }, { "@n", name ?? string.Empty }, { "@p", priority },
                    { "@a", method == "ldap_lookupauth" ? 1 : 0 }, { "@t", SILUtility.StrToBool(sourceType) ? 1 : 0 } }))
            {
                m_engine.SetError(2009, "Unable to add authentication source " + name + ": " + wrap.LastError);
                return false;
            }
            authId = id.ToString(CultureInfo.InvariantCulture);
            return true;
        }

        /// <summary>Renames an authentication source and enables ("1") or disables it.</summary>
        public bool AuthSourceChangeGenericSettings(string authId, string name, string enabled)
        {
            return ChangeAuthSource(authId, new Dictionary<string, object> { { "Name", name ?? string.Empty }, { "Enabled", SILUtility.StrToBool(enabled) ? 1 : 0 } });
        }

        /// <summary>The servers of an LDAP source: path, login template, admin login and password of the primary and the backup server.</summary>
        public bool AuthSourceChangeLDAPSettings(string authId, string lookupAuth, string primaryPath, string primaryLoginTemplate,
            string primaryAdminLogin, string primaryAdminPassword, string backupPath, string backupLoginTemplate,
            string backupAdminLogin, string backupAdminPassword, string enabled)
        {
            return ChangeAuthSource(authId, new Dictionary<string, object>
            {
                { "LDAPAuthType", SILUtility.StrToBool(lookupAuth) ? 1 : 0 },
                { "LDAPPath", primaryPath ?? string.Empty }, { "PrimaryLoginTemplate", primaryLoginTemplate ?? string.Empty },
                { "PrimaryAdminLogin", primaryAdminLogin ?? string.Empty }, { "PrimaryAdminPassword", primaryAdminPassword ?? string.Empty },
                { "LDAPBackupPath", backupPath ?? string.Empty }, { "BackupLoginTemplate", backupLoginTemplate ?? string.Empty },
                { "BackupAdminLogin", backupAdminLogin ?? string.Empty }, { "BackupAdminPassword", backupAdminPassword ?? string.Empty },
                { "Enabled", SILUtility.StrToBool(enabled) ? 1 : 0 },
            });
        }

        /// <summary>
        /// How users of an LDAP source are found and created: the search filter, the login, full
        /// name and email attributes, the home folder template, the user to clone and the
        /// organization default sign-on method for new users.
        /// </summary>
        public bool AuthSourceChangeLDAPUserSettings(string authId, string autoCreate, string autoSync, string expireUnauthorized,
            string ignoreBlankEmail, string userSearch, string loginField, string fullNameField, string emailField,
            string homeFolder, string notesField, string userClone, string userCloneRealName, string clientCertField,
            string defaultUserAuthMethod, string groupMembershipField, string groupObjClass, string groupMaskRule,
            string groupCheckMaskRule, string homeNameConv)
        {
            int I(string v) => int.TryParse(v, NumberStyles.Integer, CultureInfo.InvariantCulture, out int n) ? n : 0;
            return ChangeAuthSource(authId, new Dictionary<string, object>
            {
                { "AutoCreateUserScheduler", I(autoCreate) }, { "AutoSyncUserScheduler", I(autoSync) },
                { "ExpireUnauthorizedUsers", I(expireUnauthorized) }, { "IgnoreBlankEmail", I(ignoreBlankEmail) },
                { "LDAPUserObjClass", userSearch ?? string.Empty }, { "LDAPUsernameField", loginField ?? string.Empty },
                { "UserFullname", fullNameField ?? string.Empty }, { "UserEmail", emailField ?? string.Empty },
                { "UserHomeFolder", homeFolder ?? string.Empty }, { "UserNotes", notesField ?? string.Empty },
                { "UserClone", userClone ?? string.Empty }, { "UserCloneRealName", userCloneRealName ?? string.Empty },
                { "LDAPClientCertField", clientCertField ?? string.Empty }, { "DefaultUserAuthMethod", I(defaultUserAuthMethod) },
                { "LDAPGroupMembershipField", groupMembershipField ?? string.Empty }, { "LDAPGroupObjClass", groupObjClass ?? string.Empty },
                { "LDAPGroupMaskRule", I(groupMaskRule) }, { "LDAPGroupCheckMaskRule", I(groupCheckMaskRule) }, { "HomeNameConv", I(homeNameConv) },
            });
        }

        private bool ChangeAuthSource(string authId, Dictionary<string, object> columns)
        {
            m_engine.ClearError();
            var parameters = new Dictionary<string, object> { { "@id", authId } };
            var sets = new List<string>();
            foreach (var c in columns)
            {
                sets.Add(c.Key + "=@" + c.Key);
                parameters.Add("@" + c.Key, c.Value);
            }
            if (!m_globs.objWrap.Exists("SELECT 1 FROM authsources WHERE ID=" + m_globs.objWrap.QuoteForSQL(authId))
                || !m_globs.objWrap.DoUpdateQuery("UPDATE authsources SET " + string.Join(",", sets) + " WHERE ID=@id", parameters))
            {
                m_engine.SetError(2010, "Unable to change authentication source " + authId + ": " + m_globs.objWrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Adds an expiration policy to the organization and returns its ID (0 on failure). The
        /// options are comma-separated flags ("256,64") that are added up.
        /// </summary>
        public int ExpirationPolicyAdd(string name, string description, string options, DateTime expireDate, int expireWarnTime,
            int activityExpireTime, int creationExpireTime, int signonExpireNumber, int instId, bool audit)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            int opts = 0;
            foreach (string o in (options ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                opts |= int.Parse(o.Trim(), CultureInfo.InvariantCulture);
            string max = wrap.GetValue("SELECT MAX(ID) FROM expirationpolicies", "");
            if (max == SILDBWrap.ERROR_VALUE)
            {
                m_engine.SetError(2011, "Unable to read the expiration policies: " + wrap.LastError);
                return 0;
            }
            int id = (max.Length == 0 ? 0 : int.Parse(max, CultureInfo.InvariantCulture)) + 1;
            if (!wrap.DoUpdateQuery("INSERT INTO expirationpolicies (ID, InstID, Name, Description, Opts, ExpireDate, ExpireWarnTime, ActivityExpireTime, CreationExpireTime, SignonExpireNumber) " +
                                    "VALUES (@id, @i, @n, @d, @o, @e, @w, @a, @c, @s)",
                new Dictionary<string, object> { { "@id", id }, { "@i", instId }, { "@n", name ?? string.Empty }, { "@d", description ?? string.Empty },
                    { "@o", opts }, { "@e", expireDate }, { "@w", expireWarnTime }, { "@a", activityExpireTime }, { "@c", creationExpireTime }, { "@s", signonExpireNumber } }))
            {
                m_engine.SetError(2012, "Unable to add expiration policy " + name + ": " + wrap.LastError);
                return 0;
            }
            return id;
        }

        /// <summary>Sets the organization's failed-signon lockout: attempts allowed, within minutes, locked for minutes (0 = until unlocked).</summary>
        public bool InstChangeUserLockoutSettings(int instId, int maxAttempts, int withinMinutes, int expireMinutes)
        {
            m_engine.ClearError();
            bool ok = m_globs.objWrap.DoUpdateQuery(
                "UPDATE institutions SET UserLockoutAttempts=@a,UserLockoutTime=@t,UserLockoutExpireTime=@e WHERE ID=@id",
                new Dictionary<string, object> { { "@a", maxAttempts }, { "@t", withinMinutes }, { "@e", expireMinutes }, { "@id", instId } });
            if (!ok)
                m_engine.SetError(2010, "Unable to change lockout settings: " + m_globs.objWrap.LastError);
            return ok;
        }

        /// <summary>
        /// Adds the default reports of an organization. No default report set is defined in this
        /// build, so none is added (a warning is logged).
        /// </summary>
        public void InstAddDefaultReports(string instId)
        {
            m_globs.objDebug.Log(LogLev.Warning, "SILOrgEngine.InstAddDefaultReports: no default report set is defined; none added to organization " + instId);
        }

        /// <summary>
        /// Adds the default classification types of an organization. None are defined in this build,
        /// so none is added (a warning is logged).
        /// </summary>
        public void InstAddDefaultClassificationTypes(int instId)
        {
            m_globs.objDebug.Log(LogLev.Warning, "SILOrgEngine.InstAddDefaultClassificationTypes: no default classification types are defined; none added to organization " + instId);
        }

        /// <summary>The IDs of every organization (column ID), in order.</summary>
        public ADORecordset InstListIDs()
        {
            ADORecordset rs = null;
            m_globs.objWrap.DoReadQuery("SELECT ID FROM institutions ORDER BY ID", ref rs);
            return rs;
        }

        /// <summary>One column of an organization's row ("" when there is none; "*ERROR*" when it cannot be read).</summary>
        public string InstGetField(object instId, string field)
        {
            string id = Convert.ToInt32(instId, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);
            return m_globs.objWrap.GetValue("SELECT " + m_globs.objWrap.EscapeName(field) + " FROM institutions WHERE ID=" + id, field);
        }
    }

    /// <summary>User operations.</summary>
    public partial class SILUserEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILUserEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        /// <summary>
        /// Whether a user is expired under an expiration policy, and by which rule (expireType: 8 the
        /// explicit date, 0 the time since creation, 1 the time since the last activity, 7 the sign-on
        /// count). The policy's option bits as the programs read them: 1 expire by creation time, 2 by
        /// inactivity (with 1024 a received package counts as activity), 128 by sign-on count, 256 on
        /// the explicit date.
        /// </summary>
        public bool UserIsExpired(DateTime createStamp, DateTime lastLoginStamp, DateTime lastPkgReceivedStamp, int usedUses,
            long expireOpts, DateTime expireDate, int creationExpireTime, int activityExpireTime, int signonExpireNumber, ref int expireType)
        {
            DateTime now = DateTime.Now;
            if ((expireOpts & 256) != 0 && now.Date >= expireDate.Date)
            {
                expireType = 8;
                return true;
            }
            if ((expireOpts & 1) != 0 && createStamp.AddDays(creationExpireTime) <= now)
            {
                expireType = 0;
                return true;
            }
            if ((expireOpts & 2) != 0)
            {
                DateTime lastActivity = (expireOpts & 1024) != 0 && lastPkgReceivedStamp > lastLoginStamp ? lastPkgReceivedStamp : lastLoginStamp;
                if (lastActivity.AddDays(activityExpireTime) <= now)
                {
                    expireType = 1;
                    return true;
                }
            }
            if ((expireOpts & 128) != 0 && signonExpireNumber > 0 && usedUses >= signonExpireNumber)
            {
                expireType = 7;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Adds a user. The new user's ID (username) is returned in <paramref name="myUsername"/>; the
        /// password is stored as the organization-keyed password hash. Returns false on failure (see
        /// ErrorDescription).
        /// </summary>
        public bool UserAdd(string myLoginName, ref string myUsername, string pass1, string pass2,
            string mustChangePassword, object myInstId,
            string realName, string email, string receivesNotification,
            int permission, string notes, string langCode, string homeFolderPath,
            ref string groupList, ref string cloneParentUsername,
            ref string userAuthMethod, ref bool skipGroupCheck, ref string sendPasswordByEmail,
            ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists,
            ref string existingHomeFolderPath, ref string suggestedHomeFolderPath, string sendAsUser = "", bool notifyAdmins = false)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            int instId = 0;
            int.TryParse(SILDBWrap.MakeNonNull(myInstId, "0"), out instId);
            if (string.IsNullOrEmpty(myLoginName))
            {
                m_engine.SetError(1000, "A user needs a login name");
                return false;
            }
            if ((pass1 ?? string.Empty) != (pass2 ?? string.Empty))
            {
                m_engine.SetError(1001, "The passwords do not match");
                return false;
            }
            if (wrap.Exists("SELECT 1 FROM users WHERE InstID=" + instId + " AND LoginName=" + wrap.QuoteForSQL(myLoginName) + " AND Deleted=0"))
            {
                m_engine.SetError(1002, "A user with login name " + myLoginName + " already exists");
                return false;
            }

            string passwordHash;
            try
            {
                passwordHash = ApplicationHashing.ComputePasswordHash(pass1 ?? string.Empty, instId);
            }
            catch (Exception ex)
            {
                m_engine.SetError(1003, "Unable to hash the password of " + myLoginName + ": " + ex.Message);
                return false;
            }

            string username = MakeNewUsername();
            var values = new SILDictionary<string, string>(string.Empty);
            values.Add("Username", username);
            values.Add("LoginName", myLoginName);
            values.Add("InstID", instId.ToString(CultureInfo.InvariantCulture));
            values.Add("RealName", realName ?? string.Empty);
            values.Add("Email", email ?? string.Empty);
            values.Add("Password", passwordHash);
            values.Add("PassHistory", string.Empty);
            values.Add("Permission", permission.ToString(CultureInfo.InvariantCulture));
            values.Add("Status", "active");
            values.Add("Deleted", "0");
            values.Add("Notes", notes ?? string.Empty);
            values.Add("LangUser", langCode ?? string.Empty);
            values.Add("ReceivesNotification", string.IsNullOrEmpty(receivesNotification) ? "0" : receivesNotification);
            values.Add("MustChangePassword", SILUtility.BoolToStr(SILUtility.StrToBool(mustChangePassword)));
            values.Add("CreateStamp", wrap.NiceNow(true));
            values.Add("PasswordChangeStamp", wrap.NiceNow(true));
            values.Add("CreateUsername", m_globs.objUser.Username);
            string table = "users";
            SILDictionary<string, string> none = null;
            if (wrap.DoInsertQuery(ref table, ref values, ref none) != (int)SILConst.EXIT_SUCCESS)
            {
                m_engine.SetError(1004, "Unable to add user " + myLoginName + ": " + wrap.LastError);
                return false;
            }
            // The groups the new user is a member of (comma-separated group IDs).
            foreach (string groupId in (groupList ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                if (!wrap.DoUpdateQuery("INSERT INTO groupuser (InstID, GroupID, Username, Relationship) VALUES (@i, @g, @u, 0)",
                        new Dictionary<string, object> { { "@i", instId }, { "@g", groupId.Trim() }, { "@u", username } }))
                    m_engine.SetError(1008, "Unable to add user " + myLoginName + " to group " + groupId + ": " + wrap.LastError);
            // The user's home folder (043 "/Home/[USERNAME]", 058/061 "/Home/<login>", 068 the organization's
            // default): added with its missing parents in the current organization, owned by the user, with
            // the organization's HomeFolderRelationship rights (as 061 sets them before adding users; unset: full rights).
            if (!string.IsNullOrEmpty(homeFolderPath) && instId == m_globs.objUser.InstID)
            {
                List<string> ids = null, paths = null;
                long.TryParse(m_globs.objUser.Inst["HomeFolderRelationship"], out long rights);
                int home = m_engine.folderEngine.FolderAddByPath(UserGetHomeFolderPathTemplate(myLoginName, username, realName, homeFolderPath), false, 0, ref ids, ref paths, false, false);
                if (home == 0 || !wrap.DoUpdateQuery("UPDATE folders SET Owner=@u WHERE ID=@f; UPDATE users SET HomeFolder=@f WHERE Username=@u; " +
                        "INSERT INTO folderuser (InstID, FolderID, Username, GroupID, Relationship, Permission) VALUES (@i, @f, @u, 0, @r, 0)",
                        new Dictionary<string, object> { { "@u", username }, { "@f", home }, { "@i", instId }, { "@r", rights > 0 ? rights : SILFolderEngine.FullRights } }))
                    m_engine.SetError(1009, "Unable to add the home folder " + homeFolderPath + " of user " + myLoginName + ": " + (home == 0 ? m_engine.ErrorDescription : wrap.LastError));
                else
                    m_engine.folderEngine.RebuildFolderPerms(home);
            }
            myUsername = username;
            return true;
        }

        /// <summary>Gives the user an expiration policy (its ID).</summary>
        public bool UserChangeExpiration(string username, string policyId)
        {
            return ChangeUser(username, "ExpirationPolicy", policyId);
        }

        /// <summary>
        /// Adds a sign-on credential of the user: a certinfo row of CertType 1 (the user's) whose
        /// DataType is the given type (1 certificate thumbprint, 2 certificate CN, 4 SSH key fingerprint).
        /// </summary>
        public bool UserCertAdd(ref string username, ref string certType, ref string certData, bool audit)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            SILDictionary<string, string> user = wrap.DoReadQueryRow("SELECT InstID,LoginName FROM users WHERE Username=" + wrap.QuoteForSQL(username));
            if (user == null)
            {
                m_engine.SetError(1005, "User " + username + " was not found");
                return false;
            }
            bool ssh = certType == "4";
            string id = string.Empty;
            m_globs.objUtility.MakeNewCertID(ref id);
            if (!wrap.DoUpdateQuery("INSERT INTO certinfo (ID, InstID, Username, CertType, CertData, DataType, LoginName, SSHFingerprint, RootCert, Timestamp) VALUES (@id, @i, @u, 1, @d, @t, @l, @f, 0, @now)",
                    new Dictionary<string, object> { { "@id", id }, { "@i", user["InstID"] }, { "@u", username }, { "@t", certType }, { "@d", certData ?? string.Empty },
                        { "@l", user["LoginName"] }, { "@f", ssh ? certData ?? string.Empty : string.Empty }, { "@now", DateTime.Now } })
                || (ssh && !ChangeUser(username, "SSHFingerprint", certData)))
            {
                m_engine.SetError(1006, "Unable to add a credential of user " + username + ": " + wrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>Sets the folder the user starts in.</summary>
        public bool UserChangeDefaultFolder(ref string username, ref string folderId, ref bool setName, ref bool setSubFolders)
        {
            return ChangeUser(username, "DefaultFolderID", folderId);
        }

        /// <summary>"1" restricts the user to the default folder and the folders below it, "0" lifts that.</summary>
        public bool UserChangeDefaultFolderSettings(string username, string restrict)
        {
            return ChangeUser(username, "DefaultFolderSettings", SILUtility.StrToBool(restrict) ? "1" : "0");
        }

        /// <summary>Puts the user under password aging or exempts them from it (a user signing on through an external source is exempt).</summary>
        public bool UserChangePasswordAging(string username, bool aging, bool audit)
        {
            return ChangeUser(username, "ExemptFromPasswordAging", aging ? "0" : "1");
        }

        /// <summary>Sets how the user signs on: the authentication method and the external source (authsources ID) it uses.</summary>
        public bool UserChangeDefaultAuthMethod(string username, string authMethod, string authSourceId, bool audit)
        {
            return ChangeUser(username, "AuthMethod", authMethod) && ChangeUser(username, "AuthSourceID", authSourceId);
        }

        /// <summary>Removes one of the user's sign-on credentials (certinfo row).</summary>
        public bool UserCertDelete(string username, object certId, bool audit)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            if (!wrap.DoUpdateQuery("DELETE FROM certinfo WHERE ID=@id AND Username=@u",
                    new Dictionary<string, object> { { "@id", Convert.ToString(certId, CultureInfo.InvariantCulture) }, { "@u", username } }))
            {
                m_engine.SetError(1006, "Unable to remove credential " + certId + " of user " + username + ": " + wrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>
        /// The home folder path of a new user: the given template, else the organization's default
        /// (DefaultHomeFolderPath, else /Home/[FULLNAME]), with the user macros filled in ([USERID],
        /// [USERNAME] / [LOGINNAME], [FULLNAME] / [REALNAME]).
        /// </summary>
        public string UserGetHomeFolderPathTemplate(string loginName, string username, string realName, string template)
        {
            string path = template;
            if (string.IsNullOrEmpty(path))
                path = m_globs.objUser.Inst["DefaultHomeFolderPath"];
            if (string.IsNullOrEmpty(path))
                path = "/Home/[FULLNAME]";
            path = SILUtility.ProcessSingleMacro(path, "USERID", username);
            path = SILUtility.ProcessSingleMacro(path, "USERNAME", loginName);
            path = SILUtility.ProcessSingleMacro(path, "LOGINNAME", loginName);
            path = SILUtility.ProcessSingleMacro(path, "FULLNAME", realName);
            return SILUtility.ProcessSingleMacro(path, "REALNAME", realName);
        }

        private bool ChangeUser(string username, string column, string value)
        {
            m_engine.ClearError();
            var wrap = m_globs.objWrap;
            if (!wrap.Exists("SELECT 1 FROM users WHERE Username=" + wrap.QuoteForSQL(username))
                || !wrap.DoUpdateQuery("UPDATE users SET " + column + "=@v WHERE Username=@u", new Dictionary<string, object> { { "@v", value ?? string.Empty }, { "@u", username } }))
            {
                m_engine.SetError(1007, "Unable to change " + column + " of user " + username + ": " + wrap.LastError);
                return false;
            }
            return true;
        }

        /// <summary>A new random user ID (lower-case letters and digits) not yet in the users table.</summary>
        private string MakeNewUsername()
        {
            const string chars = "abcdefghijklmnopqrstuvwxyz0123456789";
            while (true)
            {
                var sb = new char[16];
                for (int i = 0; i < sb.Length; i++)
                    sb[i] = chars[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(chars.Length)];
                string name = new string(sb);
                if (!m_globs.objWrap.Exists("SELECT 1 FROM users WHERE Username=" + m_globs.objWrap.QuoteForSQL(name)))
                    return name;
            }
        }
    }

    /// <summary>Folder operations.</summary>
    public partial class SILFolderEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILFolderEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        /// <summary>Path prefixes of root folders by folder type.</summary>
        private static readonly Dictionary<int, string> RootPrefixes = new Dictionary<int, string>
        {
            { 4, "Distribution" }, { 7, "Home" }, { 10, "Log" }, { 19, "WebPosts" }, { 22, "Messages" }, { 25, "Mailboxes" },
        };

        /// <summary>A new random folder ID (9 digits) not yet in the folders table.</summary>
        public string FolderNewID()
        {
            while (true)
            {
                long id = 100000000 + ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(900000000);
                string s = id.ToString(CultureInfo.InvariantCulture);
                if (!m_globs.objWrap.Exists("SELECT 1 FROM folders WHERE ID=" + s))
                    return s;
            }
        }

        /// <summary>
        /// The stored path of a folder: a root folder's path is its type's prefix and its name
        /// ("Home/x"); a subfolder's is its parent's path and its name.
        /// </summary>
        public string FolderMakeSimplePath(string name, object folderType, string parentId)
        {
            if (string.IsNullOrEmpty(parentId) || parentId == "0")
            {
                int.TryParse(SILDBWrap.MakeNonNull(folderType, "0"), out int type);
                return RootPrefixes.TryGetValue(type, out string prefix) ? prefix + "/" + name : name;
            }
            string parentPath = m_globs.objWrap.GetValue("SELECT FolderPath FROM folders WHERE ID=" + m_globs.objWrap.QuoteForSQL(parentId), "FolderPath");
            return parentPath + "/" + name;
        }

        /// <summary>Creates the folder's directory in the file store (FilesBaseDir\org\folder).</summary>
        public bool FolderFSCreateFolder(int instId, int folderId)
        {
            try
            {
                Directory.CreateDirectory(FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, instId.ToString(CultureInfo.InvariantCulture), folderId.ToString(CultureInfo.InvariantCulture)));
                return true;
            }
            catch (Exception ex)
            {
                m_engine.SetError(4001, "Unable to create folder directory: " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Adds the root folder of the current user's organization (folder type FTYPE_ORGROOT) and
        /// returns its ID; an existing root is returned as it is. "0" on failure.
        /// </summary>
        public string FolderAddRoot()
        {
            var wrap = m_globs.objWrap;
            int instId = m_globs.objUser.InstID;
            string existing = wrap.GetValue("SELECT ID FROM folders WHERE InstID=" + instId + " AND FolderType=" + FolderTypes.FTYPE_ORGROOT + " AND ParentID=0", "");
            if (existing == SILDBWrap.ERROR_VALUE)
            {
                m_engine.SetError(4002, "Unable to read folders: " + wrap.LastError);
                return "0";
            }
            if (existing.Length > 0)
                return existing;
            string id = FolderNewID();
            var values = new SILDictionary<string, string>(string.Empty);
            values.Add("ID", id);
            values.Add("InstID", instId.ToString(CultureInfo.InvariantCulture));
            values.Add("ParentID", "0");
            values.Add("Name", "/");
            values.Add("FolderPath", "/");
            values.Add("FolderType", FolderTypes.FTYPE_ORGROOT.ToString(CultureInfo.InvariantCulture));
            values.Add("SystemType", "1");
            values.Add("CreateStamp", wrap.NiceNow(true));
            string table = "folders";
            SILDictionary<string, string> none = null;
            if (wrap.DoInsertQuery(ref table, ref values, ref none) != (int)SILConst.EXIT_SUCCESS)
            {
                m_engine.SetError(4003, "Unable to add the root folder: " + wrap.LastError);
                return "0";
            }
            return id;
        }
    }
}
