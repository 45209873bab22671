using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib.Folders;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Folder operations of the request handlers. Who may do what in a folder is kept in two
    /// tables: folderuser holds the access entries (a user or a group and its relationship bits),
    /// folderperms the rights each user ends up with (one row per folder and user), a cache of the
    /// users acting now (folderperminfo; 024 TableCleanup drops the others') that the current user's
    /// listings join.
    /// </summary>
    public partial class SILFolderEngine : SILSubEngine, IFolderEngine
    {
        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        /// <summary>Every right of the folder relationship: what the owner and administrators have.</summary>
        public const long FullRights = (1L << 0) | (1L << 1) | (1L << 2) | (1L << 3) | (1L << 11) | (1L << 13) |
                                       (1L << 20) | (1L << 21) | (1L << 22) | (1L << 23) | (1L << 24) | (1L << 25);

        private bool IsAdminOf(int instId) => User.InstID == instId && User.Permission >= (int)UserPermissionType.Admin;

        /// <summary>The current user's rights on the folder: full for its owner and the organization's administrators.</summary>
        private long RightsOn(SILFolder folder)
        {
            if (IsAdminOf(folder.InstID) || folder.Owner == User.Username)
                return FullRights;
            string perm = Value("SELECT Permission FROM folderperms WHERE ID=@f AND Username=@u", P("@f", folder.ID, "@u", User.Username));
            return long.TryParse(perm, out long p) ? p : -1;
        }

        private bool Has(long rights, int bit) => rights >= 0 && SILUtility.BitIsSet(rights, bit);

        /// <summary>The folder if it exists and the current user may see it (error 2020 / 2010 otherwise).</summary>
        private SILFolder Visible(int folderId)
        {
            DataRow r = Row("SELECT * FROM folders WHERE ID=@f", P("@f", folderId));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrFolderNotFound, "Folder " + folderId + " was not found");
                return null;
            }
            SILFolder folder = SILFolder.FromRow(r);
            long rights = RightsOn(folder);
            if (rights < 0 || folder.InstID != User.InstID)
            {
                Fail(ErrForbidden, "No access to folder " + folderId);
                return null;
            }
            folder.Relationship = rights;
            return folder;
        }

        public SILFolder FolderGetDetails(int folderId, string pathHash = "")
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder != null)
                folder.PathHash = pathHash ?? string.Empty;
            return folder;
        }

        /// <summary>Shared: another user or a group has an access entry on the folder.</summary>
        public bool IsFolderShared(int folderId)
        {
            return Count("SELECT COUNT(*) FROM folderuser WHERE FolderID=@f AND (GroupID<>0 OR Username<>@u)", P("@f", folderId, "@u", User.Username)) > 0;
        }

        private static readonly string[] FolderSortColumns = { "Name", "FolderPath", "CreateStamp", "LastContentActivityStamp", "FolderType" };

        private string VisibleFrom(Dictionary<string, object> parms)
        {
            parms["@inst"] = User.InstID;
            if (User.Permission >= (int)UserPermissionType.Admin)
                return "FROM folders LEFT JOIN folderperms ON folderperms.ID=folders.ID AND folderperms.Username=@me WHERE folders.InstID=@inst AND folders.FolderType NOT IN (" + FolderTypes.FTYPE_ORGROOT + "," + FolderTypes.FTYPE_MAILBOX + ")";
            return "FROM folders INNER JOIN folderperms ON folderperms.ID=folders.ID AND folderperms.Username=@me WHERE folders.InstID=@inst AND folders.FolderType<>" + FolderTypes.FTYPE_MAILBOX;
        }

        private List<SILFolder> ToFolders(DataTable t)
        {
            if (t == null)
                return null;
            var list = new List<SILFolder>();
            foreach (DataRow r in t.Rows)
            {
                SILFolder f = SILFolder.FromRow(r);
                f.Relationship = IsAdminOf(f.InstID) || f.Owner == User.Username ? FullRights : f.Relationship;
                list.Add(f);
            }
            return list;
        }

        public IEnumerable<SILFolder> FolderListSummary(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy,
            bool sortAscending, string orgId, string nameMask, string pathMask, string[] sharedTo, bool reserved, bool reserved2)
        {
            Engine.ClearError();
            var parms = P("@me", User.Username);
            string from = VisibleFrom(parms);
            // A system administrator lists the organization it names (the 056 SDK's FolderListFoldersAll(OrgID)).
            if (User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN && int.TryParse(orgId, out int requested) && requested > 0)
                parms["@inst"] = requested;
            if (!string.IsNullOrEmpty(nameMask))
            {
                from += " AND folders.Name LIKE @name";
                parms["@name"] = "%" + nameMask + "%";
            }
            if (!string.IsNullOrEmpty(pathMask))
            {
                from += " AND folders.FolderPath LIKE @path";
                parms["@path"] = "%" + pathMask + "%";
            }
            if (sharedTo != null && sharedTo.Length > 0)
            {
                from += " AND EXISTS (SELECT 1 FROM folderuser WHERE folderuser.FolderID=folders.ID AND folderuser.Username IN (" + string.Join(",", sharedTo.Select((u, i) => "@shared" + i)) + "))";
                for (int i = 0; i < sharedTo.Length; i++)
                    parms["@shared" + i] = sharedTo[i];
            }
            string sort = "folders." + SortColumn(sortBy, "FolderPath", FolderSortColumns);
            return ToFolders(Page("SELECT folders.*, folderperms.Permission", from, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending));
        }

        public List<SILFolder> SubFolderListSummary(int folderId, int pageNum, int perPage, OutCollectionInfo collectionInfo,
            string sortBy, bool sortAscending, string nameMask = "")
        {
            Engine.ClearError();
            if (Visible(folderId) == null)
                return null;
            var parms = P("@me", User.Username, "@parent", folderId);
            string from = VisibleFrom(parms) + " AND folders.ParentID=@parent";
            if (!string.IsNullOrEmpty(nameMask))
            {
                from += " AND folders.Name LIKE @name";
                parms["@name"] = "%" + nameMask + "%";
            }
            string sort = "folders." + SortColumn(sortBy, "Name", FolderSortColumns);
            return ToFolders(Page("SELECT folders.*, folderperms.Permission", from, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending));
        }

        public IEnumerable<SILFile> FolderListFilesIn(int folderId, string pathHash, ref OutCollectionInfo collectionInfo, int pageNum,
            int perPage, string sortBy, bool sortAscending, bool newOnly, string nameMask)
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder == null)
                return null;
            if (!Has(folder.Relationship, 22))
            {
                Fail(ErrForbidden, "Not allowed to list the files of folder " + folderId);
                return null;
            }
            var parms = P("@f", folder.IsVirtual() ? folder.LinkID : folderId, "@me", User.Username);
            string from = "FROM files LEFT JOIN users ON users.Username=files.UploadUsername WHERE files.FolderID=@f AND files.Deleted=0";
            if (newOnly)
                from += " AND EXISTS (SELECT 1 FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me)";
            if (!string.IsNullOrEmpty(nameMask))
            {
                from += " AND files.OriginalFilename LIKE @name";
                parms["@name"] = "%" + nameMask + "%";
            }
            string sort = "files." + SortColumn(sortBy, "OriginalFilename", "OriginalFilename", "FileSize", "UploadStamp", "UploadUsername");
            DataTable t = Page("SELECT files.*, users.RealName AS UploadUserRealname", from, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => SILFile.FromRow(r, folder.FolderPath)).ToList();
        }

        public int FolderAdd(string name, ref int newId, ref int folderType, ref int parentIdNumber, ref string folderPath,
            ref string mailbase, ref bool disableAutoDelete, ref string parentId, ref bool inheritFolderUserPerms,
            ref bool notifyDelete, ref bool caseInsensitive, ref int inheritPermissions, bool skipDestPermsCheck)
        {
            Engine.ClearError();
            if (string.IsNullOrWhiteSpace(name) || name.IndexOfAny(new[] { '/', '\\', '*', '?', ':', '"', '<', '>', '|' }) >= 0)
            {
                Fail(ErrNameInvalid, "Invalid folder name '" + name + "'");
                return 0;
            }
            if (!int.TryParse(parentId, out int parent))
                parent = parentIdNumber;
            // Parent "0" (039 ArchiveMessages' Packages folder) is the top of the organization: its root folder.
            if (parent == 0)
                int.TryParse(FolderAddRoot(), out parent);
            SILFolder parentFolder = Visible(parent);
            if (parentFolder == null)
                return 0;
            if (!skipDestPermsCheck && !Has(parentFolder.Relationship, 2))
            {
                Fail(ErrForbidden, "Not allowed to add subfolders to folder " + parent);
                return 0;
            }
            if (Count("SELECT COUNT(*) FROM folders WHERE ParentID=@p AND Name=@n", P("@p", parent, "@n", name)) > 0)
            {
                Fail(ErrAlreadyExists, "A folder named " + name + " already exists there");
                return 0;
            }
            int id = int.Parse(FolderNewID(), CultureInfo.InvariantCulture);
            string path = (parentFolder.FolderPath == "/" ? string.Empty : parentFolder.FolderPath) + "/" + name;
            int inherit = inheritFolderUserPerms && inheritPermissions != 0 ? (parentFolder.ParentInheritRights != 0 ? parentFolder.ParentInheritRights : parent) : 0;
            if (!Exec("INSERT INTO folders (ID, InstID, ParentID, Name, Description, FolderPath, FolderType, SystemType, Owner, CreateStamp, LastChangeStamp, LastContentActivityStamp, ParentInheritRights, AllowFileOverwrite, EnforceUniqueFilenames) " +
                      "VALUES (@id, @inst, @p, @n, '', @path, @type, 0, @owner, @now, @now, @now, @inherit, @ow, @uq)",
                    P("@id", id, "@inst", parentFolder.InstID, "@p", parent, "@n", name, "@path", path, "@type", folderType,
                      "@owner", User.Username, "@now", Now, "@inherit", inherit, "@ow", 1, "@uq", 0)))
                return 0;
            // The new folder takes over the access entries of its parent, and its creator owns it.
            if (inherit != 0)
                Exec("INSERT INTO folderuser (InstID, FolderID, Username, GroupID, Relationship, Permission) SELECT InstID, @id, Username, GroupID, Relationship, Permission FROM folderuser WHERE FolderID=@p",
                    P("@id", id, "@p", parent));
            if (Count("SELECT COUNT(*) FROM folderuser WHERE FolderID=@id AND Username=@me", P("@id", id, "@me", User.Username)) == 0)
                Insert("folderuser", new Dictionary<string, object> { { "InstID", parentFolder.InstID }, { "FolderID", id }, { "Username", User.Username }, { "GroupID", 0 }, { "Relationship", FullRights }, { "Permission", 0 } });
            RebuildFolderPerms(id);
            FolderFSCreateFolder(parentFolder.InstID, id);
            newId = id;
            folderPath = path;
            return id;
        }

        /// <summary>Writes the folder's folderperms rows again from its access entries (group entries for each member).</summary>
        internal void RebuildFolderPerms(int folderId)
        {
            DataRow f = Row("SELECT FolderPath FROM folders WHERE ID=@f", P("@f", folderId));
            if (f == null)
                return;
            Exec("DELETE FROM folderperms WHERE ID=@f", P("@f", folderId));
            Exec("INSERT INTO folderperms (ID, Username, FolderPath, Permission, Entry) SELECT entries.ID, entries.Username, @path, entries.Permission, 0 FROM " +
                 EntryRights("@f", "entries") + " WHERE COALESCE(entries.Username, '')<>''", P("@f", folderId, "@path", S(f, "FolderPath")));
            // folderperms is a per-user cache that 024 TableCleanup empties for users without a folderperminfo
            // row: such users get one, marked to be rebuilt whole when they next act (RebuildUserFolderPerms).
            Exec("INSERT INTO folderperminfo (InstID, Username, EntryType, ClearFolderPerms) SELECT DISTINCT users.InstID, users.Username, @t, 1 FROM folderperms " +
                 "INNER JOIN users ON users.Username=folderperms.Username LEFT JOIN folderperminfo ON folderperminfo.Username=folderperms.Username " +
                 "WHERE folderperms.ID=@f AND folderperminfo.Username IS NULL", P("@f", folderId, "@t", (int)EntryType.User));
        }

        /// <summary>
        /// Writes the user's folderperms rows again from the access entries (the user's own and those of
        /// the groups it belongs to) when it has no folderperminfo row (024 TableCleanup dropped its cache)
        /// or the row is marked ClearFolderPerms, and marks its cache current.
        /// </summary>
        internal void RebuildUserFolderPerms(string username, int instId)
        {
            DataRow info = Row("SELECT ClearFolderPerms FROM folderperminfo WHERE Username=@u AND EntryType=@t", P("@u", username, "@t", (int)EntryType.User));
            if (info != null && I(info, "ClearFolderPerms") == 0)
                return;
            Exec("DELETE FROM folderperms WHERE Username=@u", P("@u", username));
            Exec("INSERT INTO folderperms (ID, Username, FolderPath, Permission, Entry) SELECT folders.ID, @u, folders.FolderPath, BIT_OR(folderuser.Relationship), 0 " +
                 "FROM folderuser INNER JOIN folders ON folders.ID=folderuser.FolderID WHERE (folderuser.GroupID=0 AND folderuser.Username=@u) OR " +
                 "(folderuser.GroupID<>0 AND folderuser.GroupID IN (SELECT GroupID FROM groupuser WHERE Username=@u)) GROUP BY folders.ID, folders.FolderPath", P("@u", username));
            if (info == null)
                Exec("INSERT INTO folderperminfo (InstID, Username, EntryType, ClearFolderPerms) VALUES (@i, @u, @t, 0)", P("@i", instId, "@u", username, "@t", (int)EntryType.User));
            else
                Exec("UPDATE folderperminfo SET ClearFolderPerms=0, RemoveStamp=NULL WHERE Username=@u AND EntryType=@t", P("@u", username, "@t", (int)EntryType.User));
        }

        /// <summary>
        /// The rights every user has on the folder of the parameter, from its access entries (group entries
        /// for each member), which RebuildFolderPerms writes into folderperms, as a table named folderperms (ID, Username,
        /// Permission), or the alias given: folderperms itself holds only the rights of users acting now.
        /// </summary>
        internal static string EntryRights(string folderParam, string alias = "folderperms") =>
            "(SELECT folderuser.FolderID AS ID, IF(folderuser.GroupID<>0, groupuser.Username, folderuser.Username) AS Username, BIT_OR(folderuser.Relationship) AS Permission " +
            "FROM folderuser LEFT JOIN groupuser ON folderuser.GroupID<>0 AND groupuser.GroupID=folderuser.GroupID WHERE folderuser.FolderID=" + folderParam + " GROUP BY 1, 2) AS " + alias;

        private List<int> SubtreeIds(int folderId)
        {
            var ids = new List<int> { folderId };
            for (int i = 0; i < ids.Count; i++)
            {
                DataTable t = Rows("SELECT ID FROM folders WHERE ParentID=@p", P("@p", ids[i]));
                if (t != null)
                    ids.AddRange(t.Rows.Cast<DataRow>().Select(r => I(r, "ID")));
            }
            return ids;
        }

        bool IFolderEngine.FolderDelete(int folderId, bool audit, ref List<string> folderIdList, ref List<string> folderTypeList, bool clearFolderPerms)
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder == null)
                return false;
            if (!Has(folder.Relationship, 11) || folder.ParentID == 0)
                return Fail(ErrForbidden, "Not allowed to delete folder " + folderId);
            List<int> ids = SubtreeIds(folderId);
            string idList = string.Join(",", ids);
            if (!Exec("UPDATE files SET Deleted=1 WHERE FolderID IN (" + idList + ")") ||
                !Exec("DELETE FROM folderuser WHERE FolderID IN (" + idList + ")") ||
                !Exec("DELETE FROM folderperms WHERE ID IN (" + idList + ")") ||
                !Exec("DELETE FROM folders WHERE ID IN (" + idList + ")"))
                return false;
            foreach (int id in ids)
            {
                string dir = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, folder.InstID.ToString(CultureInfo.InvariantCulture), id.ToString(CultureInfo.InvariantCulture));
                try
                {
                    if (Directory.Exists(dir))
                        Directory.Delete(dir, true);
                }
                catch (IOException)
                {
                }
            }
            folderIdList = ids.Select(i => i.ToString(CultureInfo.InvariantCulture)).ToList();
            if (audit)
                Engine.LogAuditLong(AuditLogActions.Folder.Delete, folder.InstID, User.Username, folderId, folder.FolderPath, 0, string.Empty, string.Empty, string.Empty, User.IPAddress, 0);
            return true;
        }

        private SILFolder Destination(string destinationFolderId)
        {
            if (!int.TryParse(destinationFolderId, out int dest))
            {
                Fail(ErrInvalidId, "Invalid folder ID " + destinationFolderId);
                return null;
            }
            SILFolder d = Visible(dest);
            if (d != null && !Has(d.Relationship, 2))
            {
                Fail(ErrForbidden, "Not allowed to add subfolders to folder " + dest);
                return null;
            }
            return d;
        }

        /// <summary>Copies a folder with its files and subfolders under the destination; returns the new folder's ID (0 on failure).</summary>
        public int FolderCopy(string folderId, string destinationFolderId)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, out int id))
            {
                Fail(ErrInvalidId, "Invalid folder ID " + folderId);
                return 0;
            }
            SILFolder source = Visible(id);
            if (source == null)
                return 0;
            SILFolder dest = Destination(destinationFolderId);
            if (dest == null)
                return 0;
            if (SubtreeIds(id).Contains(dest.ID))
            {
                Fail(ErrBadValue, "A folder cannot be copied into itself");
                return 0;
            }
            return CopyTree(source, dest);
        }

        private int CopyTree(SILFolder source, SILFolder dest)
        {
            int newId = 0, type = source.FolderType, parentNumber = dest.ID, inherit = 1;
            string path = string.Empty, mailbase = string.Empty, parent = dest.ID.ToString(CultureInfo.InvariantCulture);
            bool disableAutoDelete = true, inheritFolderUserPerms = true, notifyDelete = false, caseInsensitive = false;
            if (FolderAdd(source.Name, ref newId, ref type, ref parentNumber, ref path, ref mailbase, ref disableAutoDelete, ref parent, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, false) == 0)
                return 0;
            SILFolder copy = Visible(newId);
            DataTable files = Rows("SELECT ID FROM files WHERE FolderID=@f AND Deleted=0", P("@f", source.ID));
            if (files != null)
                foreach (DataRow r in files.Rows)
                    Engine.fileEngine.CopyFileRow(S(r, "ID"), copy);
            DataTable subs = Rows("SELECT * FROM folders WHERE ParentID=@p", P("@p", source.ID));
            if (subs != null)
                foreach (DataRow r in subs.Rows)
                    CopyTree(SILFolder.FromRow(r), copy);
            Engine.ClearError();
            return newId;
        }

        public bool FolderMove(string folderId, string destinationFolderId)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            SILFolder folder = Visible(id);
            if (folder == null)
                return false;
            if (!Has(folder.Relationship, 11))
                return Fail(ErrForbidden, "Not allowed to move folder " + id);
            SILFolder dest = Destination(destinationFolderId);
            if (dest == null)
                return false;
            if (SubtreeIds(id).Contains(dest.ID))
                return Fail(ErrBadValue, "A folder cannot be moved into itself");
            if (Count("SELECT COUNT(*) FROM folders WHERE ParentID=@p AND Name=@n", P("@p", dest.ID, "@n", folder.Name)) > 0)
                return Fail(ErrAlreadyExists, "A folder named " + folder.Name + " already exists there");
            if (!Exec("UPDATE folders SET ParentID=@p, LastChangeStamp=@now WHERE ID=@id", P("@p", dest.ID, "@now", Now, "@id", id)))
                return false;
            return RepathTree(id, (dest.FolderPath == "/" ? string.Empty : dest.FolderPath) + "/" + folder.Name);
        }

        private bool RepathTree(int folderId, string path)
        {
            if (!Exec("UPDATE folders SET FolderPath=@path WHERE ID=@id", P("@path", path, "@id", folderId)) ||
                !Exec("UPDATE folderperms SET FolderPath=@path WHERE ID=@id", P("@path", path, "@id", folderId)))
                return false;
            DataTable subs = Rows("SELECT ID, Name FROM folders WHERE ParentID=@p", P("@p", folderId));
            return subs != null && subs.Rows.Cast<DataRow>().All(r => RepathTree(I(r, "ID"), path + "/" + S(r, "Name")));
        }

        public bool FolderChangeKeys(int folderId, string name, string description, bool audit)
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder == null)
                return false;
            if (!Has(folder.Relationship, 13))
                return Fail(ErrForbidden, "Not allowed to change folder " + folderId);
            if (!string.IsNullOrEmpty(name) && name != folder.Name)
            {
                if (name.IndexOfAny(new[] { '/', '\\', '*', '?', ':', '"', '<', '>', '|' }) >= 0)
                    return Fail(ErrNameInvalid, "Invalid folder name '" + name + "'");
                if (Count("SELECT COUNT(*) FROM folders WHERE ParentID=@p AND Name=@n", P("@p", folder.ParentID, "@n", name)) > 0)
                    return Fail(ErrAlreadyExists, "A folder named " + name + " already exists there");
                if (!Exec("UPDATE folders SET Name=@n WHERE ID=@id", P("@n", name, "@id", folderId)))
                    return false;
                string parentPath = folder.FolderPath.Substring(0, Math.Max(0, folder.FolderPath.LastIndexOf('/')));
                if (!RepathTree(folderId, parentPath + "/" + name))
                    return false;
            }
            if (description != null)
                return Exec("UPDATE folders SET Description=@d, LastChangeStamp=@now WHERE ID=@id", P("@d", description, "@now", Now, "@id", folderId));
            return true;
        }

        public bool FolderChangeParentInheritRights(string folderId, string pathHash, bool inherit, bool audit)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            SILFolder folder = Visible(id);
            if (folder == null)
                return false;
            if (!Has(folder.Relationship, 13))
                return Fail(ErrForbidden, "Not allowed to change folder " + id);
            int value = 0;
            if (inherit)
            {
                DataRow parent = Row("SELECT ID, ParentInheritRights FROM folders WHERE ID=@p", P("@p", folder.ParentID));
                value = parent == null ? 0 : (I(parent, "ParentInheritRights") != 0 ? I(parent, "ParentInheritRights") : I(parent, "ID"));
            }
            return Exec("UPDATE folders SET ParentInheritRights=@v WHERE ID=@id", P("@v", value, "@id", id));
        }

        #region Settings

        private SILFolder ForSettings(int folderId)
        {
            SILFolder folder = Visible(folderId);
            if (folder != null && !Has(folder.Relationship, 13))
            {
                Fail(ErrForbidden, "Not allowed to change the settings of folder " + folderId);
                return null;
            }
            return folder;
        }

        private bool SetColumns(int folderId, Dictionary<string, object> values)
        {
            var parms = new Dictionary<string, object> { { "@id", folderId } };
            var sets = new List<string>();
            int i = 0;
            foreach (var kv in values)
            {
                sets.Add(kv.Key + "=@s" + i);
                parms["@s" + i++] = kv.Value;
            }
            return Exec("UPDATE folders SET " + string.Join(",", sets) + " WHERE ID=@id", parms);
        }

        public FolderFileMasksSettingsDto GetFolderFileMasksSettings(int folderId, string pathHash)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return null;
            DataRow r = Row("SELECT FileMasks, FileMaskRule FROM folders WHERE ID=@id", P("@id", folderId));
            if (r == null)
                return null;
            string masks = S(r, "FileMasks");
            return new FolderFileMasksSettingsDto
            {
                Rule = (FileMaskMatchingRuleEnum)I(r, "FileMaskRule"),
                Masks = masks.Length == 0 ? new string[0] : masks.Split(','),
            };
        }

        public bool FolderChangeAllowedMasks(int folderId, string pathHash, ref string masks, FileMaskMatchingRuleEnum rule, bool audit)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return false;
            masks = string.Join(",", (masks ?? string.Empty).Split(',').Select(m => m.Trim()).Where(m => m.Length > 0));
            return SetColumns(folderId, new Dictionary<string, object> { { "FileMasks", masks }, { "FileMaskRule", (int)rule } });
        }

        public FolderMaintenanceSettingsDto GetFolderMaintenanceSettings(int folderId, string pathHash)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return null;
            DataRow r = Row("SELECT CleanType, CleanTime, SubfolderCleanTime, NewTime, Quota, QuotaLevel, QuotaAppliesToSubs FROM folders WHERE ID=@id", P("@id", folderId));
            if (r == null)
                return null;
            return new FolderMaintenanceSettingsDto
            {
                DisplayNewFilesForDays = I(r, "NewTime"),
                FolderCleanup = new FolderCleanup { IsCleanupEnabled = I(r, "CleanType") != 0, DeleteOldFilesAfterDays = I(r, "CleanTime"), DeleteEmptySubfoldersAfterDays = I(r, "SubfolderCleanTime") },
                FolderQuota = new FolderQuota { Quota = L(r, "Quota"), QuotaLevel = (QuotaLevel)I(r, "QuotaLevel"), ApplyToFilesInSubfolders = I(r, "QuotaAppliesToSubs") != 0 },
            };
        }

        public bool FolderChangeMaintenanceSettings(int folderId, string pathHash, string cleanType, string cleanTime,
            string subfolderCleanTime, string newTime, string quota, string quotaLevel, string quotaAppliesToSubfolders)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return false;
            if (!int.TryParse(cleanType, out int ct) || !int.TryParse(cleanTime, out int cti) || !int.TryParse(subfolderCleanTime, out int sct) ||
                !int.TryParse(newTime, out int nt) || !long.TryParse(quota, out long q) || cti < 0 || sct < 0 || nt < 0 || q < 0)
                return Fail(ErrBadValue, "Invalid maintenance settings");
            if (!Enum.TryParse(quotaLevel, out QuotaLevel level))
                return Fail(ErrBadValue, "Invalid quota level " + quotaLevel);
            return SetColumns(folderId, new Dictionary<string, object>
            {
                { "CleanType", ct }, { "CleanTime", cti }, { "SubfolderCleanTime", sct }, { "NewTime", nt }, { "Quota", q },
                { "QuotaLevel", (int)level }, { "QuotaAppliesToSubs", SILUtility.StrToBool(quotaAppliesToSubfolders) ? 1 : 0 },
            });
        }

        public FolderNotificationSettingsDto GetFolderNoteSettings(int folderId, string pathHash)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return null;
            DataRow r = Row("SELECT * FROM folders WHERE ID=@id", P("@id", folderId));
            if (r == null)
                return null;
            return new FolderNotificationSettingsDto
            {
                UploadConfirmationToSenderType = (FolderNotificationType)I(r, "SenderReminderType"),
                UploadConfirmationToSenderTime = I(r, "SenderReminderTime"),
                NewFileAlertToRecipientType = (FolderNotificationType)I(r, "RecipientReminderType"),
                NewFileAlertToRecipientTime = I(r, "RecipientReminderTime"),
                DeliveryReceiptToSender = (FolderNotificationType)I(r, "DeliveryReceipt"),
                AlertSenderFileIsNotDownloadedTimeType = (FolderNotificationType)I(r, "NoDownloadNotificationType"),
                AlertSenderFileIsNotDownloadedTime = I(r, "NoDownloadNotificationTime"),
                NotificationStyle = (FolderNotificationStyleType)I(r, "NotificationStyle"),
            };
        }

        public bool FolderChangeNoteSettings(int folderId, string pathHash, FolderNotificationType senderType, int senderTime,
            FolderNotificationType recipientType, int recipientTime, FolderNotificationType deliveryReceipt,
            FolderNotificationType noDownloadType, int noDownloadTime, FolderNotificationStyleType style, bool audit, ref int folderLevel)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return false;
            return SetColumns(folderId, new Dictionary<string, object>
            {
                { "SenderReminderType", (int)senderType }, { "SenderReminderTime", senderTime }, { "RecipientReminderType", (int)recipientType },
                { "RecipientReminderTime", recipientTime }, { "DeliveryReceipt", (int)deliveryReceipt }, { "NoDownloadNotificationType", (int)noDownloadType },
                { "NoDownloadNotificationTime", noDownloadTime }, { "NotificationStyle", (int)style },
            });
        }

        public bool FolderChangeMiscellaneousSettings(int folderId, string pathHash, bool hideHistory, bool thumbnails,
            bool enforceUniqueFilenames, bool allowFileOverwrite, ref int customSortField)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return false;
            return SetColumns(folderId, new Dictionary<string, object>
            {
                { "HideHistory", hideHistory ? 1 : 0 }, { "Thumbnail", thumbnails ? 1 : 0 }, { "EnforceUniqueFilenames", enforceUniqueFilenames ? 1 : 0 },
                { "AllowFileOverwrite", allowFileOverwrite ? 1 : 0 }, { "CustomSortField", customSortField },
            });
        }

        public bool FolderChangeFileFolderNameRestrictions(int folderId, string pathHash, FolderCharSetType charSet, string customCharSet,
            bool replaceIllegalCharacters, string replacementValue, bool audit)
        {
            Engine.ClearError();
            if (ForSettings(folderId) == null)
                return false;
            if (replaceIllegalCharacters && string.IsNullOrEmpty(replacementValue))
                return Fail(ErrBadValue, "A replacement value is needed to replace illegal characters");
            return SetColumns(folderId, new Dictionary<string, object>
            {
                { "CharSet", (int)charSet }, { "CustomCharSet", customCharSet ?? string.Empty }, { "ReplaceIllegalChars", replaceIllegalCharacters ? 1 : 0 },
                { "ReplacementValue", replacementValue ?? string.Empty },
            });
        }

        #endregion

        #region Access entries

        private SILFolder ForSharing(int folderId)
        {
            SILFolder folder = Visible(folderId);
            if (folder != null && !Has(folder.Relationship, 24) && !Has(folder.Relationship, 25))
            {
                Fail(ErrForbidden, "Not allowed to share folder " + folderId);
                return null;
            }
            return folder;
        }

        public bool FolderUserAdd(string folderId, string userId, int permissions, OverrideBehaviourType overrideFlag, bool reserved,
            bool audit, bool overwrite, bool sendPassword, string tempPassword, string notificationMessage, int sharePermissions)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            SILFolder folder = ForSharing(id);
            if (folder == null)
                return false;
            DataRow user = Row("SELECT Username, InstID FROM users WHERE Username=@u AND Deleted=0", P("@u", userId ?? string.Empty));
            if (user == null || I(user, "InstID") != folder.InstID)
                return Fail(ErrUserNotFound, "User " + userId + " was not found");
            return SetEntry(folder, "Username=@who AND GroupID=0", userId, 0, permissions, sharePermissions, overwrite);
        }

        public bool FolderUserGroupAdd(string folderId, string pathHash, string groupId, ref int permissions, bool audit, bool overwrite,
            string notificationMessage, int sharePermissions)
        {
            Engine.ClearError();
            if (!int.TryParse(folderId, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            SILFolder folder = ForSharing(id);
            if (folder == null)
                return false;
            if (!long.TryParse(groupId, out long gid) || Count("SELECT COUNT(*) FROM groups WHERE ID=@g AND InstID=@i", P("@g", gid, "@i", folder.InstID)) == 0)
                return Fail(ErrNotFound, "Group " + groupId + " was not found");
            return SetEntry(folder, "GroupID=@who", string.Empty, gid, permissions, sharePermissions, overwrite);
        }

        private bool SetEntry(SILFolder folder, string match, string username, long groupId, long permissions, long sharePermissions, bool overwrite)
        {
            object who = groupId != 0 ? (object)groupId : username;
            DataRow existing = Row("SELECT ID, Relationship FROM folderuser WHERE FolderID=@f AND " + match, P("@f", folder.ID, "@who", who));
            bool ok;
            if (existing != null)
            {
                long rel = overwrite ? permissions : L(existing, "Relationship") | permissions;
                ok = Exec("UPDATE folderuser SET Relationship=@r, Permission=@p WHERE ID=@id", P("@r", rel, "@p", sharePermissions, "@id", L(existing, "ID")));
            }
            else
                ok = Insert("folderuser", new Dictionary<string, object> { { "InstID", folder.InstID }, { "FolderID", folder.ID }, { "Username", username }, { "GroupID", groupId }, { "Relationship", permissions }, { "Permission", sharePermissions } }) > 0;
            if (ok)
                RebuildFolderPerms(folder.ID);
            return ok;
        }

        /// <summary>Gives a group rights on a folder, added to the rights it has (the form without notification or share permissions).</summary>
        public bool FolderUserGroupAdd(string folderId, string groupId, ref int permissions, bool recurse, bool audit)
        {
            return FolderUserGroupAdd(folderId, string.Empty, groupId, ref permissions, audit, false, string.Empty, 0);
        }

        /// <summary>Gives a user rights on a folder, added to the rights it has, or with <paramref name="remove"/> takes the user's entry away.</summary>
        public bool FolderUserAdd(string folderId, ref string userId, ref int permissions, string clickToken, bool remove, bool download, bool audit)
        {
            if (remove)
                return int.TryParse(folderId, out int id) ? FolderUserDelete(id, userId, "user") : Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            return FolderUserAdd(folderId, userId, permissions, default(OverrideBehaviourType), false, audit, false, false, string.Empty, string.Empty, 0);
        }

        /// <summary>
        /// Makes sure every folder of a path ("/Distribution/a/b/") exists in the current
        /// organization, adding the missing ones below the organization's root (as home folders when
        /// the path starts with "Home", else as distribution folders). Returns the ID of the last
        /// folder, or 0 (see ErrorDescription); with <paramref name="failIfExists"/> an existing last
        /// folder is an error. The IDs and paths of added folders are appended to the lists.
        /// </summary>
        public int FolderAddByPath(string path, bool failIfExists, int inheritPermissions, ref List<string> addedIds, ref List<string> addedPaths,
            bool notifyDelete, bool caseInsensitive)
        {
            Engine.ClearError();
            string[] names = (path ?? string.Empty).Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);
            string root = Value("SELECT ID FROM folders WHERE InstID=@i AND ParentID=0 AND FolderType=@t", P("@i", User.InstID, "@t", FolderTypes.FTYPE_ORGROOT));
            if (names.Length == 0 || string.IsNullOrEmpty(root))
            {
                Fail(ErrFolderNotFound, "No folder path " + path + " in organization " + User.InstID);
                return 0;
            }
            int folderType = names[0] == "Home" ? FolderTypes.FTYPE_HOME : FolderTypes.FTYPE_DISTRIBUTION;
            int parent = int.Parse(root, CultureInfo.InvariantCulture);
            for (int i = 0; i < names.Length; i++)
            {
                string existing = Value("SELECT ID FROM folders WHERE ParentID=@p AND Name=@n", P("@p", parent, "@n", names[i]));
                if (!string.IsNullOrEmpty(existing))
                {
                    if (failIfExists && i == names.Length - 1)
                    {
                        Fail(ErrAlreadyExists, "Folder " + path + " already exists");
                        return 0;
                    }
                    parent = int.Parse(existing, CultureInfo.InvariantCulture);
                    continue;
                }
                int newId = 0, type = folderType, parentNumber = parent, inherit = inheritPermissions;
                string folderPath = string.Empty, mailbase = string.Empty, parentId = parent.ToString(CultureInfo.InvariantCulture);
                bool disableAutoDelete = false, inheritUserPerms = inheritPermissions != 0, notify = notifyDelete, noCase = caseInsensitive;
                if (FolderAdd(names[i], ref newId, ref type, ref parentNumber, ref folderPath, ref mailbase, ref disableAutoDelete, ref parentId,
                        ref inheritUserPerms, ref notify, ref noCase, ref inherit, true) == 0)
                    return 0;
                parent = newId;
                addedIds?.Add(newId.ToString(CultureInfo.InvariantCulture));
                addedPaths?.Add(folderPath);
            }
            return parent;
        }

        public bool FolderUserDelete(int folderId, string entityId, string entityType)
        {
            Engine.ClearError();
            SILFolder folder = ForSharing(folderId);
            if (folder == null)
                return false;
            string match = entityType == "group" ? "GroupID=@who" : "Username=@who AND GroupID=0";
            if (Count("SELECT COUNT(*) FROM folderuser WHERE FolderID=@f AND " + match, P("@f", folderId, "@who", entityId ?? string.Empty)) == 0)
                return Fail(ErrNotFound, "No access entry for " + entityId + " on folder " + folderId);
            if (!Exec("DELETE FROM folderuser WHERE FolderID=@f AND " + match, P("@f", folderId, "@who", entityId)))
                return false;
            RebuildFolderPerms(folderId);
            return true;
        }

        private const string EntrySelect = "SELECT folderuser.*, users.LoginName, users.RealName, users.Status, users.Permission AS UserPermission, groups.Name AS GroupName FROM folderuser " +
                                           "LEFT JOIN users ON folderuser.GroupID=0 AND users.Username=folderuser.Username LEFT JOIN groups ON groups.ID=folderuser.GroupID ";

        private FolderAclEntry EntryFromRow(DataRow r, SILFolder folder)
        {
            bool isGroup = L(r, "GroupID") != 0;
            long rel = L(r, "Relationship");
            return new FolderAclEntry
            {
                Type = isGroup ? FolderAclEntryTypeEnum.Group : FolderAclEntryTypeEnum.User,
                Id = isGroup ? S(r, "GroupID") : S(r, "Username"),
                Name = isGroup ? S(r, "GroupName") : S(r, "RealName"),
                LoginName = isGroup ? string.Empty : S(r, "LoginName"),
                Status = isGroup ? string.Empty : S(r, "Status"),
                UserPermission = isGroup ? UserPermissionType.Anonymous : (UserPermissionType)I(r, "UserPermission"),
                IsEditable = true,
                IsDeletable = S(r, "Username") != folder.Owner,
                Relationship = rel.ToString(CultureInfo.InvariantCulture),
                AllowedSharingRelationships = S(r, "Permission"),
                Permissions = new FolderRelationshipAclPermissions(rel, L(r, "Permission")),
            };
        }

        public FolderAclEntry FolderUserGetEntryDetails(int folderId, string entityId, FolderAclEntryTypeEnum entityType)
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder == null)
                return null;
            string match = entityType == FolderAclEntryTypeEnum.Group ? "folderuser.GroupID=@who" : "folderuser.Username=@who AND folderuser.GroupID=0";
            DataRow r = Row(EntrySelect + "WHERE folderuser.FolderID=@f AND " + match, P("@f", folderId, "@who", entityId ?? string.Empty));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrNotFound, "No access entry for " + entityId + " on folder " + folderId);
                return null;
            }
            return EntryFromRow(r, folder);
        }

        private List<FolderAclEntry> Entries(int folderId, string where)
        {
            Engine.ClearError();
            SILFolder folder = Visible(folderId);
            if (folder == null)
                return null;
            DataTable t = Rows(EntrySelect + "WHERE folderuser.FolderID=@f AND " + where, P("@f", folderId));
            return t?.Rows.Cast<DataRow>().Select(r => EntryFromRow(r, folder)).ToList();
        }

        public List<FolderAclEntry> FolderUserList(int folderId) => Entries(folderId, "folderuser.GroupID=0");

        public List<FolderAclEntry> FolderGroupList(int folderId) => Entries(folderId, "folderuser.GroupID<>0");

        #endregion

        #region Notifications

        /// <summary>
        /// The folder whose settings and content apply: a virtual folder's target, a folder reached
        /// through a path (with a path hash) read again, otherwise the folder itself.
        /// </summary>
        public SILFolder FolderGetFunctional(SILFolder folder)
        {
            if (folder == null)
                return null;
            if (folder.IsVirtual())
                return FolderGetDetails(folder.LinkID);
            if (folder.PathHash != string.Empty)
                return FolderGetDetails(folder.ID);
            return folder;
        }

        /// <summary>The hash that marks a folder reached through another path: hex SHA-1 of the path in lower case.</summary>
        public string FolderMakePathHash(string path)
        {
            using (var sha = System.Security.Cryptography.SHA1.Create())
            {
                byte[] hash = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes((path ?? string.Empty).ToLowerInvariant()));
                return string.Concat(hash.Select(b => b.ToString("x2", CultureInfo.InvariantCulture)));
            }
        }

        /// <summary>
        /// The users with rights on the folder (from its access entries), each with Username, RealName and the
        /// folder's FolderPath; null when the folder is unknown.
        /// </summary>
        public List<SILDictionary<string, string>> FolderGetUsersWithPermission(SILFolder folder, PermissionSet permissions)
        {
            if (folder == null)
                return null;
            DataTable t = Rows("SELECT folderperms.Username, users.RealName FROM " + EntryRights("@f") + " " +
                "INNER JOIN users ON users.Username=folderperms.Username WHERE users.Deleted=0", P("@f", folder.ID));
            return t?.Rows.Cast<DataRow>().Select(r => new SILDictionary<string, string>(string.Empty)
            {
                { "Username", S(r, "Username") },
                { "RealName", S(r, "RealName") },
                { "FolderPath", folder.FolderPath },
            }).ToList();
        }

        #endregion
    }
}
