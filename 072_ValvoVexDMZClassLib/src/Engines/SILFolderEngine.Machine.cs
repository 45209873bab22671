using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folder transactions of the machine interface: folders by path and their lists as XML.</summary>
    public partial class SILFolderEngine
    {
        private const int MachineListSize = 100000;

        /// <summary>The folder at the path (as its FolderPath reads, any case) that the user may see, or null.</summary>
        public SILFolder FolderPathToFolder(string path, bool reserved, string reserved2)
        {
            Engine.ClearError();
            string p = NormalizePath(path);
            string id = Value("SELECT ID FROM folders WHERE InstID=@inst AND LOWER(FolderPath)=LOWER(@p)", P("@inst", User.InstID, "@p", p));
            if (!int.TryParse(id, NumberStyles.Integer, CultureInfo.InvariantCulture, out int folderId))
                return null;
            return FolderGetDetails(folderId);
        }

        /// <summary>The ID of the folder at the path the user may see, or "0".</summary>
        public string FolderPathToID(string path, object reserved, bool reserved2, bool reserved3)
        {
            SILFolder f = FolderPathToFolder(path, false, string.Empty);
            return f == null ? "0" : f.ID.ToString(CultureInfo.InvariantCulture);
        }

        internal static string NormalizePath(string path)
        {
            string p = (path ?? string.Empty).Replace('\\', '/').Trim();
            if (!p.StartsWith("/", StringComparison.Ordinal))
                p = "/" + p;
            while (p.Length > 1 && p.EndsWith("/", StringComparison.Ordinal))
                p = p.Substring(0, p.Length - 1);
            return p;
        }

        /// <summary>
        /// The folders the user may see as &lt;Folder&gt; elements (ordered by path), for a system
        /// administrator those of the organization given in orgId when one is given. Name and path masks filter them.
        /// </summary>
        public string FolderListSummaryXml(string nameMask, string pathMask, string reserved, string reserved2, string kind,
            string orgId, bool withDetails, bool reserved3)
        {
            var info = new OutCollectionInfo();
            IEnumerable<SILFolder> folders = FolderListSummary(ref info, 1, MachineListSize, "FolderPath", true, orgId, nameMask, pathMask, null, false, false);
            return folders == null ? string.Empty : string.Concat(folders.Select(FolderXml));
        }

        /// <summary>The subfolders of the folder as &lt;SubFolders&gt;&lt;Folder/&gt;...&lt;/SubFolders&gt;.</summary>
        public string SubFolderListSummaryXml(SILFolder folder, string kind, bool withDetails)
        {
            List<SILFolder> folders = SubFolderListSummary(folder.ID, 1, MachineListSize, new OutCollectionInfo(), "Name", true);
            return SILUtility.MakeTag("SubFolders", folders == null ? string.Empty : string.Concat(folders.Select(FolderXml)));
        }

        /// <summary>The files of the folder as &lt;File&gt; elements, those whose names contain the mask when one is given.</summary>
        public string FolderListFilesInXml(SILFolder folder, bool newOnly, string nameMask, string reserved, string reserved2)
        {
            var info = new OutCollectionInfo();
            IEnumerable<SILFile> files = FolderListFilesIn(folder.ID, folder.PathHash, ref info, 1, MachineListSize, "OriginalFilename", true, newOnly,
                (nameMask ?? string.Empty).Replace("*", string.Empty));
            return files == null ? string.Empty : string.Concat(files.Select(SILFileEngine.FileXml));
        }

        /// <summary>The folder's details as a &lt;Folder&gt; element.</summary>
        public string FolderGetDetailsXml(SILFolder folder)
        {
            return FolderXml(folder);
        }

        /// <summary>Gives the folder a new name (its path and those of its subfolders follow).</summary>
        public bool FolderRename(SILFolder folder, string newName, bool reserved, int reserved2, object reserved3)
        {
            return FolderChangeKeys(folder.ID, newName, null, true);
        }

        /// <summary>The details of the folder of that ID (one the user may see), or "".</summary>
        public string FolderGetDetailsXml(int folderId)
        {
            SILFolder folder = FolderGetDetails(folderId);
            return folder == null ? string.Empty : FolderXml(folder);
        }

        /// <summary>Gives the folder of that ID a new name.</summary>
        public bool FolderRename(int folderId, string newName, bool reserved, int reserved2, object reserved3)
        {
            return FolderChangeKeys(folderId, newName, null, true);
        }

        /// <summary>
        /// Gives the user rights on the folder (reached with its path hash), added to those it has;
        /// the machine form of FolderUserAdd (its fifth argument, the caller's Arg04, is not used).
        /// </summary>
        public bool FolderUserAdd(string folderId, string pathHash, string userId, int permissions, string reserved, bool reserved2,
            bool audit, bool overwrite, bool sendPassword, object tempPassword, object notificationMessage, int sharePermissions)
        {
            return FolderUserAdd(folderId, userId, permissions, ValvoVex.DMZ.Application.Contracts.Folders.Acls.OverrideBehaviourType.AddToInherited,
                false, audit, overwrite, sendPassword, null, string.Empty, sharePermissions);
        }

        /// <summary>Takes the access entry of the user or group ("user"/"group") away from the folder reached with its path hash.</summary>
        public bool FolderUserDelete(string folderId, string pathHash, string entityId, string entityType)
        {
            if (!int.TryParse(folderId, NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
                return Fail(ErrInvalidId, "Invalid folder ID " + folderId);
            return FolderUserDelete(id, entityId, entityType);
        }

        /// <summary>The users with access entries on the folder: &lt;FolderUser&gt; with Username and their rights as Relationship_* flags.</summary>
        public string FolderUserListXml(int folderId) => AccessXml(folderId, false);

        /// <summary>The groups with access entries on the folder: &lt;FolderGroup&gt; with Name and their rights.</summary>
        public string FolderGroupListXml(int folderId) => AccessXml(folderId, true);

        private string AccessXml(int folderId, bool groups)
        {
            if (FolderGetDetails(folderId) == null)
                return string.Empty;
            DataTable t = Rows("SELECT folderuser.Username, folderuser.Relationship, groups.Name FROM folderuser LEFT JOIN groups ON groups.ID=folderuser.GroupID " +
                               "WHERE folderuser.FolderID=@f AND folderuser.GroupID" + (groups ? "<>0" : "=0") + " ORDER BY folderuser.ID", P("@f", folderId));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            string tag = groups ? "FolderGroup" : "FolderUser";
            foreach (DataRow r in t.Rows)
            {
                long rel = L(r, "Relationship");
                SILUtility.StartTag(sb, tag);
                if (groups)
                    SILUtility.MakeTag(sb, "Name", S(r, "Name"));
                else
                    SILUtility.MakeTag(sb, "Username", S(r, "Username"));
                SILUtility.MakeTag(sb, "Relationship_Admin", Flag(rel, 25));
                SILUtility.MakeTag(sb, "Relationship_DeleteFiles", Flag(rel, 23));
                SILUtility.MakeTag(sb, "Relationship_ListFiles", Flag(rel, 22));
                SILUtility.MakeTag(sb, "Relationship_Interest", Flag(rel, 0));
                SILUtility.MakeTag(sb, "Relationship_ReadFiles", Flag(rel, 20));
                SILUtility.MakeTag(sb, "Relationship_WriteFiles", Flag(rel, 21));
                SILUtility.MakeTag(sb, "Relationship_XSubs", Flag(rel, 2));
                SILUtility.EndTag(sb, tag);
            }
            return sb.ToString();
        }

        internal static string FolderXml(SILFolder f)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Folder");
            SILUtility.MakeTag(sb, "ID", f.ID);
            SILUtility.MakeTag(sb, "InstID", f.InstID);
            SILUtility.MakeTag(sb, "Name", f.Name);
            SILUtility.MakeTag(sb, "FolderPath", f.FolderPath);
            SILUtility.MakeTag(sb, "Owner", f.Owner);
            SILUtility.MakeTag(sb, "ParentID", f.ParentID);
            SILUtility.MakeTag(sb, "Description", f.Description);
            SILUtility.MakeTag(sb, "SystemType", f.SystemType);
            SILUtility.MakeTag(sb, "FolderType", f.FolderType);
            SILUtility.MakeTag(sb, "CleanType", f.CleanType);
            SILUtility.MakeTag(sb, "CleanTime", f.CleanTime);
            SILUtility.MakeTag(sb, "SubfolderCleanTime", f.SubfolderCleanTime);
            SILUtility.MakeTag(sb, "SenderReminderType", f.SenderReminderType);
            SILUtility.MakeTag(sb, "SenderReminderTime", f.SenderReminderTime);
            SILUtility.MakeTag(sb, "RecipientReminderType", f.RecipientReminderType);
            SILUtility.MakeTag(sb, "RecipientReminderTime", f.RecipientReminderTime);
            SILUtility.MakeTag(sb, "PostUploadNotificationType", f.PostUploadNotificationType);
            SILUtility.MakeTag(sb, "NewTime", f.NewTime);
            SILUtility.MakeTag(sb, "Quota", f.Quota);
            SILUtility.MakeTag(sb, "AllowFileOverwrite", f.AllowFileOverwrite);
            SILUtility.MakeTag(sb, "EnforceUniqueFilenames", f.EnforceUniqueFilenames);
            SILUtility.MakeTag(sb, "ParentInheritRights", f.ParentInheritRights);
            SILUtility.MakeTag(sb, "FileMaskRule", f.FileMaskRule);
            SILUtility.MakeTag(sb, "FileMasks", f.FileMasks);
            // Rights of the user as the permission letters' flags (A admin, W write, R read, D delete, L list, E subfolders, I notification).
            SILUtility.MakeTag(sb, "Z", Flag(f.Relationship, 25));
            SILUtility.MakeTag(sb, "E", Flag(f.Relationship, 2));
            SILUtility.MakeTag(sb, "I", Flag(f.Relationship, 0));
            SILUtility.MakeTag(sb, "W", Flag(f.Relationship, 21));
            SILUtility.MakeTag(sb, "R", Flag(f.Relationship, 20));
            SILUtility.MakeTag(sb, "D", Flag(f.Relationship, 23));
            SILUtility.MakeTag(sb, "L", Flag(f.Relationship, 22));
            SILUtility.EndTag(sb, "Folder");
            return sb.ToString();
        }

        private static string Flag(long rights, int bit) => rights >= 0 && SILUtility.BitIsSet(rights, bit) ? "1" : "0";
    }

    /// <summary>File transactions of the machine interface: files by path and their details.</summary>
    public partial class SILFileEngine
    {
        /// <summary>
        /// The ID of the file at the path (folder path, then the file's name) that the user may
        /// list, with its folder; "" when there is none.
        /// </summary>
        public string FilePathToID(string path, ref SILFolder folder)
        {
            string p = SILFolderEngine.NormalizePath(path);
            int cut = p.LastIndexOf('/');
            string folderPath = cut <= 0 ? "/" : p.Substring(0, cut);
            string name = p.Substring(cut + 1);
            folder = Engine.folderEngine.FolderPathToFolder(folderPath, false, string.Empty);
            if (folder == null || name == string.Empty)
                return string.Empty;
            string id = Value("SELECT ID FROM files WHERE FolderID=@f AND Deleted=0 AND LOWER(OriginalFilename)=LOWER(@n) ORDER BY UploadStamp DESC",
                P("@f", folder.IsVirtual() ? folder.LinkID : folder.ID, "@n", name));
            return id != string.Empty && FileGetDetails(id) != null ? id : string.Empty;
        }

        /// <summary>The file's details (names as in the files table) when the user may list it.</summary>
        public bool FileGetDetailsHashtable(string fileId, ref SILDictionary<string, string> details, string reserved)
        {
            SILFile f = FileGetDetails(fileId);
            if (f == null)
                return false;
            details = new SILDictionary<string, string>(string.Empty);
            foreach (KeyValuePair<string, string> kv in FileFields(f))
                details.Add(kv.Key, kv.Value);
            return true;
        }

        /// <summary>Deletes the file seen through the folder (its ID and path hash) as FileDelete does.</summary>
        public bool FileDelete(string fileId, string folderId, string pathHash, bool audit, bool force)
        {
            return FileDelete(fileId, audit, force);
        }

        /// <summary>Renames the file in the folder (its ID and path hash).</summary>
        public bool FileRename(string fileId, string folderId, string pathHash, string newName, int reserved, object reserved2)
        {
            return FileRename(fileId, folderId, newName);
        }

        internal static string FileXml(SILFile f)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "File");
            foreach (KeyValuePair<string, string> kv in FileFields(f))
                SILUtility.MakeTag(sb, kv.Key, kv.Value);
            SILUtility.EndTag(sb, "File");
            return sb.ToString();
        }

        private static IEnumerable<KeyValuePair<string, string>> FileFields(SILFile f)
        {
            KeyValuePair<string, string> F(string name, object value) =>
                new KeyValuePair<string, string>(name, Convert.ToString(value, CultureInfo.InvariantCulture) ?? string.Empty);
            yield return F("ID", f.ID);
            yield return F("InstID", f.OrgID);
            yield return F("FolderID", f.FolderID);
            yield return F("Name", f.Name);
            yield return F("OriginalFilename", f.OriginalFilename);
            yield return F("FilePath", f.Path);
            yield return F("FileSize", f.FileSize);
            yield return F("UploadStamp", SILUtility.MakeStandardTimeDate(f.UploadStamp));
            yield return F("UploadComment", f.UploadComment);
            yield return F("UploadIP", f.UploadIP);
            yield return F("UploadAgentBrand", f.UploadAgentBrand);
            yield return F("UploadAgentVersion", f.UploadAgentVersion);
            yield return F("UploadIntegrity", f.UploadIntegrity);
            yield return F("UploadUsername", f.UploadUsername);
            yield return F("UploadUserRealname", f.UploadUserRealname);
            yield return F("DownloadCount", f.DownloadCount);
            yield return F("OriginalFileTypeID", f.OriginalFileTypeID);
            yield return F("CurrentFileTypeID", f.CurrentFileTypeID);
            yield return F("Hash", f.Hash);
        }
    }
}
