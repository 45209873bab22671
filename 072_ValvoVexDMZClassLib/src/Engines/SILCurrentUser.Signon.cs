using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Text;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Sign-on of the web interfaces: credentials against the users table, the session row in
    /// activesessions, the client address, and the user's reply to a sign-on.
    /// </summary>
    public partial class SILCurrentUser
    {
        public const string GUEST_USERNAME = "Guest";

        /// <summary>Error of a wrong login name or password.</summary>
        public const int ERR_BAD_CREDENTIALS = 2025;

        private DataRow m_userRow;

        /// <summary>The user and organization of the session row LookupActiveSession found.</summary>
        private Tuple<string, int> m_sessionInst;

        /// <summary>Most users a user list of the machine interface gives.</summary>
        public int UserListLength { get; set; } = 1000;

        private Dictionary<string, object> Parms(params object[] nameValues)
        {
            var p = new Dictionary<string, object>();
            for (int i = 0; i + 1 < nameValues.Length; i += 2)
                p[(string)nameValues[i]] = nameValues[i + 1] ?? string.Empty;
            return p;
        }

        private DataTable Query(string sql, Dictionary<string, object> parameters)
        {
            if (m_globs.objWrap.Connection == null)
                return null;
            DataSet ds = m_globs.objWrap.Connection.DoRead_DS(sql, parameters, out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0)
            {
                m_globs.objDebug.Log(LogLev.Error, "SILCurrentUser: " + reason);
                return null;
            }
            return ds.Tables[0];
        }

        private string SessionId => m_globs.objSession?.SessionId ?? string.Empty;

        /// <summary>
        /// Signs on with a login name and password in the organization: the user must exist there,
        /// not be deleted, be active, and the password must match its stored hash (a user that
        /// certtouser.aspx found by its client certificate, <paramref name="fromCertToUser"/>, needs none). On success the
        /// user is the current user and the session row is written; on failure ErrorCode is set
        /// (2025) and the failed attempt is recorded.
        /// </summary>
        public bool SignonWithCredentials(string loginName, string password, bool isHashed, string orgId, string certInfo,
            int interfaceType, int accessType, string challenge = "", bool fromCertToUser = false, bool noSession = false, string mfaCode = "")
        {
            ResetCheck(loginName);
            int.TryParse(orgId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int inst);
            DataTable t = Query("SELECT * FROM users WHERE LoginName=@l AND InstID=@i AND Deleted=0",
                Parms("@l", loginName ?? string.Empty, "@i", inst));
            DataRow r = t != null && t.Rows.Count == 1 ? t.Rows[0] : null;
            string stored = r == null ? null : SILDBWrap.MakeNonNull(r["Password"]);
            bool ok = r != null && (fromCertToUser || !string.IsNullOrEmpty(password)
                && (isHashed ? string.Equals(stored, password, StringComparison.Ordinal)
                    : ApplicationHashing.CheckPasswordHash(password, stored, inst) != ApplicationHashing.PasswordHashTestResult.Bad))
                && string.Equals(SILDBWrap.MakeNonNull(r["Status"], "active"), "active", StringComparison.OrdinalIgnoreCase);
            if (!ok)
            {
                ErrorCode = ERR_BAD_CREDENTIALS;
                ErrorDescription = m_globs.objI11N.GetMsg(20006);
                m_globs.objEngine.LogAuditLong(AuditLogActions.Security.Signon, inst, loginName, "", "", "", "", "", "", IPAddress, ErrorCode,
                    message: "Signon failed", agentBrand: m_globs.AgentBrand, agentVersion: m_globs.AgentVersion);
                LogAccessFail(loginName, inst, IPAddress);
                return false;
            }
            m_sessionInst = null;
            ActAs(SILDBWrap.MakeNonNull(r["Username"]), "", interfaceType, accessType);
            if (!noSession)
                InsertSession(interfaceType, loginName, string.Empty, null);
            return true;
        }

        /// <summary>
        /// Acts as the given user (its row, organization and permission); a system administrator whose
        /// session row (looked up by LookupActiveSession) names another organization acts as its
        /// administrator again (BecomeInstAdmin). False when it is no active user.
        /// </summary>
        public bool ActAs(string username, string orgId = "", int interfaceType = 0, int accessType = -1)
        {
            if (!ActAsUser(username))
            {
                ErrorCode = 2020;
                ErrorDescription = "No such user";
                return false;
            }
            if (Permission >= PERMISSION_SYSADMIN && m_sessionInst != null && m_sessionInst.Item2 != InstID
                && string.Equals(m_sessionInst.Item1, username, StringComparison.OrdinalIgnoreCase))
                BecomeInstAdmin(m_sessionInst.Item2, false);
            DataTable t = Query("SELECT * FROM users WHERE Username=@u", Parms("@u", username));
            m_userRow = t != null && t.Rows.Count > 0 ? t.Rows[0] : null;
            if (m_userRow != null)
            {
                SILUser u = FromRow(m_userRow);
                MustChangePassword = u.MustChangePassword;
                HomeFolderID = u.HomeFolderID;
            }
            return true;
        }

        /// <summary>Acts as nobody in the organization (after signing off).</summary>
        public void ActAsAnonymousInInst(int instId)
        {
            ActAsAnonymous(instId);
            m_userRow = null;
        }

        /// <summary>Loads the settings of the organization (as the current one).</summary>
        public void GetInstInfo(int instId, bool force)
        {
            LoadInst(instId);
        }

        public bool IsGuest => Username == GUEST_USERNAME;

        /// <summary>True when the user has to change the password before anything else (the users row's flag).</summary>
        public bool IsRequiredChangePassword()
        {
            return m_userRow != null && SILUtility.StrToBool(SILDBWrap.MakeNonNull(m_userRow["MustChangePassword"], "0"));
        }

        /// <summary>Smallest key size of a client's TLS connection the server accepts (registry MinCertKey, 0 = any).</summary>
        public int InstMinCertKey => RegUtility.GetSILRegIntValue("MinCertKey", 0);

        /// <summary>The caller's address: the connection's remote address.</summary>
        public void ComputeIpAddress()
        {
            string remote = m_globs.MyRequest?.ServerVariables["REMOTE_ADDR"];
            if (!string.IsNullOrEmpty(remote))
                IPAddress = remote;
        }

        public void SetIPAddress(string ipAddress)
        {
            if (!string.IsNullOrEmpty(ipAddress))
                IPAddress = ipAddress;
        }

        /// <summary>
        /// Takes the address a caller names for its own client only when the caller connects from
        /// this machine (a local front end); otherwise the connection's address stays.
        /// </summary>
        public void SetIPAddressIfTrusted(string ipAddress)
        {
            ComputeIpAddress();
            if (!string.IsNullOrEmpty(ipAddress) && IsIPLocal(IPAddress))
                IPAddress = ipAddress;
        }

        /// <summary>Writes the session row of the signed-on user (activesessions) and remembers the user in the session.</summary>
        public void InsertSession(int interfaceType, string loginName, string accessCode, object reserved)
        {
            if (SessionId == string.Empty)
                return;
            m_globs.objWrap.DoUpdateQuery("DELETE FROM activesessions WHERE SessionID=@s", Parms("@s", SessionId));
            m_globs.objWrap.DoUpdateQuery("INSERT INTO activesessions (SessionID, InstID, Username, LastTouch, Timeout, IPAddress, NodeID, Remove, LoginName) " +
                "VALUES (@s, @i, @u, @now, @t, @ip, @n, 0, @l)",
                Parms("@s", SessionId, "@i", InstID, "@u", Username, "@now", DateTime.Now, "@t", 20, "@ip", IPAddress,
                    "@n", m_globs.ResiliencyNode, "@l", string.IsNullOrEmpty(accessCode) ? loginName : accessCode));
            m_globs.objSession.SetValue("MyUsername", Username);
            m_globs.objSession.SetValue("MyInstID", InstID.ToString(CultureInfo.InvariantCulture));
            m_globs.objSession.SetValue("MyIPAddress", IPAddress);
            m_globs.objSession.SetValue("MyInterfaceCode", interfaceType.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// The user of the caller's live session row (matching the user the session names, when it
        /// names one), with its organization and, for a guest, its access code; without a row,
        /// Anonymous when the session names it (publiclinks.aspx), else empty.
        /// </summary>
        public string LookupActiveSession(string sessionUsername, string sessionId, ref string instId, ref string accessCode)
        {
            DataTable t = Query("SELECT Username, InstID, LoginName FROM activesessions WHERE SessionID=@s AND Remove=0",
                Parms("@s", sessionId ?? string.Empty));
            if (t == null || t.Rows.Count == 0)
                return sessionUsername == ANONYMOUS_USERNAME ? ANONYMOUS_USERNAME : string.Empty;
            string user = SILDBWrap.MakeNonNull(t.Rows[0]["Username"]);
            if (!string.IsNullOrEmpty(sessionUsername) && !string.Equals(sessionUsername, user, StringComparison.OrdinalIgnoreCase))
                return string.Empty;
            instId = SILDBWrap.MakeNonNull(t.Rows[0]["InstID"]);
            m_sessionInst = int.TryParse(instId, out int inst) ? Tuple.Create(user, inst) : null;
            if (user == GUEST_USERNAME)
                accessCode = SILDBWrap.MakeNonNull(t.Rows[0]["LoginName"]);
            return user;
        }

        /// <summary>The user of the caller's live session row, or empty.</summary>
        public string LookupActiveSession(string sessionUsername, string sessionId)
        {
            string instId = string.Empty, accessCode = string.Empty;
            return LookupActiveSession(sessionUsername, sessionId, ref instId, ref accessCode);
        }

        /// <summary>Marks the session row as used now.</summary>
        public void UpdateSession()
        {
            m_globs.objWrap.DoUpdateQuery("UPDATE activesessions SET LastTouch=@now WHERE SessionID=@s", Parms("@now", DateTime.Now, "@s", SessionId));
        }

        /// <summary>Ends the session: its row goes and the session forgets the user.</summary>
        public void RemoveSession()
        {
            m_globs.objWrap.DoUpdateQuery("DELETE FROM activesessions WHERE SessionID=@s", Parms("@s", SessionId));
            m_globs.objSession?.RemoveValue("MyUsername");
        }

        /// <summary>Records a successful sign-on (audit log, last sign-on time).</summary>
        public bool LogSignon(string username, string certInfo, bool isCert)
        {
            m_globs.objEngine.LogAuditLong(isCert ? AuditLogActions.Security.ClientCertSignon : (Enum)AuditLogActions.Security.Signon, InstID, username,
                "", "", "", "", "", "", IPAddress, 0, cert: certInfo, agentBrand: m_globs.AgentBrand, agentVersion: m_globs.AgentVersion);
            m_globs.objWrap.DoUpdateQuery("UPDATE users SET LastLoginStamp=@now WHERE Username=@u", Parms("@now", DateTime.Now, "@u", username));
            return true;
        }

        /// <summary>Records a sign-off in the audit log; the reply is "True".</summary>
        public string LogSignoff(string username, string ipAddress)
        {
            m_globs.objEngine.LogAuditLong(AuditLogActions.Security.Signoff, InstID, username, "", "", "", "", "", "", ipAddress, 0,
                agentBrand: m_globs.AgentBrand, agentVersion: m_globs.AgentVersion);
            return bool.TrueString;
        }

        /// <summary>Records a failed access of the login name from the address (auditlogfailedaccess).</summary>
        public void LogAccessFail(string loginName, int instId, string ipAddress)
        {
            m_globs.objWrap.DoUpdateQuery("INSERT INTO auditlogfailedaccess (Stamp, Action, IPAddress, InstID, Username) VALUES (@now, @a, @ip, @i, @u)",
                Parms("@now", DateTime.Now, "@a", AuditLogActions.GetActionString(AuditLogActions.Security.Signon), "@ip", ipAddress ?? string.Empty,
                    "@i", instId, "@u", loginName ?? string.Empty));
        }

        /// <summary>
        /// The signed-on user for the reply of a sign-on: &lt;user&gt; with organization, names, home
        /// folder and the session's CSRF token.
        /// </summary>
        public string ReturnUserInfoXML(bool withSettings, bool withGroups, bool withInst)
        {
            string homePath = string.Empty;
            if (HomeFolderID > 0)
                homePath = SILDBWrap.MakeNonNull(Query("SELECT FolderPath FROM folders WHERE ID=@f", Parms("@f", HomeFolderID)) is DataTable t && t.Rows.Count > 0 ? t.Rows[0][0] : null);
            string csrf = m_globs.objSession?.GetValue("CsrfToken") ?? string.Empty;
            if (csrf == string.Empty && m_globs.objSession != null)
            {
                csrf = Guid.NewGuid().ToString("N");
                m_globs.objSession.SetValue("CsrfToken", csrf);
            }
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "user");
            SILUtility.MakeTag(sb, "InstID", InstID);
            SILUtility.MakeTag(sb, "OrgName", InstName);
            SILUtility.MakeTag(sb, "Username", Username);
            SILUtility.MakeTag(sb, "UserLoginName", LoginName);
            SILUtility.MakeTag(sb, "UserRealname", Realname);
            SILUtility.MakeTag(sb, "UserEmail", Email);
            SILUtility.MakeTag(sb, "Permission", Permission);
            SILUtility.MakeTag(sb, "HomeFolderID", HomeFolderID > 0 ? HomeFolderID.ToString(CultureInfo.InvariantCulture) : string.Empty);
            SILUtility.MakeTag(sb, "HomeFolderPath", homePath);
            SILUtility.MakeTag(sb, "MustChangePassword", MustChangePassword);
            SILUtility.MakeTag(sb, "WelcomeMessage", string.Empty);
            SILUtility.MakeTag(sb, "CsrfToken", csrf);
            SILUtility.EndTag(sb, "user");
            return sb.ToString();
        }
    }
}
