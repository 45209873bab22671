using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The groups of the current organization.</summary>
    public interface IUserGroupEngine
    {
        void UserGroupAdd(ref string name, ref string description, ref string newId, ref string vendorStoreName, ref string vendorGroupName);

        GroupDto UserGroupGetDetails(string groupId);

        List<GroupDto> UserGroupList(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending,
            string orgId, string reserved, string reserved2);

        List<UserDto> UserGroupListMembers(string groupId, ref OutCollectionInfo collectionInfo, int pageNum, int perPage);
    }

    public partial class SILUserGroupEngine : SILSubEngine, IUserGroupEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILUserGroupEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        internal static GroupDto GroupFromRow(System.Data.DataRow r) => new GroupDto
        {
            ID = L(r, "ID"),
            InstID = I(r, "InstID"),
            Name = S(r, "Name"),
            Description = S(r, "Description"),
            AdminFolderAccess = I(r, "AdminMemberAccess"),
        };

        /// <summary>Adds a group to the current organization; true when it was added (its ID in <paramref name="newId"/>).</summary>
        public bool UserGroupAdd(ref string name, ref string description, ref string newId, ref string vendorStoreName)
        {
            string vendorGroupName = string.Empty;
            UserGroupAdd(ref name, ref description, ref newId, ref vendorStoreName, ref vendorGroupName);
            return !string.IsNullOrEmpty(newId);
        }

        public void UserGroupAdd(ref string name, ref string description, ref string newId, ref string vendorStoreName, ref string vendorGroupName)
        {
            Engine.ClearError();
            newId = string.Empty;
            if (User.Permission < 30)
            {
                Fail(ErrUserNotFound, "Only administrators may add groups");
                return;
            }
            if (string.IsNullOrWhiteSpace(name) || name.Length > 128)
            {
                Fail(3112, "Invalid group name");
                return;
            }
            if (Count("SELECT COUNT(*) FROM groups WHERE InstID=@i AND Name=@n", P("@i", User.InstID, "@n", name)) > 0)
            {
                Fail(ErrBadValue, "A group named " + name + " already exists");
                return;
            }
            long id = Insert("groups", new Dictionary<string, object> { { "InstID", User.InstID }, { "Name", name }, { "Description", description ?? string.Empty } });
            if (id > 0)
                newId = id.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }

        public GroupDto UserGroupGetDetails(string groupId)
        {
            Engine.ClearError();
            System.Data.DataRow r = Row("SELECT * FROM groups WHERE ID=@g AND InstID=@i", P("@g", groupId ?? string.Empty, "@i", User.InstID));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrNotFound, "Group " + groupId + " was not found");
                return null;
            }
            return GroupFromRow(r);
        }

        /// <summary>The groups of the organization: the one given in orgId (019 ISILEngine.UserGroupList) for a system administrator, else the user's own.</summary>
        public List<GroupDto> UserGroupList(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending,
            string orgId, string reserved, string reserved2)
        {
            return UserGroupList(ref collectionInfo, pageNum, perPage, sortBy, sortAscending, orgId, string.Empty);
        }

        internal List<GroupDto> UserGroupList(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending,
            string orgId, string nameMask)
        {
            Engine.ClearError();
            int inst = User.InstID;
            if (User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN && int.TryParse(orgId, out int requested) && requested > 0)
                inst = requested;
            var parms = P("@i", inst);
            string from = "FROM groups WHERE InstID=@i";
            if (!string.IsNullOrEmpty(nameMask))
            {
                from += " AND Name LIKE @n";
                parms["@n"] = "%" + nameMask + "%";
            }
            var t = Page("SELECT *", from, parms, ref collectionInfo, pageNum, perPage, SortColumn(sortBy, "Name", "Name", "Description"), sortAscending);
            return t == null ? null : System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<System.Data.DataRow>(t.Rows), GroupFromRow));
        }

        public List<UserDto> UserGroupListMembers(string groupId, ref OutCollectionInfo collectionInfo, int pageNum, int perPage)
        {
            Engine.ClearError();
            if (UserGroupGetDetails(groupId) == null)
            {
                Engine.SetError(ErrUserNotFound, Engine.ErrorDescription);
                return null;
            }
            var t = Page("SELECT users.*", "FROM users INNER JOIN groupuser ON groupuser.Username=users.Username WHERE groupuser.GroupID=@g AND users.Deleted=0",
                P("@g", groupId), ref collectionInfo, pageNum, perPage, "users.LoginName", true);
            return t == null ? null : System.Linq.Enumerable.ToList(System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<System.Data.DataRow>(t.Rows), r => (UserDto)SILUser.FromRow(r)));
        }
    }
}
