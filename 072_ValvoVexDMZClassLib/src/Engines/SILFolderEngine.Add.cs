using System.Collections.Generic;
using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folder transactions of the machine interface that add folders: a folder under a parent with an owner, a virtual folder by path.</summary>
    public partial class SILFolderEngine
    {
        private static int ToInt(string value, int otherwise) =>
            int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : otherwise;

        /// <summary>
        /// Adds the folder under the parent folder (else under the folder numbered parentIdNumber)
        /// as the other FolderAdd does; a given owner (a user name) then owns it with every right.
        /// The new folder's ID, or 0.
        /// </summary>
        public int FolderAdd(string name, string newId, string folderType, string parentIdNumber, string owner, string mailbase,
            bool disableAutoDelete, SILFolder parent, bool inheritFolderUserPerms, bool notifyDelete, bool caseInsensitive,
            string inheritPermissions, bool skipDestPermsCheck)
        {
            int id = ToInt(newId, 0), type = ToInt(folderType, FolderTypes.FTYPE_DISTRIBUTION), parentNumber = ToInt(parentIdNumber, 0), inherit = ToInt(inheritPermissions, 0);
            string path = string.Empty, notes = mailbase ?? string.Empty, parentId = parent == null ? string.Empty : parent.ID.ToString(CultureInfo.InvariantCulture);
            int added = FolderAdd(name, ref id, ref type, ref parentNumber, ref path, ref notes, ref disableAutoDelete, ref parentId,
                ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, skipDestPermsCheck);
            if (added > 0 && !string.IsNullOrEmpty(owner) && owner != User.Username)
            {
                if (!Exec("UPDATE folders SET Owner=@o WHERE ID=@id", P("@o", owner, "@id", added)) ||
                    Insert("folderuser", new Dictionary<string, object> { { "InstID", User.InstID }, { "FolderID", added }, { "Username", owner }, { "GroupID", 0 }, { "Relationship", FullRights }, { "Permission", 0 } }) <= 0)
                    return 0;
                RebuildFolderPerms(added);
            }
            return added;
        }

        /// <summary>
        /// Adds a virtual folder at the path (its missing parents as plain folders) that shows the
        /// content of the target folder. The new folder's ID, or 0.
        /// </summary>
        public int FolderAddVirtualByPath(string path, string targetFolderId, int inheritPermissions)
        {
            SILFolder target = FolderGetDetails(ToInt(targetFolderId, 0));
            if (target == null)
                return 0;
            List<string> ids = new List<string>(), paths = new List<string>();
            int id = FolderAddByPath(path, true, inheritPermissions, ref ids, ref paths, false, false);
            if (id == 0)
                return 0;
            if (!Exec("UPDATE folders SET FolderType=@t, LinkID=@l WHERE ID=@id", P("@t", (int)FolderType.SUBFOLDER_LINKED, "@l", target.ID, "@id", id)))
                return 0;
            return id;
        }
    }
}
