using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// User transactions of the machine interface: the registered address book (useruser rows),
    /// group memberships as XML, the home folder and the e-mail address.
    /// </summary>
    public partial class SILUserEngine
    {
        /// <summary>The user, when the current user may manage it; null with the engine error set.</summary>
        private SILUser Managed(string userId) => UserGetDetails(userId, true, false);

        /// <summary>Adds an entry ("user:" and a user ID, or "group:" and a group, "1" in allowExpansion to address its members) to the user's address book.</summary>
        public bool UserAddAddrBookEntry(string userId, string entry, string allowExpansion)
        {
            Engine.ClearError();
            if (Managed(userId) == null)
                return false;
            return Engine.userGroupEngine.AddAddrBookEntry(userId, "0", entry, allowExpansion);
        }

        /// <summary>Removes a "user" (user ID) or "group" (ID or name) entry from the user's address book.</summary>
        public bool UserDeleteAddrBookEntry(string userId, string name, string type)
        {
            Engine.ClearError();
            if (Managed(userId) == null)
                return false;
            return Engine.userGroupEngine.DeleteAddrBookEntry(userId, "0", name, type);
        }

        /// <summary>The user's address book entries: &lt;User&gt; and &lt;Group&gt; elements in &lt;AddressBook&gt;, as the SDK reads them.</summary>
        public string UserListAddressBook(string userId, bool reserved, bool reserved2)
        {
            Engine.ClearError();
            if (Managed(userId) == null)
                return string.Empty;
            DataTable t = Rows("SELECT useruser.OtherUsername, useruser.OtherGroupID, users.LoginName, users.RealName, users.Email, groups.Name AS GroupName " +
                "FROM useruser LEFT JOIN users ON users.Username=useruser.OtherUsername LEFT JOIN " + Conn.EscapeName("groups") + " ON groups.ID=useruser.OtherGroupID " +
                "WHERE useruser.Username=@u AND useruser.PermType=@t ORDER BY users.LoginName, groups.Name",
                P("@u", userId, "@t", SILUserGroupEngine.PermTypeAddress));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "AddressBook");
            foreach (DataRow r in t.Rows)
            {
                if (S(r, "OtherUsername").Length > 0)
                {
                    SILUtility.StartTag(sb, "User");
                    SILUtility.MakeTag(sb, "Username", S(r, "OtherUsername"));
                    SILUtility.MakeTag(sb, "LoginName", S(r, "LoginName"));
                    SILUtility.MakeTag(sb, "RealName", S(r, "RealName"));
                    SILUtility.MakeTag(sb, "Email", S(r, "Email"));
                    SILUtility.EndTag(sb, "User");
                }
                else
                {
                    SILUtility.StartTag(sb, "Group");
                    SILUtility.MakeTag(sb, "ID", S(r, "OtherGroupID"));
                    SILUtility.MakeTag(sb, "Name", S(r, "GroupName"));
                    SILUtility.EndTag(sb, "Group");
                }
            }
            SILUtility.EndTag(sb, "AddressBook");
            return sb.ToString();
        }

        /// <summary>
        /// The address book the user sends from (organization users and own unregistered entries)
        /// matching the search, as &lt;Entry&gt; elements; the kind "user" or "unreg" keeps only those, "all" both.
        /// </summary>
        public string UserListUserAddressBookXML(string userId, string search, string sortBy, string sortDirection, string kind)
        {
            List<SILDictionary<string, string>> entries = UserListUserAddressBook(userId, search, sortBy, sortDirection, null);
            var sb = new StringBuilder();
            foreach (SILDictionary<string, string> e in entries.Where(e => kind == "all" || string.IsNullOrEmpty(kind) || e["Type"] == kind))
            {
                SILUtility.StartTag(sb, "Entry");
                foreach (string field in new[] { "Type", "ID", "Name", "Email", "LoginName" })
                    SILUtility.MakeTag(sb, field, e[field]);
                SILUtility.EndTag(sb, "Entry");
            }
            return sb.ToString();
        }

        /// <summary>A new temporary user joins the groups the current user is a member of.</summary>
        public bool UserTempAddToMyGroups(string tempUserId, string reserved)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT GroupID FROM groupuser WHERE Username=@u", P("@u", User.Username));
            if (t == null)
                return false;
            return t.Rows.Cast<DataRow>().All(r => UserGroupMemberAdd(S(r, "GroupID"), tempUserId));
        }

        public string UserListMemberGroupsXml(string userId, bool reserved) => GroupsXml(userId, true);

        public string UserListNotMemberGroups(string userId, bool reserved) => GroupsXml(userId, false);

        /// <summary>The groups of the user's organization it is (or is not) a member of, as &lt;Group&gt; elements.</summary>
        private string GroupsXml(string userId, bool member)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null)
                return string.Empty;
            DataTable t = Rows("SELECT ID, InstID, Name, Description FROM " + Conn.EscapeName("groups") + " WHERE InstID=@i AND ID " + (member ? "IN" : "NOT IN") +
                " (SELECT GroupID FROM groupuser WHERE Username=@u) ORDER BY Name", P("@i", user.OrgID, "@u", userId));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "Group");
                foreach (string field in new[] { "ID", "InstID", "Name", "Description" })
                    SILUtility.MakeTag(sb, field, S(r, field));
                SILUtility.EndTag(sb, "Group");
            }
            return sb.ToString();
        }

        /// <summary>The ID of the user's home folder (users.HomeFolder) when that folder exists, else "".</summary>
        public string UserGetHomeFolderID(string userId)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null || user.HomeFolderID <= 0)
                return string.Empty;
            return Value("SELECT ID FROM folders WHERE ID=@f AND InstID=@i", P("@f", user.HomeFolderID, "@i", user.OrgID));
        }

        /// <summary>The user's home folder as a &lt;Folder&gt; element.</summary>
        public string UserGetHomeFolder(string userId)
        {
            string folderId = UserGetHomeFolderID(userId);
            if (folderId.Length == 0)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrFolderNotFound, "User " + userId + " has no home folder");
                return string.Empty;
            }
            return Engine.folderEngine.FolderGetDetailsXml(int.Parse(folderId));
        }

        /// <summary>Changes the user's e-mail address.</summary>
        public bool UserChangeEmail(string userId, string email, string reserved, string audit)
        {
            Engine.ClearError();
            if (Managed(userId) == null)
                return false;
            if (string.IsNullOrEmpty(email) || !SILUtility.isValidEmail(email))
                return Fail(ErrBadValue, "Invalid e-mail address " + email);
            return Exec("UPDATE users SET Email=@e, LastChangeStamp=@now WHERE Username=@u", P("@e", email, "@now", Now, "@u", userId));
        }

        /// <summary>
        /// A user who forgot the password asks for a change (before signing on): when the
        /// organization allows requests and the login has an e-mail address, a one-use code is
        /// stored (pendingrequests) and mailed to the user; signing on with it (pxc) lets the user
        /// set a new password. The caller's reply says nothing of the outcome.
        /// </summary>
        public bool UserProcessPassChangeRequest(string loginName, string reserved)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT users.Username, users.Email, users.RealName, institutions.BaseURL, institutions.TechEmail FROM users INNER JOIN institutions ON institutions.ID=users.InstID " +
                "WHERE users.LoginName=@l AND users.InstID=@i AND users.Deleted=0 AND institutions.AllowPassChangeRequests=1", P("@l", loginName ?? string.Empty, "@i", User.InstID));
            if (r == null || !SILUtility.isValidEmail(S(r, "Email")))
                return false;
            const string chars = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789";
            var code = new StringBuilder();
            for (int i = 0; i < 32; i++)
                code.Append(chars[(int)ValvoVex.DMZ.Core.Cryptography.RNG.GenerateRandomInt(chars.Length)]);
            if (Insert("pendingrequests", new Dictionary<string, object>
                    { { "InstID", User.InstID }, { "Username", S(r, "Username") }, { "RequestStamp", DateTime.Now }, { "Code", code.ToString() } }) <= 0)
                return false;
            string from = S(r, "TechEmail");
            if (!SILUtility.isValidEmail(from))
                from = RegUtility.GetSILRegValueDef("EmailAddrAutomation", "automation@localhost");
            string link = S(r, "BaseURL").Length > 0 ? S(r, "BaseURL").TrimEnd('/') + "/?pxc=" + code : string.Empty;
            try
            {
                using (var message = new System.Net.Mail.MailMessage(from, S(r, "Email")))
                {
                    message.Subject = "Password change request";
                    message.Body = "A password change was requested for " + loginName + ".\r\n\r\nPassword change code: " + code +
                                   (link.Length > 0 ? "\r\n" + link : string.Empty) + "\r\n\r\nIf you did not ask for it, ignore this message.";
                    SILEngine.SendMail(message);
                }
            }
            catch (Exception ex)
            {
                return Fail(SILEngine.ERR_SMTP_SEND, "Unable to send the password change code: " + ex.Message);
            }
            return true;
        }

        /// <summary>The password change code is used up (it signs on once).</summary>
        public bool UserDeletePasswordChangeConfirmation(string code)
        {
            Engine.ClearError();
            return Exec("DELETE FROM pendingrequests WHERE Code=@c", P("@c", code ?? string.Empty));
        }

        /// <summary>
        /// The users a sender (the given user, or the current user when empty) may address, as
        /// &lt;Users&gt; with a &lt;User&gt; (Type, ID, Name, Email, LoginName) per address book entry.
        /// </summary>
        public string MsgUserListXML(string owner, bool reserved, string reserved2)
        {
            string userId = string.IsNullOrEmpty(owner) ? User.Username : owner;
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Users");
            foreach (SILDictionary<string, string> e in UserListUserAddressBook(userId, string.Empty, "Name", "asc", null))
            {
                SILUtility.StartTag(sb, "User");
                foreach (string field in new[] { "Type", "ID", "Name", "Email", "LoginName" })
                    SILUtility.MakeTag(sb, field, e[field]);
                SILUtility.EndTag(sb, "User");
            }
            SILUtility.EndTag(sb, "Users");
            return sb.ToString();
        }

        /// <summary>The active users of the organization with that e-mail address: user ID to login name.</summary>
        public SILDictionary<string, string> UserGetListOfUsersWithEmailAddress(string email, int instId, bool reserved, bool reserved2)
        {
            Engine.ClearError();
            var users = new SILDictionary<string, string>(string.Empty);
            DataTable t = Rows("SELECT Username, LoginName FROM users WHERE InstID=@i AND Email=@e AND Deleted=0 AND Status='active' ORDER BY LoginName",
                P("@i", instId, "@e", email ?? string.Empty));
            foreach (DataRow r in t?.Rows.Cast<DataRow>() ?? Enumerable.Empty<DataRow>())
                users[S(r, "Username")] = S(r, "LoginName");
            return users;
        }

        /// <summary>Package defaults of a user (users columns) and the most the user may set for expiration and downloads.</summary>
        private static readonly string[] MsgSettingColumns = { "DefaultSecureNote", "DefaultMsgDelivRcpt", "DefaultCustomMsgExpiration", "DefaultCustomDownloadLimit" };

        /// <summary>The current user's package defaults as &lt;MsgSettings&gt;, with the limits of the custom values.</summary>
        public string UserGetMsgSettingsXML()
        {
            Engine.ClearError();
            DataRow r = Row("SELECT " + string.Join(", ", MsgSettingColumns) + " FROM users WHERE Username=@u", P("@u", User.Username));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "User " + User.Username + " was not found");
                return string.Empty;
            }
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "MsgSettings");
            foreach (string column in MsgSettingColumns)
                SILUtility.MakeTag(sb, column, I(r, column));
            SILUtility.MakeTag(sb, "MaxCustomMsgExpiration", User.MaxCustomMsgExpiration);
            SILUtility.MakeTag(sb, "MaxCustomDownloadLimit", User.MaxCustomDownloadLimit);
            SILUtility.EndTag(sb, "MsgSettings");
            return sb.ToString();
        }

        /// <summary>
        /// Sets the current user's package defaults: secure note and delivery receipt (0 or 1),
        /// expiration in hours and download limit (0 = the organization's default; at most the limits).
        /// </summary>
        public bool UserSetMsgSettings(string secureNote, string deliveryReceipt, string expirationHours, string downloadLimit)
        {
            Engine.ClearError();
            string[] values = { secureNote, deliveryReceipt, expirationHours, downloadLimit };
            int[] max = { 1, 1, User.MaxCustomMsgExpiration, User.MaxCustomDownloadLimit };
            var parms = P("@u", User.Username, "@now", Now);
            for (int i = 0; i < values.Length; i++)
            {
                if (!int.TryParse(values[i], out int v) || v < 0 || v > max[i])
                    return Fail(ErrBadValue, "Invalid value " + values[i] + " for " + MsgSettingColumns[i] + " (0 to " + max[i] + ")");
                parms["@v" + i] = v;
            }
            return Exec("UPDATE users SET " + string.Join(", ", MsgSettingColumns.Select((c, i) => c + "=@v" + i)) + ", LastChangeStamp=@now WHERE Username=@u", parms);
        }

        /// <summary>
        /// Mails a new (temporary) user its login and password, in the organization's language
        /// when given: where to sign on (the organization's BaseURL) and as whom.
        /// </summary>
        public bool UserSendImmediateWelcomeMessage(string userId, string password, string email, string langCode)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT users.LoginName, institutions.Name, institutions.BaseURL, institutions.TechEmail FROM users INNER JOIN institutions ON institutions.ID=users.InstID WHERE users.Username=@u",
                P("@u", userId ?? string.Empty));
            if (r == null)
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "User " + userId + " was not found");
            if (!SILUtility.isValidEmail(email))
                return Fail(ErrBadValue, "Invalid e-mail address " + email);
            string from = SILUtility.isValidEmail(S(r, "TechEmail")) ? S(r, "TechEmail") : RegUtility.GetSILRegValueDef("EmailAddrAutomation", "automation@localhost");
            try
            {
                using (var message = new System.Net.Mail.MailMessage(from, email))
                {
                    message.Subject = "Welcome to " + S(r, "Name");
                    message.Body = "An account was made for you at " + S(r, "Name") + ".\r\n\r\nSign on at: " + S(r, "BaseURL") +
                                   "\r\nLogin: " + S(r, "LoginName") + "\r\nPassword: " + password + "\r\n";
                    SILEngine.SendMail(message);
                }
            }
            catch (Exception ex)
            {
                return Fail(SILEngine.ERR_SMTP_SEND, "Unable to send the welcome message to " + email + ": " + ex.Message);
            }
            return true;
        }

        /// <summary>
        /// Changes a user's details, in the order UserAdd takes them: login name (unique in the
        /// organization), real name, e-mail address, whether it receives notifications, notes,
        /// language and home folder (by path). An empty value leaves that detail as it is.
        /// </summary>
        public bool UserChangeDetails(string userId, string loginName, string realName, string email, string receivesNotification,
            string notes, string langCode, string homeFolderPath, string reserved, bool audit, int reserved2)
        {
            Engine.ClearError();
            SILUser user = Managed(userId);
            if (user == null)
                return false;
            var changes = new Dictionary<string, object>();
            if (!string.IsNullOrEmpty(loginName) && loginName != user.LoginName)
            {
                if (Count("SELECT COUNT(*) FROM users WHERE InstID=@i AND LoginName=@l AND Deleted=0", P("@i", user.OrgID, "@l", loginName)) > 0)
                    return Fail(ErrAlreadyExists, "Login name " + loginName + " is taken");
                changes["LoginName"] = loginName;
            }
            if (!string.IsNullOrEmpty(realName))
                changes["RealName"] = realName;
            if (!string.IsNullOrEmpty(email))
            {
                if (!SILUtility.isValidEmail(email))
                    return Fail(ErrBadValue, "Invalid e-mail address " + email);
                changes["Email"] = email;
            }
            if (!string.IsNullOrEmpty(receivesNotification))
                changes["ReceivesNotification"] = SILUtility.StrToBool(receivesNotification) ? 1 : 0;
            if (!string.IsNullOrEmpty(notes))
                changes["Notes"] = notes;
            if (!string.IsNullOrEmpty(langCode))
                changes["LangUser"] = User.CheckUserLangCode(langCode);
            if (!string.IsNullOrEmpty(homeFolderPath))
            {
                string folderId = Engine.folderEngine.FolderPathToID(homeFolderPath, null, false, false);
                if (string.IsNullOrEmpty(folderId) || folderId == "0")
                    return Fail(ErrFolderNotFound, "Folder " + homeFolderPath + " was not found");
                changes["HomeFolder"] = folderId;
            }
            if (changes.Count == 0)
                return true;
            var parms = P("@u", userId, "@now", Now);
            foreach (var c in changes)
                parms["@" + c.Key] = c.Value;
            return Exec("UPDATE users SET " + string.Join(", ", changes.Keys.Select(k => k + "=@" + k)) + ", LastChangeStamp=@now WHERE Username=@u", parms);
        }
    }
}
