using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folder transactions of the machine interface over paths: files in the folders of a wildcard path, a path relative to a folder as its ID.</summary>
    public partial class SILFolderEngine
    {
        /// <summary>
        /// As FolderFindFiles: the files whose names match the mask in the folders where the user
        /// may download, as &lt;Result&gt; elements; the folder path is taken part by part (// or /
        /// between the folder names), a * or ? in it standing for characters of one folder name
        /// only, so the folders found lie exactly as deep as the path.
        /// </summary>
        public string FolderFindFilesInWildcardPath(string mask, string folderPath, string newOnly, string reserved, string reserved2,
            string reserved3, string reserved4)
        {
            return FindFiles(mask, folderPath, newOnly, true);
        }

        /// <summary>
        /// The folder reached by the relative path (folder names separated by / or \, ".." one up,
        /// a leading / from the root) from the base folder (an ID or a path; the root when empty):
        /// its ID, "0" when the path leads nowhere or to a folder the user may not see. Beneath a
        /// virtual folder the path goes on in the folder it shows; a folder so reached through
        /// another path than its own gets that path's hash (FolderMakePathHash), otherwise "".
        /// </summary>
        public void FolderRelativePathToID(string baseFolder, string relativePath, bool reserved, ref string folderId, ref string pathHash)
        {
            Engine.ClearError();
            folderId = "0";
            pathHash = string.Empty;
            string start = (baseFolder ?? string.Empty).Trim();
            string rel = (relativePath ?? string.Empty).Replace('\\', '/').Trim();
            if (int.TryParse(start, NumberStyles.Integer, CultureInfo.InvariantCulture, out int baseId))
            {
                SILFolder baseFolderRow = FolderGetDetails(baseId);
                if (baseFolderRow == null)
                    return;
                start = baseFolderRow.FolderPath;
            }
            var parts = new List<string>();
            foreach (string part in ((rel.StartsWith("/", StringComparison.Ordinal) ? string.Empty : NormalizePath(start)) + "/" + rel).Split('/'))
            {
                string name = part.Trim();
                if (name.Length == 0 || name == ".")
                    continue;
                if (name != "..")
                    parts.Add(name);
                else if (parts.Count > 0)
                    parts.RemoveAt(parts.Count - 1);
            }

            // From the organization's root down, name by name; a virtual folder on the way leads on in its target.
            DataRow r = Row("SELECT * FROM folders WHERE InstID=@inst AND ParentID=0 AND FolderType=@t", P("@inst", User.InstID, "@t", FolderTypes.FTYPE_ORGROOT));
            foreach (string name in parts)
            {
                if (r == null)
                    return;
                SILFolder current = SILFolder.FromRow(r);
                r = Row("SELECT * FROM folders WHERE ParentID=@p AND LOWER(Name)=LOWER(@n)", P("@p", current.IsVirtual() ? current.LinkID : current.ID, "@n", name));
            }
            if (r == null)
                return;
            string path = "/" + string.Join("/", parts);
            SILFolder folder = FolderGetDetails(I(r, "ID"));
            if (folder == null)
                return;
            folderId = folder.ID.ToString(CultureInfo.InvariantCulture);
            if (!string.Equals(folder.FolderPath, path, StringComparison.OrdinalIgnoreCase))
                pathHash = FolderMakePathHash(path);
        }
    }
}
