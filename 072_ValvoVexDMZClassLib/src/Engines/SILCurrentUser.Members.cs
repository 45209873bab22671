using System;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// What the machine interface asks of the current user: who it is, the organization's settings
    /// its transactions read, finding the user's organization by login name, the remote access
    /// rules for the caller's address, and the send-as user of a package.
    /// </summary>
    public partial class SILCurrentUser
    {
        /// <summary>Error of a sign-on refused for the caller's address.</summary>
        public const int ERR_HOST_NOT_ALLOWED = 2977;

        public bool SysAdmin => Permission >= PERMISSION_SYSADMIN;

        /// <summary>True when the name is the current user's ID or login name.</summary>
        public bool IsCurrentUser(string user)
        {
            return !string.IsNullOrEmpty(user) && !string.IsNullOrEmpty(Username)
                && (string.Equals(user, Username, StringComparison.OrdinalIgnoreCase) || string.Equals(user, LoginName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>The organization's settings (institutions columns of the same names).</summary>
        public int InstTempUserOpts => ToInt(Inst["TempUserOpts"]);
        public string InstLangOrgDefault => Inst["LangOrgDefault"];
        public string InstDefaultHomeFolderPath => Inst["DefaultHomeFolderPath"];
        public int InstDefaultOrgMaxDownloads => ToInt(Inst["DefaultOrgMaxDownloads"]);
        public int InstEnforceMaxAttchDownloads => ToInt(Inst["EnforceMaxAttchDownloads"]);
        public int InstDefaultUserCustomMsgExpiration => ToInt(Inst["DefaultUserCustomMsgExpiration"]);
        public int InstMessagesCleanType => ToInt(Inst["MessagesCleanType"]);

        /// <summary>
        /// Whether the file transfer servers need the user's SSH key or client certificate (1) and
        /// a password as well (1): the organization's defaults.
        /// </summary>
        public int SSHCertRequired => ToInt(Inst["DefaultSSHCertRequired"]);
        public int SSHCertPlusPW => Inst["DefaultSSHCertPlusPW"] == string.Empty ? 1 : ToInt(Inst["DefaultSSHCertPlusPW"]);
        public int FTPCertRequired => ToInt(Inst["DefaultFTPCertRequired"]);
        public int FTPCertPlusPW => Inst["DefaultFTPCertPlusPW"] == string.Empty ? 1 : ToInt(Inst["DefaultFTPCertPlusPW"]);

        /// <summary>
        /// Finds the organization of a login name and acts as that user (no session): in the given
        /// organization when one is named, else in the one organization that has the login. An
        /// unknown login leaves no current user (Username "") in the named organization; the
        /// answer is then that organization, or 0 when none was named.
        /// </summary>
        public int DiscoverInstID(string loginName, string instId, string tempUserGuid, bool reserved)
        {
            int.TryParse(instId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int inst);
            DataTable t = inst > 0
                ? Query("SELECT Username, InstID FROM users WHERE LoginName=@l AND InstID=@i AND Deleted=0", Parms("@l", loginName ?? string.Empty, "@i", inst))
                : Query("SELECT Username, InstID FROM users WHERE LoginName=@l AND Deleted=0 AND InstID>0", Parms("@l", loginName ?? string.Empty));
            if (t != null && t.Rows.Count == 1 && ActAsUser(SILDBWrap.MakeNonNull(t.Rows[0]["Username"])))
                return InstID;
            Username = string.Empty;
            Permission = 0;
            LoadInst(inst);
            return inst;
        }

        /// <summary>
        /// Whether the caller's address may sign on as this login (the current user after
        /// DiscoverInstID): the organization's remote access rules of administrators or end users,
        /// and, for a user with its own host list, that list. Refused: ErrorCode 2977.
        /// </summary>
        public bool AllowedAtHost(string loginName)
        {
            var permit = Permission >= (int)UserPermissionType.Admin ? RemoteAccessRulePermits.Admin : RemoteAccessRulePermits.EndUser;
            bool allowed = HostRulesAllow(permit);
            if (allowed && Username.Length > 0)
            {
                DataTable own = Query("SELECT userhostpermits.Host FROM userhostpermits INNER JOIN users ON users.Username=userhostpermits.Username " +
                    "WHERE userhostpermits.Username=@u AND users.UseCustomHostPermits=1", Parms("@u", Username));
                if (own != null && own.Rows.Count > 0)
                    allowed = own.Rows.Cast<DataRow>().Any(r => HostMatches(SILDBWrap.MakeNonNull(r["Host"])));
            }
            if (!allowed)
            {
                ErrorCode = ERR_HOST_NOT_ALLOWED;
                ErrorDescription = "Sign-on of " + loginName + " is not allowed from " + IPAddress;
            }
            return allowed;
        }

        /// <summary>
        /// Whether the user the check found may come in through a file transfer interface (usercheck
        /// of the FTP and SSH servers): 4 SSH and 3 FTP are open to every user of the organization;
        /// 2, FTP without TLS, only when the FTP server allows non-secure FTP (siLockFTPServer
        /// AllowNonSecure) and one of its non-secure entries ("ServerIP|ClientIPs;...", NonSecureIPs)
        /// includes the caller's address.
        /// </summary>
        public bool IsAllowedFromInterface(int interfaceCode)
        {
            if (Username.Length == 0)
                return false;
            if (interfaceCode != 2)
                return true;
            if (RegUtility.GetSILRegValueDef("siLockFTPServer", "AllowNonSecure", "0") != "1")
                return false;
            return RegUtility.GetSILRegValueDef("siLockFTPServer", "NonSecureIPs", string.Empty)
                .Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(entry => entry.Split('|'))
                .Any(fields => fields.Length > 1 && fields[1].Split(',').Any(mask => m_globs.objUtility.isIPincluded(IPAddress, mask)));
        }

        /// <summary>Whether a guest (package recipient) may sign on from the caller's address: the end users' rules. Refused: ErrorCode 2977.</summary>
        public bool IsGuestAllowedAtHost()
        {
            if (HostRulesAllow(RemoteAccessRulePermits.EndUser))
                return true;
            ErrorCode = ERR_HOST_NOT_ALLOWED;
            ErrorDescription = "Guest access is not allowed from " + IPAddress;
            return false;
        }

        /// <summary>
        /// The organization's rules of the permit type in priority order: the first whose host
        /// matches the caller's address decides (Allow or Deny); with rules and none matching the
        /// address is denied; with no rules it is allowed.
        /// </summary>
        private bool HostRulesAllow(RemoteAccessRulePermits permit)
        {
            DataTable rules = Query("SELECT Host, Rule FROM hostpermits WHERE InstID=@i AND PermitID=@p ORDER BY Priority", Parms("@i", InstID, "@p", (int)permit));
            if (rules == null || rules.Rows.Count == 0)
                return true;
            DataRow match = rules.Rows.Cast<DataRow>().FirstOrDefault(r => HostMatches(SILDBWrap.MakeNonNull(r["Host"])));
            return match != null && ToInt(SILDBWrap.MakeNonNull(match["Rule"])) == (int)RemoteAccessRuleRules.Allow;
        }

        private bool HostMatches(string host)
        {
            return m_globs.objUtility.isIPincluded(IPAddress, host)
                || (!System.Net.IPAddress.TryParse(host.Replace("*", "0"), out _) && m_globs.objUtility.isHostnameIncluded(m_globs.objSNIUtil.ReverseIPLookup(IPAddress), host));
        }

        /// <summary>Acts as a guest (a package recipient known by its e-mail address) in the organization.</summary>
        public void ActAsGuestInInst(int instId, string email, bool reserved = false)
        {
            ID = GUEST_USERNAME;
            LoginName = email ?? string.Empty;
            Realname = email ?? string.Empty;
            Email = email ?? string.Empty;
            Permission = (int)UserPermissionType.Guest;
            m_userRow = null;
            LoadInst(instId);
            OrgID = instId;
        }

        /// <summary>
        /// Remembers in the session the user a package is sent as (its ID, e-mail address, whether
        /// it receives notifications, its own download limit and expiration of packages), when
        /// that is another user than the one remembered.
        /// </summary>
        public void SetSendAsUserInfoIfNec(string userId)
        {
            var session = m_globs.objSession;
            if (session == null || string.Equals(session.GetValue("SendAsUsername"), userId, StringComparison.OrdinalIgnoreCase))
                return;
            DataTable t = Query("SELECT Username, Email, ReceivesNotification, DefaultCustomDownloadLimit, DefaultCustomMsgExpiration FROM users WHERE Username=@u AND Deleted=0",
                Parms("@u", userId ?? string.Empty));
            if (t == null || t.Rows.Count == 0)
                return;
            session.SetValue("SendAsUsername", SILDBWrap.MakeNonNull(t.Rows[0]["Username"]));
            session.SetValue("SendAsUserEmail", SILDBWrap.MakeNonNull(t.Rows[0]["Email"]));
            session.SetValue("SendAsUserReceivesNotification", SILDBWrap.MakeNonNull(t.Rows[0]["ReceivesNotification"], "0"));
            session.SetValue("SendAsUserDefaultCustomDownloadLimit", SILDBWrap.MakeNonNull(t.Rows[0]["DefaultCustomDownloadLimit"], "0"));
            session.SetValue("SendAsUserDefaultCustomMsgExpiration", SILDBWrap.MakeNonNull(t.Rows[0]["DefaultCustomMsgExpiration"], "0"));
        }

        /// <summary>
        /// Signs on as the user an authenticator (password change code, SAML assertion) proves, in
        /// the organization: as SignonWithCredentials does after the password check; the session
        /// row is written when <paramref name="writeSession"/> is set. Failure: ErrorCode 2025.
        /// </summary>
        public bool SignonWithAuthenticator(Authentication.Federated.SAML.IAuthenticator authenticator, bool reserved, string orgId, string certInfo,
            int interfaceType, int accessType, bool reserved2, bool reserved3, bool reserved4, bool writeSession)
        {
            ResetCheck(string.Empty);
            int.TryParse(orgId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int inst);
            string userId = authenticator?.Username ?? string.Empty;
            DataTable t = userId.Length == 0 ? null
                : Query("SELECT LoginName, Status FROM users WHERE Username=@u AND InstID=@i AND Deleted=0", Parms("@u", userId, "@i", inst));
            if (t == null || t.Rows.Count == 0 || !string.Equals(SILDBWrap.MakeNonNull(t.Rows[0]["Status"], "active"), "active", StringComparison.OrdinalIgnoreCase))
            {
                ErrorCode = ERR_BAD_CREDENTIALS;
                ErrorDescription = m_globs.objI11N.GetMsg(20006);
                m_globs.objEngine.LogAuditLong(AuditLogActions.Security.Signon, inst, userId, "", "", "", "", "", "", IPAddress, ErrorCode,
                    message: "Signon failed: " + (userId.Length == 0 ? authenticator?.FailureReason : "no active user " + userId),
                    agentBrand: m_globs.AgentBrand, agentVersion: m_globs.AgentVersion);
                LogAccessFail(userId, inst, IPAddress);
                return false;
            }
            ActAs(userId, "", interfaceType, accessType);
            if (writeSession)
                InsertSession(interfaceType, SILDBWrap.MakeNonNull(t.Rows[0]["LoginName"]), string.Empty, null);
            return true;
        }
    }
}
