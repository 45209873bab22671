using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Core.Cryptography;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUserEngine : SILSubEngine, IUserEngine
    {
        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        private const string UserColumns = "users.*";

        public SILUser UserGetDetails(string userId, bool checkPermission, bool reserved)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT " + UserColumns + " FROM users WHERE Username=@u AND Deleted=0", P("@u", userId ?? string.Empty));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "User " + userId + " was not found");
                return null;
            }
            SILUser user = SILUser.FromRow(r);
            if (checkPermission && !MayManage(user))
            {
                Fail(ErrForbidden, "Not allowed to see user " + userId);
                return null;
            }
            return user;
        }

        /// <summary>A user may see and change himself; administrators the users of their organization; system administrators everyone.</summary>
        private bool MayManage(SILUser user)
        {
            if (User.Username == user.ID)
                return true;
            if (User.Permission >= (int)UserPermissionType.SysAdmin)
                return true;
            return User.Permission >= (int)UserPermissionType.Admin && User.InstID == user.OrgID;
        }

        public IEnumerable<SILUser> UserList(OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy,
            bool sortAscending, string reserved, string permissionFilter, string statusFilter, string groupIdFilter,
            string reserved3, bool reserved4, string orgId, string loginName, string realName, string email, bool exactMatch)
        {
            Engine.ClearError();
            if (User.Permission < (int)UserPermissionType.Admin)
            {
                Fail(ErrForbidden, "Only administrators may list users");
                return null;
            }
            int inst = User.InstID;
            if (User.Permission >= (int)UserPermissionType.SysAdmin && int.TryParse(orgId, out int requested) && requested > 0)
                inst = requested;
            var parms = P("@inst", inst);
            string where = " FROM users WHERE Deleted=0 AND InstID=@inst";
            switch (permissionFilter)
            {
                case "1": where += " AND Permission=" + (int)UserPermissionType.User; break;
                case "2": where += " AND Permission=" + (int)UserPermissionType.Admin; break;
                case "3": where += " AND Permission=" + (int)UserPermissionType.FileAdmin; break;
                case "4": where += " AND Username IN (SELECT Username FROM groupuser WHERE Relationship>=" + SILUserGroupEngine.RelationshipGroupAdmin + ")"; break;
                case "5": where += " AND Permission=" + (int)UserPermissionType.TemporaryUser; break;
                case "6": where += " AND Permission=" + (int)UserPermissionType.SysAdmin; break;
            }
            switch (statusFilter)
            {
                case "1": where += " AND Status='active'"; break;
                case "2": where += " AND Status<>'active'"; break;
                case "3": where += " AND LastLoginStamp IS NULL"; break;
                case "4": where += " AND Status='template'"; break;
            }
            if (!string.IsNullOrEmpty(groupIdFilter))
            {
                where += " AND Username IN (SELECT Username FROM groupuser WHERE GroupID=@group)";
                parms["@group"] = groupIdFilter;
            }
            AddMatch(ref where, parms, "LoginName", loginName, exactMatch);
            AddMatch(ref where, parms, "RealName", realName, exactMatch);
            AddMatch(ref where, parms, "Email", email, exactMatch);
            string sort = SortColumn(sortBy, "LoginName", "LoginName", "RealName", "Email", "Permission", "LastLoginStamp", "CreateStamp");
            DataTable t = Page("SELECT " + UserColumns, where, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending);
            return t?.Rows.Cast<DataRow>().Select(SILUser.FromRow).ToList();
        }

        private static void AddMatch(ref string where, Dictionary<string, object> parms, string column, string value, bool exact)
        {
            if (string.IsNullOrEmpty(value))
                return;
            string p = "@" + column;
            where += exact ? " AND " + column + "=" + p : " AND " + column + " LIKE " + p;
            parms[p] = exact ? value : "%" + value + "%";
        }

        public bool UserDelete(string userId, string lockLockedGroups)
        {
            Engine.ClearError();
            SILUser user = UserGetDetails(userId, false, false);
            if (user == null)
                return false;
            if (User.Permission < (int)UserPermissionType.Admin || !MayManage(user) || user.ID == User.Username)
                return Fail(ErrForbidden, "Not allowed to delete user " + userId);
            if (!Exec("UPDATE users SET Deleted=1, LastChangeStamp=@now WHERE Username=@u", P("@u", userId, "@now", Now)))
                return false;
            Exec("DELETE FROM groupuser WHERE Username=@u", P("@u", userId));
            Exec("DELETE FROM folderuser WHERE Username=@u", P("@u", userId));
            return true;
        }

        public bool UserChangeSecurity(string userId, string status, string statusNote, bool audit)
        {
            Engine.ClearError();
            SILUser user = UserGetDetails(userId, true, false);
            if (user == null)
                return false;
            if (User.Permission < (int)UserPermissionType.Admin)
                return Fail(ErrForbidden, "Only administrators may change a user's status");
            return Exec("UPDATE users SET Status=@s, StatusNote=@n, LastChangeStamp=@now WHERE Username=@u",
                P("@s", (status ?? "active").ToLowerInvariant(), "@n", statusNote ?? string.Empty, "@now", Now, "@u", userId));
        }

        /// <summary>Setting names the API may change and the users column each is stored in.</summary>
        private static readonly Dictionary<string, string> SettingColumns = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "authmethod", "AuthMethod" }, { "defaultfolder", "DefaultFolderID" }, { "email", "Email" }, { "emailformat", "EmailFormat" },
            { "forcepasswordchange", "MustChangePassword" }, { "language", "LangUser" }, { "notes", "Notes" },
            { "notification", "ReceivesNotification" }, { "receivesnotification", "ReceivesNotification" }, { "permission", "Permission" }, { "quota", "Quota" }, { "realname", "RealName" },
        };

        public bool UserChangeSetting(ref string userId, ref string settingName, ref string settingValue, bool audit)
        {
            Engine.ClearError();
            if (!SettingColumns.TryGetValue(settingName ?? string.Empty, out string column))
                return Fail(ErrBadValue, "Unknown user setting " + settingName);
            SILUser user = UserGetDetails(userId, true, false);
            if (user == null)
                return false;
            if (column == "Permission")
            {
                if (!int.TryParse(settingValue, out int perm) || perm > User.Permission)
                    return Fail(ErrForbidden, "Not allowed to give permission " + settingValue);
            }
            else if (user.ID != User.Username && User.Permission < (int)UserPermissionType.Admin)
                return Fail(ErrForbidden, "Not allowed to change user " + userId);
            return Exec("UPDATE users SET " + column + "=@v, LastChangeStamp=@now WHERE Username=@u",
                P("@v", settingValue ?? string.Empty, "@now", Now, "@u", userId));
        }

        public bool UserChangePassword(ref string userId, ref string oldPasswordHash, ref string newPassword, ref string newPassword2,
            ref string mustChangePassword, int reserved, ref string validationFlags, ref bool reservedBool,
            ref string reserved2, ref string reserved3, ref int reservedInt, string sendAsUser)
        {
            Engine.ClearError();
            SILUser user = UserGetDetails(userId, true, false);
            if (user == null)
                return false;
            if (string.IsNullOrEmpty(newPassword))
                return Fail(2411, "The user must have a password");
            if (newPassword != newPassword2)
                return Fail(2410, "The passwords do not match");
            string minLength = Value("SELECT PassLength FROM institutions WHERE ID=@i", P("@i", user.OrgID));
            if (int.TryParse(minLength, out int min) && newPassword.Length < min)
                return Fail(2850, "The password is too short (at least " + min + " characters)");
            string hash;
            try
            {
                hash = ApplicationHashing.ComputePasswordHash(newPassword, user.OrgID);
            }
            catch (Exception ex)
            {
                return Fail(2410, "Unable to hash the password: " + ex.Message);
            }
            return Exec("UPDATE users SET Password=@p, PasswordChangeStamp=@now, MustChangePassword=@m, LastChangeStamp=@now WHERE Username=@u",
                P("@p", hash, "@now", Now, "@m", SILUtility.BoolToStr(SILUtility.StrToBool(mustChangePassword)), "@u", userId));
        }

        public List<GroupDto> UserListMemberGroups(ref OutCollectionInfo collectionInfo, ref string userId, int pageNum, int perPage, bool reserved)
        {
            Engine.ClearError();
            if (UserGetDetails(userId, true, false) == null)
                return null;
            DataTable t = Page("SELECT groups.*, groupuser.Relationship", "FROM groups INNER JOIN groupuser ON groupuser.GroupID=groups.ID WHERE groupuser.Username=@u",
                P("@u", userId), ref collectionInfo, pageNum, perPage, "groups.Name", true);
            // The user's relationship to each group (groupuser.Relationship: a group administrator, else a member).
            return t?.Rows.Cast<DataRow>().Select(r =>
            {
                GroupDto g = SILUserGroupEngine.GroupFromRow(r);
                g.Relationship = I(r, "Relationship") >= SILUserGroupEngine.RelationshipGroupAdmin ? GroupUserRelationshipEnum.GroupAdmin : GroupUserRelationshipEnum.Member;
                return g;
            }).ToList();
        }

        public bool UserGroupMemberAdd(string groupId, string userId)
        {
            Engine.ClearError();
            DataRow g = Row("SELECT ID, InstID FROM groups WHERE ID=@g", P("@g", groupId));
            if (g == null)
                return Fail(ErrNotFound, "Group " + groupId + " was not found");
            SILUser user = UserGetDetails(userId, false, false);
            if (user == null)
                return false;
            if (user.OrgID != I(g, "InstID"))
                return Fail(ErrForbidden, "User " + userId + " is not in the group's organization");
            if (Count("SELECT COUNT(*) FROM groupuser WHERE GroupID=@g AND Username=@u", P("@g", groupId, "@u", userId)) > 0)
                return true;
            return Insert("groupuser", new Dictionary<string, object> { { "InstID", user.OrgID }, { "GroupID", groupId }, { "Username", userId }, { "Relationship", 0 } }) > 0;
        }

        public bool UserGroupMemberDelete(string groupId, string userId, bool audit)
        {
            Engine.ClearError();
            if (Count("SELECT COUNT(*) FROM groups WHERE ID=@g", P("@g", groupId)) == 0)
                return Fail(ErrNotFound, "Group " + groupId + " was not found");
            if (Count("SELECT COUNT(*) FROM groupuser WHERE GroupID=@g AND Username=@u", P("@g", groupId, "@u", userId)) == 0)
                return Fail(ErrUserNotFound, "User " + userId + " is not a member of group " + groupId);
            return Exec("DELETE FROM groupuser WHERE GroupID=@g AND Username=@u", P("@g", groupId, "@u", userId));
        }

        public bool UserAddClone(ref string cloneUserId, ref string loginName, ref string newUserId, ref string realName,
            ref string password, ref string password2, ref string mustChangePassword, ref string email, ref string notes,
            string langCode, string homeFolderPath, bool keepClonedDefaultFolder, bool leaveLogDirInPlace,
            int promptIfRealNameExists, int homeFolderOption, ref string reserved, ref string reserved2, string sendAsUser)
        {
            Engine.ClearError();
            SILUser source = UserGetDetails(cloneUserId, true, false);
            if (source == null)
                return false;
            string groups = string.Empty, parent = cloneUserId, auth = source.AuthMethod.ToString(CultureInfo.InvariantCulture), sendPass = string.Empty, s1 = string.Empty, s2 = string.Empty;
            bool skip = false, ext = false, bypass = false;
            if (!UserAdd(loginName, ref newUserId, password, password2, mustChangePassword, source.OrgID, realName, email,
                    source.ReceivesNotification.ToString(CultureInfo.InvariantCulture), (int)source.Permission, notes, langCode, homeFolderPath,
                    ref groups, ref parent, ref auth, ref skip, ref sendPass, ref ext, ref bypass, promptIfRealNameExists, homeFolderOption, ref s1, ref s2, sendAsUser))
                return false;
            // The clone joins the groups of the user it is cloned from.
            DataTable t = Rows("SELECT GroupID FROM groupuser WHERE Username=@u", P("@u", cloneUserId));
            if (t != null)
                foreach (DataRow r in t.Rows)
                    UserGroupMemberAdd(S(r, "GroupID"), newUserId);
            return true;
        }

        /// <summary>
        /// Creates a temporary user for an e-mail address (the login name is the address) and
        /// returns its ID; an existing account with that login is returned as it is. The
        /// verification code the new user signs on with is handed back.
        /// </summary>
        public string CreateTempUser(string email, ref string verificationCode)
        {
            Engine.ClearError();
            string existing = Value("SELECT Username FROM users WHERE InstID=@i AND LoginName=@l AND Deleted=0", P("@i", User.InstID, "@l", email ?? string.Empty));
            if (existing.Length > 0)
                return existing;
            string code = string.Empty;
            const string chars = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789";
            for (int i = 0; i < 8; i++)
                code += chars[(int)RNG.GenerateRandomInt(chars.Length)];
            string newId = string.Empty, groups = string.Empty, parent = string.Empty, auth = string.Empty, sendPass = string.Empty, s1 = string.Empty, s2 = string.Empty;
            bool skip = true, ext = false, bypass = true;
            if (!UserAdd(email, ref newId, code, code, "1", User.InstID, email, email, "1", (int)UserPermissionType.TemporaryUser,
                    string.Empty, string.Empty, string.Empty, ref groups, ref parent, ref auth, ref skip, ref sendPass, ref ext, ref bypass, 0, 0, ref s1, ref s2))
                return null;
            verificationCode = code;
            return newId;
        }

        #region Address book of unregistered recipients

        public bool UserAddrBookCheckEntryExists(string email, string name, string reserved)
        {
            return Count("SELECT COUNT(*) FROM addressbook WHERE InstID=@i AND Username=@u AND Email=@e",
                P("@i", User.InstID, "@u", User.Username, "@e", email ?? string.Empty)) > 0;
        }

        public bool UserUnregAddrBookAddEntry(string email, string name, string reserved, bool audit)
        {
            Engine.ClearError();
            if (string.IsNullOrEmpty(email) || !SILUtility.isValidEmail(email))
                return Fail(ErrBadValue, "Invalid e-mail address " + email);
            if (UserAddrBookCheckEntryExists(email, name, reserved))
                return Fail(ErrUserNotFound, "The entry already exists in the address book");
            return Insert("addressbook", new Dictionary<string, object> { { "InstID", User.InstID }, { "Username", User.Username }, { "Name", name ?? string.Empty }, { "Email", email } }) > 0;
        }

        public IEnumerable<SILContact> UserListUserAddressBook(string userId, ref OutCollectionInfo collectionInfo, string search,
            string sortBy, string sortDirection, int pageNum, int perPage)
        {
            Engine.ClearError();
            var parms = P("@u", userId ?? string.Empty);
            string from = "FROM addressbook WHERE Username=@u";
            if (!string.IsNullOrEmpty(search))
            {
                from += " AND (Email LIKE @s OR Name LIKE @s)";
                parms["@s"] = "%" + search + "%";
            }
            string sort = SortColumn(sortBy, "Name", "Name", "Email");
            DataTable t = Page("SELECT ID, Name, Email", from, parms, ref collectionInfo, pageNum, perPage, sort,
                !string.Equals(sortDirection, "desc", StringComparison.OrdinalIgnoreCase));
            return t?.Rows.Cast<DataRow>().Select(ContactFromRow).ToList();
        }

        private static SILContact ContactFromRow(DataRow r) => new SILContact { Identifier = "unreg_" + S(r, "ID"), Name = S(r, "Name"), Email = S(r, "Email") };

        public SILContact UserUnregAddrBookGetEntry(string entryId)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT ID, Name, Email FROM addressbook WHERE ID=@id AND Username=@u", P("@id", entryId ?? string.Empty, "@u", User.Username));
            if (r == null && Engine.ErrorCode == 0)
                Fail(ErrUserNotFound, "Address book entry " + entryId + " was not found");
            return r == null ? null : ContactFromRow(r);
        }

        public bool UserUnregAddrBookChangeEntry(string entryId, string email, string name)
        {
            Engine.ClearError();
            if (string.IsNullOrEmpty(email) || !SILUtility.isValidEmail(email))
                return Fail(ErrBadValue, "Invalid e-mail address " + email);
            if (UserUnregAddrBookGetEntry(entryId) == null)
                return false;
            return Exec("UPDATE addressbook SET Email=@e, Name=@n WHERE ID=@id AND Username=@u",
                P("@e", email, "@n", name ?? string.Empty, "@id", entryId, "@u", User.Username));
        }

        public bool UserUnregAddrBookDeleteEntry(string entryId)
        {
            Engine.ClearError();
            if (UserUnregAddrBookGetEntry(entryId) == null)
                return false;
            return Exec("DELETE FROM addressbook WHERE ID=@id AND Username=@u", P("@id", entryId, "@u", User.Username));
        }

        #endregion
    }
}
