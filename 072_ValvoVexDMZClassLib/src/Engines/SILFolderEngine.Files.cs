using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folder transactions of the machine interface over the files of several folders: find, short lists, writable folders, deleting a selection.</summary>
    public partial class SILFolderEngine
    {
        /// <summary>A mask of * and ? as a LIKE pattern (the LIKE characters of the mask itself taken literally).</summary>
        private static string MaskToLike(string mask) =>
            (mask ?? string.Empty).Replace("\\", "\\\\").Replace("%", "\\%").Replace("_", "\\_").Replace('*', '%').Replace('?', '_');

        /// <summary>
        /// The files whose names match the mask (* and ?) in the folders where the user may download,
        /// as &lt;Result&gt; elements with the file's details. A folder path narrows the search to the
        /// folders it matches (// stands for the path separator, * in it for any part of a name);
        /// newOnly "1" gives only files new to the user.
        /// </summary>
        public string FolderFindFiles(string mask, string folderPath, string newOnly, string reserved, string reserved2, string reserved3) =>
            FindFiles(mask, folderPath, newOnly, false);

        /// <summary>FolderFindFiles; with partWise a * or ? of the folder path stays within one folder name.</summary>
        private string FindFiles(string mask, string folderPath, string newOnly, bool partWise)
        {
            Engine.ClearError();
            var parms = new Dictionary<string, object>
            {
                { "@me", User.Username }, { "@inst", User.InstID }, { "@mask", MaskToLike(string.IsNullOrEmpty(mask) ? "*" : mask) },
            };
            string sql = "SELECT files.*, users.RealName AS UploadUserRealname, folders.FolderPath, " +
                         "(SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me) AS IsNew " +
                         "FROM files LEFT JOIN users ON users.Username=files.UploadUsername INNER JOIN folders ON folders.ID=files.FolderID " +
                         "WHERE files.Deleted=0 AND files.InstID=@inst AND files.OriginalFilename LIKE @mask";
            if (User.Permission < (int)UserPermissionType.Admin)
                sql += " AND (folders.Owner=@me OR EXISTS (SELECT 1 FROM folderperms WHERE folderperms.ID=files.FolderID AND folderperms.Username=@me AND (folderperms.Permission & " + (1L << 20) + ")<>0))";
            if (!string.IsNullOrEmpty(folderPath))
            {
                sql += " AND LOWER(folders.FolderPath) LIKE LOWER(@path)";
                parms["@path"] = MaskToLike(NormalizePath(folderPath.Replace("//", "/")));
                if (partWise)
                {
                    // As many separators as the path has: no wildcard can stand for one.
                    sql += " AND LENGTH(folders.FolderPath)-LENGTH(REPLACE(folders.FolderPath,'/',''))=@parts";
                    parms["@parts"] = NormalizePath(folderPath.Replace("//", "/")).Count(c => c == '/');
                }
            }
            if (SILUtility.StrToBool(newOnly))
                sql += " AND EXISTS (SELECT 1 FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me)";
            DataTable t = Rows(sql + " ORDER BY folders.FolderPath, files.OriginalFilename", parms);
            if (t == null)
                return string.Empty;
            // Each file's details as the file lists give them, under the element name of a search result.
            return string.Concat(t.Rows.Cast<DataRow>().Select(r => SILFileEngine.FileXml(SILFile.FromRow(r, S(r, "FolderPath"))))
                .Select(x => "<Result>" + x.Substring("<File>".Length, x.Length - "<File></File>".Length) + "</Result>"));
        }

        /// <summary>The files of the folder with fewer details (ID, names, size, upload time) as &lt;File&gt; elements.</summary>
        public string FolderListFilesInShort(SILFolder folder, string reserved, string reserved2)
        {
            var info = new OutCollectionInfo();
            IEnumerable<SILFile> files = FolderListFilesIn(folder.ID, folder.PathHash, ref info, 1, MachineListSize, "OriginalFilename", true, false, string.Empty);
            if (files == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (SILFile f in files)
            {
                SILUtility.StartTag(sb, "File");
                SILUtility.MakeTag(sb, "ID", f.ID);
                SILUtility.MakeTag(sb, "Name", f.Name);
                SILUtility.MakeTag(sb, "OriginalFilename", f.OriginalFilename);
                SILUtility.MakeTag(sb, "FileSize", f.FileSize);
                SILUtility.MakeTag(sb, "UploadStamp", SILUtility.MakeStandardTimeDate(f.UploadStamp));
                SILUtility.EndTag(sb, "File");
            }
            return sb.ToString();
        }

        /// <summary>The folders the user may upload to (write right), those matching the name and path masks, as &lt;Folder&gt; elements.</summary>
        public string FolderListUploadAllowedQuickXML(string nameMask, string pathMask, string reserved, string reserved2)
        {
            var info = new OutCollectionInfo();
            IEnumerable<SILFolder> folders = FolderListSummary(ref info, 1, MachineListSize, "FolderPath", true, string.Empty, nameMask, pathMask, null, false, false);
            return folders == null ? string.Empty : string.Concat(folders.Where(f => Has(f.Relationship, 21)).Select(FolderXml));
        }

        /// <summary>
        /// Deletes the given folders (with what is below them) and files, each under the user's own
        /// rights; stops at the first that fails (its engine error stays). "True" when all are gone.
        /// </summary>
        public string FolderFileListDelete(ArrayList folderIds, ArrayList fileIds)
        {
            foreach (object fileId in fileIds ?? new ArrayList())
            {
                string id = Convert.ToString(fileId, CultureInfo.InvariantCulture);
                if (Engine.fileEngine.FileRow(id, "deletefiles") == null || !Engine.fileEngine.FileDelete(id, true, true))
                    return bool.FalseString;
            }
            foreach (object folderId in folderIds ?? new ArrayList())
            {
                if (!int.TryParse(Convert.ToString(folderId, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, out int id))
                {
                    Fail(ErrInvalidId, "Invalid folder ID " + folderId);
                    return bool.FalseString;
                }
                SILFolder folder = FolderGetDetails(id);
                if (folder == null)
                    return bool.FalseString;
                if (!Has(folder.Relationship, 11))
                {
                    Fail(ErrForbidden, "Not allowed to delete folder " + id);
                    return bool.FalseString;
                }
                List<string> byFolder = new List<string>(), byTarget = new List<string>();
                if (!FolderDelete(id, true, ref byFolder, ref byTarget, true))
                    return bool.FalseString;
            }
            return bool.TrueString;
        }

        /// <summary>
        /// The files uploaded since the time (a date the server reads, in sinceStamp) to the folders the
        /// user may list, as &lt;File&gt; elements; an unreadable time is refused.
        /// </summary>
        public string FolderListNewUploads(string sinceStamp, string reserved, string reserved2, string reserved3, string reserved4, int reserved5) =>
            NewSince(sinceStamp, 0);

        /// <summary>As FolderListNewUploads, only the files posted to web post folders.</summary>
        public string FolderListNewWebPosts(string sinceStamp, string reserved, string reserved2, string reserved3) =>
            NewSince(sinceStamp, FolderTypes.FTYPE_WEBPOST);

        private string NewSince(string sinceStamp, int folderType)
        {
            if (!DateTime.TryParse(sinceStamp, out DateTime since))
            {
                Fail(ErrBadValue, "Invalid date stamp " + sinceStamp);
                return string.Empty;
            }
            return Engine.fileEngine.FileListNewSince(since, folderType);
        }

        /// <summary>The folder with this ID (its details) and its files whose names contain the mask, as &lt;Folder&gt; then &lt;File&gt; elements.</summary>
        public string FolderViewFiles(int folderId, string nameMask, string reserved, string reserved2, string reserved3)
        {
            SILFolder folder = FolderGetDetails(folderId);
            return folder == null ? string.Empty : FolderXml(folder) + FolderListFilesInXml(folder, false, nameMask, string.Empty, string.Empty);
        }

        /// <summary>
        /// The files the user may download in the folder at the path and, when allLayers is "1", in
        /// every folder below it (also where the user may not see the folders between), as &lt;File&gt;
        /// elements; newOnly gives only files new to the user.
        /// </summary>
        public string FolderListFilesAny(bool newOnly, string folderPath, string allLayers, string reserved, string reserved2)
        {
            Engine.ClearError();
            string id = Value("SELECT ID FROM folders WHERE InstID=@inst AND LOWER(FolderPath)=LOWER(@p)", P("@inst", User.InstID, "@p", NormalizePath(folderPath)));
            if (!int.TryParse(id, NumberStyles.Integer, CultureInfo.InvariantCulture, out int folderId))
            {
                Fail(ErrFolderNotFound, "Folder " + folderPath + " was not found");
                return string.Empty;
            }
            List<int> ids = SILUtility.StrToBool(allLayers) ? SubtreeIds(folderId) : new List<int> { folderId };
            var parms = new Dictionary<string, object> { { "@me", User.Username }, { "@inst", User.InstID } };
            string sql = "SELECT files.*, users.RealName AS UploadUserRealname, folders.FolderPath, " +
                         "(SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me) AS IsNew " +
                         "FROM files LEFT JOIN users ON users.Username=files.UploadUsername INNER JOIN folders ON folders.ID=files.FolderID " +
                         "WHERE files.Deleted=0 AND files.InstID=@inst AND files.FolderID IN (" + string.Join(",", ids) + ")";
            if (User.Permission < (int)UserPermissionType.Admin)
                sql += " AND (folders.Owner=@me OR EXISTS (SELECT 1 FROM folderperms WHERE folderperms.ID=files.FolderID AND folderperms.Username=@me AND (folderperms.Permission & " + (1L << 20) + ")<>0))";
            if (newOnly)
                sql += " AND EXISTS (SELECT 1 FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me)";
            DataTable t = Rows(sql + " ORDER BY folders.FolderPath, files.OriginalFilename", parms);
            return t == null ? string.Empty : string.Concat(t.Rows.Cast<DataRow>().Select(r => SILFileEngine.FileXml(SILFile.FromRow(r, S(r, "FolderPath")))));
        }

        /// <summary>The files of the folder whose names contain the mask, as &lt;File&gt; elements (as folderlistfilesin gives them).</summary>
        public string FolderFileList(string folderId, SILFolder folder, string nameMask, string reserved, string kind, object reserved2, object reserved3)
        {
            return FolderListFilesInXml(folder, false, nameMask, string.Empty, string.Empty);
        }

        /// <summary>
        /// The first <paramref name="count"/> folders of the list (IDs), each as a &lt;Folder&gt; with its
        /// details, its files whose names contain the search text and, down to the given depth (all
        /// levels when none is given), its subfolders in the same form. Folders the user may not
        /// see are left out.
        /// </summary>
        public string FolderListRecursive(string[] folderIds, int count, string depth, string search)
        {
            Engine.ClearError();
            int levels = ToInt(depth, 0);
            var sb = new StringBuilder();
            foreach (string id in (folderIds ?? new string[0]).Take(count))
                AppendRecursive(sb, ToInt(id, 0), levels <= 0 ? int.MaxValue : levels, search ?? string.Empty);
            return sb.ToString();
        }

        private void AppendRecursive(StringBuilder sb, int folderId, int levels, string search)
        {
            SILFolder folder = FolderGetDetails(folderId);
            if (folder == null)
                return;
            string details = FolderXml(folder);
            sb.Append(details, 0, details.Length - "</Folder>".Length);
            if (Has(folder.Relationship, 22))
                sb.Append(FolderListFilesInXml(folder, false, search, string.Empty, string.Empty));
            if (levels > 1)
            {
                DataTable t = Rows("SELECT ID FROM folders WHERE ParentID=@p ORDER BY Name", P("@p", folderId));
                if (t != null)
                    foreach (DataRow r in t.Rows)
                        AppendRecursive(sb, I(r, "ID"), levels - 1, search);
            }
            sb.Append("</Folder>");
            Engine.ClearError();
        }
    }
}
