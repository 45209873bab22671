using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Group transactions of the machine interface: settings, members' admin status, the group's
    /// address book (useruser rows of the group) and deleting a group.
    /// </summary>
    public partial class SILUserGroupEngine
    {
        /// <summary>groupuser.Relationship of a group administrator and of a plain member.</summary>
        private const int RelationshipMember = 1;
        internal const int RelationshipGroupAdmin = 2;

        /// <summary>useruser.PermType of an address book entry.</summary>
        internal const string PermTypeAddress = "address";

        /// <summary>Group settings the callers may change and the groups column each is stored in.</summary>
        private static readonly Dictionary<string, string> SettingColumns = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "name", "Name" }, { "description", "Description" }, { "adminmemberaccess", "AdminMemberAccess" },
            { "adminmemberpasswordaccess", "AdminMemberPasswordAccess" }, { "displayprofile", "DisplayProfile" },
            { "groupadmindisplayprofile", "GroupAdminDisplayProfile" }, { "allowsendtounregrecip", "AllowSendToUnregRecip" },
            { "cancreatetempusers", "CanCreateTempUsers" },
        };

        /// <summary>The group row of the current organization, or null with the engine error set.</summary>
        private DataRow GroupRow(string groupId)
        {
            DataRow r = Row("SELECT * FROM groups WHERE ID=@g AND InstID=@i", P("@g", groupId ?? string.Empty, "@i", User.InstID));
            if (r == null && Engine.ErrorCode == 0)
                Fail(ErrNotFound, "Group " + groupId + " was not found");
            return r;
        }

        private bool IsAdmin => User.Permission >= (int)UserPermissionType.Admin;

        public bool UserGroupChangeSetting(string groupId, string settingName, string settingValue, bool audit)
        {
            Engine.ClearError();
            if (!IsAdmin)
                return Fail(ErrForbidden, "Only administrators may change groups");
            if (!SettingColumns.TryGetValue(settingName ?? string.Empty, out string column))
                return Fail(ErrBadValue, "Unknown group setting " + settingName);
            if (GroupRow(groupId) == null)
                return false;
            if (column == "Name")
            {
                if (string.IsNullOrWhiteSpace(settingValue) || settingValue.Length > 128)
                    return Fail(3112, "Invalid group name");
                if (Count("SELECT COUNT(*) FROM groups WHERE InstID=@i AND Name=@n AND ID<>@g", P("@i", User.InstID, "@n", settingValue, "@g", groupId)) > 0)
                    return Fail(ErrBadValue, "A group named " + settingValue + " already exists");
            }
            else if (column != "Description" && !int.TryParse(settingValue, out _))
                return Fail(ErrBadValue, "Invalid value " + settingValue + " for group setting " + settingName);
            return Exec("UPDATE groups SET " + column + "=@v WHERE ID=@g AND InstID=@i", P("@v", settingValue ?? string.Empty, "@g", groupId, "@i", User.InstID));
        }

        /// <summary>Deletes the group with its memberships, folder access and address book entries.</summary>
        public bool UserGroupDelete(int groupId)
        {
            Engine.ClearError();
            if (!IsAdmin)
                return Fail(ErrForbidden, "Only administrators may delete groups");
            var parms = P("@g", groupId, "@i", User.InstID);
            if (GroupRow(groupId.ToString()) == null)
                return false;
            return Exec("DELETE FROM groupuser WHERE GroupID=@g", parms)
                && Exec("DELETE FROM folderuser WHERE GroupID=@g", parms)
                && Exec("DELETE FROM useruser WHERE GroupID=@g OR OtherGroupID=@g", parms)
                && Exec("DELETE FROM groups WHERE ID=@g AND InstID=@i", parms);
        }

        /// <summary>The group as a &lt;Group&gt; element with its member count.</summary>
        public string UserGroupGetQuickDetails(int groupId)
        {
            Engine.ClearError();
            DataRow r = GroupRow(groupId.ToString());
            if (r == null)
                return string.Empty;
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Group");
            SILUtility.MakeTag(sb, "ID", S(r, "ID"));
            SILUtility.MakeTag(sb, "InstID", S(r, "InstID"));
            SILUtility.MakeTag(sb, "Name", S(r, "Name"));
            SILUtility.MakeTag(sb, "Description", S(r, "Description"));
            SILUtility.MakeTag(sb, "AdminMemberAccess", S(r, "AdminMemberAccess"));
            SILUtility.MakeTag(sb, "AllowSendToUnregRecip", S(r, "AllowSendToUnregRecip"));
            SILUtility.MakeTag(sb, "CanCreateTempUsers", S(r, "CanCreateTempUsers"));
            SILUtility.MakeTag(sb, "MemberCount", Count("SELECT COUNT(*) FROM groupuser WHERE GroupID=@g", P("@g", groupId)));
            SILUtility.EndTag(sb, "Group");
            return sb.ToString();
        }

        /// <summary>The members of the group (by ID or name) as &lt;GroupMember&gt; elements (the SDK reads them so) with their relationship.</summary>
        public string UserGroupListMembersXml(string group, bool reserved)
        {
            Engine.ClearError();
            string groupId = long.TryParse(group, out _) ? group : UserGroupNameToID(group);
            if (GroupRow(groupId) == null)
                return string.Empty;
            DataTable t = Rows("SELECT users.Username, users.LoginName, users.RealName, users.Email, users.Permission, groupuser.Relationship FROM groupuser " +
                "INNER JOIN users ON users.Username=groupuser.Username WHERE groupuser.GroupID=@g AND users.Deleted=0 ORDER BY users.LoginName", P("@g", groupId));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "GroupMember");
                SILUtility.MakeTag(sb, "Username", S(r, "Username"));
                SILUtility.MakeTag(sb, "LoginName", S(r, "LoginName"));
                SILUtility.MakeTag(sb, "RealName", S(r, "RealName"));
                SILUtility.MakeTag(sb, "Email", S(r, "Email"));
                SILUtility.MakeTag(sb, "Permission", S(r, "Permission"));
                SILUtility.MakeTag(sb, "GroupAdmin", I(r, "Relationship") >= RelationshipGroupAdmin ? 1 : 0);
                SILUtility.EndTag(sb, "GroupMember");
            }
            return sb.ToString();
        }

        public bool UserGroupMemberMakeAdmin(string groupId, string userId) => SetRelationship(groupId, userId, RelationshipGroupAdmin);

        public bool UserGroupMemberMakeNotAdmin(string groupId, string userId) => SetRelationship(groupId, userId, RelationshipMember);

        private bool SetRelationship(string groupId, string userId, int relationship)
        {
            Engine.ClearError();
            if (!IsAdmin)
                return Fail(ErrForbidden, "Only administrators may change group administrators");
            if (GroupRow(groupId) == null)
                return false;
            if (Count("SELECT COUNT(*) FROM groupuser WHERE GroupID=@g AND Username=@u", P("@g", groupId, "@u", userId ?? string.Empty)) == 0)
                return Fail(ErrUserNotFound, "User " + userId + " is not a member of group " + groupId);
            return Exec("UPDATE groupuser SET Relationship=@r WHERE GroupID=@g AND Username=@u", P("@r", relationship, "@g", groupId, "@u", userId));
        }

        /// <summary>
        /// Adds an entry to the group's address book: "user:" and a user ID, or "group:" and a group
        /// (ID or name) of the organization; "1" in allowExpansion lets its users address the
        /// group's members. An entry already there counts as added.
        /// </summary>
        public bool UserGroupAddAddrBookEntry(string groupId, string entry, string allowExpansion)
        {
            Engine.ClearError();
            if (GroupRow(groupId) == null)
                return false;
            return AddAddrBookEntry(string.Empty, groupId, entry, allowExpansion);
        }

        /// <summary>Removes a "user" (user ID) or "group" (ID or name) entry from the group's address book.</summary>
        public bool UserGroupDeleteAddrBookEntry(string groupId, string name, string type)
        {
            Engine.ClearError();
            if (GroupRow(groupId) == null)
                return false;
            return DeleteAddrBookEntry(string.Empty, groupId, name, type);
        }

        /// <summary>
        /// Resolves an address book entry ("user:ID" or "group:ID or name") of the current
        /// organization to the useruser columns; false (engine error set) when it names nothing.
        /// </summary>
        internal bool ResolveAddrBookEntry(string entry, out string otherUser, out string otherGroup)
        {
            otherUser = string.Empty;
            otherGroup = "0";
            entry = entry ?? string.Empty;
            int colon = entry.IndexOf(':');
            string type = colon < 0 ? "user" : entry.Substring(0, colon).ToLowerInvariant();
            string name = colon < 0 ? entry : entry.Substring(colon + 1);
            if (type == "user")
            {
                otherUser = Value("SELECT Username FROM users WHERE Username=@u AND InstID=@i AND Deleted=0", P("@u", name, "@i", User.InstID));
                return otherUser.Length > 0 || Fail(ErrUserNotFound, "User " + name + " was not found");
            }
            if (type == "group")
            {
                otherGroup = long.TryParse(name, out _) ? Value("SELECT ID FROM groups WHERE ID=@g AND InstID=@i", P("@g", name, "@i", User.InstID)) : UserGroupNameToID(name);
                return (otherGroup.Length > 0 && otherGroup != "0") || Fail(ErrNotFound, "Group " + name + " was not found");
            }
            return Fail(ErrBadValue, "Unknown address book entry " + entry);
        }

        /// <summary>Adds the useruser address row of a user (or, with no user, of a group).</summary>
        internal bool AddAddrBookEntry(string owner, string ownerGroup, string entry, string allowExpansion)
        {
            if (!ResolveAddrBookEntry(entry, out string otherUser, out string otherGroup))
                return false;
            var where = P("@u", owner, "@g", ownerGroup, "@ou", otherUser, "@og", otherGroup, "@t", PermTypeAddress);
            if (Count("SELECT COUNT(*) FROM useruser WHERE Username=@u AND GroupID=@g AND OtherUsername=@ou AND OtherGroupID=@og AND PermType=@t", where) > 0)
                return true;
            return Insert("useruser", new Dictionary<string, object>
            {
                { "InstID", User.InstID }, { "Username", owner }, { "GroupID", ownerGroup }, { "OtherUsername", otherUser },
                { "OtherGroupID", otherGroup }, { "PermType", PermTypeAddress }, { "AllowGroupExpansion", SILUtility.StrToBool(allowExpansion) ? 1 : 0 },
            }) > 0;
        }

        /// <summary>Deletes the useruser address row of a user (or group) naming a "user" (ID) or a "group" (ID or name).</summary>
        internal bool DeleteAddrBookEntry(string owner, string ownerGroup, string name, string type)
        {
            if (!ResolveAddrBookEntry((string.Equals(type, "user", StringComparison.OrdinalIgnoreCase) ? "user:" : "group:") + name, out string otherUser, out string otherGroup))
                return false;
            var where = P("@u", owner, "@g", ownerGroup, "@ou", otherUser, "@og", otherGroup, "@t", PermTypeAddress);
            if (Count("SELECT COUNT(*) FROM useruser WHERE Username=@u AND GroupID=@g AND OtherUsername=@ou AND OtherGroupID=@og AND PermType=@t", where) == 0)
                return Fail(ErrNotFound, "The entry is not in the address book");
            return Exec("DELETE FROM useruser WHERE Username=@u AND GroupID=@g AND OtherUsername=@ou AND OtherGroupID=@og AND PermType=@t", where);
        }
    }
}
