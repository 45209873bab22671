using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>User transactions of the machine interface.</summary>
    public partial class SILUserEngine
    {
        /// <summary>The user ID (Username) of a login name in the current organization, or "".</summary>
        public string UserLoginNameToUsername(string loginName)
        {
            Engine.ClearError();
            return Value("SELECT Username FROM users WHERE LoginName=@l AND InstID=@i AND Deleted=0", P("@l", loginName ?? string.Empty, "@i", User.InstID));
        }

        /// <summary>
        /// The users an administrator may list, as &lt;User&gt; elements after their &lt;UserCount&gt;,
        /// as the SDK (UserList, UserListAdvanced) sends and reads them: the page of the user's list
        /// length ("all": the first), the permission and status filters (the SDK's filter codes) and
        /// the search text in the fields the search filter names (1 login name, 2 real name, 4 e-mail;
        /// 0 the login name); with a group ID only that group's members.
        /// </summary>
        public string UserListXml(string page, string permissionFilter, string statusFilter, string groupId, string searchFields, string search,
            string reserved, string orgId)
        {
            int.TryParse(page, out int pageNum);
            int.TryParse(searchFields, out int fields);
            var info = new OutCollectionInfo();
            IEnumerable<SILUser> users = UserList(info, System.Math.Max(pageNum, 1), System.Math.Max(User.UserListLength, 1), "LoginName", true, string.Empty,
                permissionFilter, statusFilter, groupId, string.Empty, false, orgId, fields == 0 || (fields & 1) != 0 ? search : string.Empty,
                (fields & 2) != 0 ? search : string.Empty, (fields & 4) != 0 ? search : string.Empty, false);
            return users == null ? string.Empty : SILUtility.MakeTag("UserCount", info.TotalItems) + string.Concat(users.Select(u => UserXml(u, false)));
        }

        /// <summary>The user (one the current user may see) as a &lt;User&gt; element.</summary>
        public string UserGetDetailsXml(string userId, bool withSettings)
        {
            SILUser u = UserGetDetails(userId, true, false);
            return u == null ? string.Empty : UserXml(u, withSettings);
        }

        private string FolderPathOf(long folderId) => folderId > 0 ? Value("SELECT FolderPath FROM folders WHERE ID=@f", P("@f", folderId)) : string.Empty;

        private string UserXml(SILUser u, bool withSettings)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "User");
            SILUtility.MakeTag(sb, "Username", u.ID);
            SILUtility.MakeTag(sb, "InstID", u.OrgID);
            SILUtility.MakeTag(sb, "LoginName", u.LoginName);
            SILUtility.MakeTag(sb, "RealName", u.Realname);
            SILUtility.MakeTag(sb, "Email", u.Email);
            SILUtility.MakeTag(sb, "Permission", (int)u.Permission);
            SILUtility.MakeTag(sb, "Status", u.Status);
            if (withSettings)
            {
                SILUtility.MakeTag(sb, "Notes", u.Notes);
                SILUtility.MakeTag(sb, "HomeFolderID", u.HomeFolderID);
                SILUtility.MakeTag(sb, "HomeFolderPath", FolderPathOf(u.HomeFolderID));
                SILUtility.MakeTag(sb, "DefaultFolderPath", FolderPathOf(u.DefaultFolderID));
                SILUtility.MakeTag(sb, "MustChangePassword", u.MustChangePassword);
                SILUtility.MakeTag(sb, "LangUser", u.Language);
                SILUtility.MakeTag(sb, "StatusNote", u.StatusNote);
                SILUtility.MakeTag(sb, "EmailFormat", u.EmailFormat);
                SILUtility.MakeTag(sb, "LastLoginStamp", u.LastLoginStamp.HasValue ? SILUtility.MakeStandardTimeDate(u.LastLoginStamp.Value) : string.Empty);
                SILUtility.MakeTag(sb, "PasswordChangeStamp", u.PasswordChangeStamp.HasValue ? SILUtility.MakeStandardTimeDate(u.PasswordChangeStamp.Value) : string.Empty);
                SILUtility.MakeTag(sb, "ReceivesNotification", u.ReceivesNotification);
                SILUtility.MakeTag(sb, "Quota", u.Quota);
                SILUtility.MakeTag(sb, "AuthMethod", u.AuthMethod);
                SILUtility.MakeTag(sb, "ExpirationPolicyName", Value("SELECT Name FROM expirationpolicies WHERE ID=@e", P("@e", u.ExpirationPolicy ?? 0)));
            }
            SILUtility.EndTag(sb, "User");
            return sb.ToString();
        }

        /// <summary>Adds the user to the group of the current organization (by its ID or its name).</summary>
        public bool UserGroupMemberAdd(string group, string userId, bool audit)
        {
            string groupId = long.TryParse(group, out _) ? group : Engine.userGroupEngine.UserGroupNameToID(group);
            return UserGroupMemberAdd(groupId, userId);
        }
    }

    /// <summary>Group transactions of the machine interface.</summary>
    public partial class SILUserGroupEngine
    {
        /// <summary>The ID of the group of that name (or that ID) in the current organization, or "0".</summary>
        public string UserGroupNameToID(string name)
        {
            Engine.ClearError();
            string id = Value("SELECT ID FROM groups WHERE Name=@n AND InstID=@i", P("@n", name ?? string.Empty, "@i", User.InstID));
            // The 056 SDK sends the group's ID where the machine interface looks a group name up (folderaccessaddgroup).
            if (id == string.Empty && long.TryParse(name, out _))
                id = Value("SELECT ID FROM groups WHERE ID=@g AND InstID=@i", P("@g", name, "@i", User.InstID));
            return id == string.Empty ? "0" : id;
        }

        /// <summary>
        /// The groups of the organization whose names contain the mask, as &lt;Group&gt; elements: those
        /// of the organization the 056 SDK sends (UserGroupListAll(OrgID)) for a system administrator.
        /// </summary>
        public string UserGroupListXml(string nameMask, string reserved, string reserved2, string reserved3, string reserved4, string kind, string orgId)
        {
            var info = new OutCollectionInfo();
            List<GroupDto> groups = UserGroupList(ref info, 1, 100000, "Name", true, orgId, nameMask);
            if (groups == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (GroupDto g in groups)
            {
                SILUtility.StartTag(sb, "Group");
                SILUtility.MakeTag(sb, "ID", g.ID);
                SILUtility.MakeTag(sb, "InstID", g.InstID);
                SILUtility.MakeTag(sb, "Name", g.Name);
                SILUtility.MakeTag(sb, "Description", g.Description);
                SILUtility.EndTag(sb, "Group");
            }
            return sb.ToString();
        }
    }
}

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILUser
    {
        /// <summary>The user's organization (the users row's InstID).</summary>
        public int InstID => OrgID;
    }
}
