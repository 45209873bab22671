using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFileEngine
    {
        /// <summary>
        /// Deletes a file: its content in the file store, its new-file and folder links and its files
        /// row; unless <paramref name="force"/>, only one the current user may delete. With
        /// <paramref name="audit"/> the deletion is written to the audit log.
        /// </summary>
        public bool FileDelete(string fileId, bool audit, bool force)
        {
            m_engine.ClearError();
            if (!force && FileRow(fileId, "deletefiles") == null)
                return false;
            var wrap = m_globs.objWrap;
            var row = wrap.DoReadQueryRow("SELECT ID,InstID,FolderID,Name FROM files WHERE ID=" + wrap.QuoteForSQL(fileId));
            if (row == null)
            {
                m_engine.SetError(2020, "File " + fileId + " was not found");
                return false;
            }
            try
            {
                var path = new DataFilePath(int.Parse(row["InstID"], CultureInfo.InvariantCulture), int.Parse(row["FolderID"], CultureInfo.InvariantCulture), fileId);
                var fs = m_globs.FileSystemFactory.Create();
                if (fs.Exists(path))
                {
                    var result = fs.Delete(path);
                    if (result != null && !result.IsSuccessful)
                    {
                        m_engine.SetError(3000, "Unable to delete the content of file " + fileId);
                        return false;
                    }
                }
            }
            catch (Exception ex)
            {
                m_engine.SetError(3000, "Unable to delete the content of file " + fileId + ": " + ex.Message);
                return false;
            }
            var p = new Dictionary<string, object> { { "@f", fileId } };
            if (!wrap.DoUpdateQuery("DELETE FROM newfiles WHERE FileID=@f", p) ||
                !wrap.DoUpdateQuery("DELETE FROM folderfile WHERE FileID=@f", p) ||
                !wrap.DoUpdateQuery("DELETE FROM files WHERE ID=@f", p))
            {
                m_engine.SetError(1000, "Unable to delete file " + fileId + ": " + wrap.LastError);
                return false;
            }
            if (audit)
                m_engine.LogAuditLong(AuditLogActions.File.Delete, row["InstID"], m_globs.objUser.Username, row["FolderID"], "", fileId, row["Name"], "", "", "", 0);
            return true;
        }
    }

    public partial class SILFolderEngine
    {
        /// <summary>
        /// Deletes a folder (and, recursively, its subfolders) with its permission entries, each
        /// deletion audited with <paramref name="audit"/>. The folders deleted and the users whose
        /// permissions change are added to the two lists (when given), for
        /// FolderClearFolderPermsByFolders: here with <paramref name="clearFolderPerms"/>, else by the caller.
        /// </summary>
        public bool FolderDelete(object folderId, bool audit, ref List<string> clearByFolder, ref List<string> clearByTarget, bool clearFolderPerms)
        {
            m_engine.ClearError();
            clearByFolder = clearByFolder ?? new List<string>();
            clearByTarget = clearByTarget ?? new List<string>();
            var wrap = m_globs.objWrap;
            string id = SILDBWrap.MakeNonNull(folderId);
            var row = wrap.DoReadQueryRow("SELECT ID,InstID,FolderPath FROM folders WHERE ID=" + wrap.QuoteForSQL(id));
            if (row == null)
            {
                m_engine.SetError(2020, "Folder " + id + " was not found");
                return false;
            }
            foreach (string sub in wrap.GetList("SELECT ID FROM folders WHERE ParentID=" + wrap.QuoteForSQL(id)))
                if (!FolderDelete(sub, audit, ref clearByFolder, ref clearByTarget, false))
                    return false;
            foreach (string user in wrap.GetList("SELECT DISTINCT Username FROM folderuser WHERE FolderID=" + wrap.QuoteForSQL(id) + " AND Username<>''"))
                if (!clearByTarget.Contains(user))
                    clearByTarget.Add(user);
            clearByFolder.Add(id);
            var p = new Dictionary<string, object> { { "@f", id } };
            if (!wrap.DoUpdateQuery("DELETE FROM folderuser WHERE FolderID=@f", p) ||
                !wrap.DoUpdateQuery("DELETE FROM folders WHERE ID=@f", p))
            {
                m_engine.SetError(1000, "Unable to delete folder " + id + ": " + wrap.LastError);
                return false;
            }
            if (audit)
                m_engine.LogAuditLong(AuditLogActions.Folder.Delete, row["InstID"], m_globs.objUser.Username, id, row["FolderPath"], "", "", "", "", "", 0);
            return !clearFolderPerms || FolderClearFolderPermsByFolders(row["InstID"], clearByFolder, clearByTarget, 0, "", "", "");
        }

        /// <summary>
        /// Makes the cached folder permissions of the listed users of the organization be rebuilt
        /// (folderperminfo.ClearFolderPerms) after the listed folders changed.
        /// </summary>
        public bool FolderClearFolderPermsByFolders(string instId, List<string> byFolder, List<string> byTarget, int entryType, string reserved1, string reserved2, string reserved3)
        {
            if (byTarget == null || byTarget.Count == 0)
                return true;
            var wrap = m_globs.objWrap;
            var p = new Dictionary<string, object> { { "@i", instId } };
            var names = new List<string>();
            for (int i = 0; i < byTarget.Count; i++)
            {
                names.Add("@u" + i);
                p["@u" + i] = byTarget[i];
            }
            return wrap.DoUpdateQuery("UPDATE folderperminfo SET ClearFolderPerms=1 WHERE InstID=@i AND Username IN (" + string.Join(",", names) + ")", p);
        }

        /// <summary>
        /// Recomputes folders.TotalBytesWithSubs below (and including) the folder: the sizes of its
        /// undeleted files plus its subfolders' totals.
        /// </summary>
        public bool FolderTotalBytesWithSubsCalculateRecur(string folderId, string instId, bool update)
        {
            return Total(folderId, update) >= 0;
        }

        private long Total(string folderId, bool update)
        {
            var wrap = m_globs.objWrap;
            string own = wrap.GetValue("SELECT COALESCE(SUM(FileSize),0) FROM files WHERE FolderID=" + wrap.QuoteForSQL(folderId) + " AND Deleted=0", "");
            if (own == SILDBWrap.ERROR_VALUE)
                return -1;
            long total = long.Parse(own, CultureInfo.InvariantCulture);
            foreach (string sub in wrap.GetList("SELECT ID FROM folders WHERE ParentID=" + wrap.QuoteForSQL(folderId)))
            {
                long t = Total(sub, update);
                if (t < 0)
                    return -1;
                total += t;
            }
            if (update && !wrap.DoUpdateQuery("UPDATE folders SET TotalBytesWithSubs=@t WHERE ID=@f", new Dictionary<string, object> { { "@t", total }, { "@f", folderId } }))
                return -1;
            return total;
        }
    }

    public partial class SILUtility
    {
        /// <summary>
        /// Overwrites a file with zeros, then deletes it. Returns 40; on failure 10 with the error
        /// number and text in <paramref name="errCode"/> and <paramref name="errText"/>. 068 compares
        /// the answer with 40, 023 with LogLev.Info: see <see cref="SecureDeleteResult"/>.
        /// </summary>
        public SecureDeleteResult DeleteFileSecure(string path, ref int errCode, ref string errText)
        {
            try
            {
                var info = new FileInfo(path);
                if (info.Exists)
                {
                    using (var fs = new FileStream(path, FileMode.Open, FileAccess.Write))
                    {
                        var zeros = new byte[64 * 1024];
                        long left = fs.Length;
                        while (left > 0)
                        {
                            int n = (int)Math.Min(zeros.Length, left);
                            fs.Write(zeros, 0, n);
                            left -= n;
                        }
                    }
                    info.Delete();
                }
                errCode = 0;
                errText = string.Empty;
                return new SecureDeleteResult(SILConst.EXIT_SUCCESS);
            }
            catch (Exception ex)
            {
                errCode = ex.HResult;
                errText = ex.Message;
                return new SecureDeleteResult(SILConst.EXIT_ERROR);
            }
        }
    }

    /// <summary>
    /// DeleteFileSecure's answer. Compared with a number it is its exit code (40 success, 10 failure, as
    /// 068 reads it); compared with a LogLev it is Info on success and Error on failure (as 023 reads it:
    /// Info is joined to 30, not 40).
    /// </summary>
    public struct SecureDeleteResult
    {
        private readonly SILConst code;
        public SecureDeleteResult(SILConst code) { this.code = code; }
        public static bool operator ==(int a, SecureDeleteResult b) => a == (int)b.code;
        public static bool operator !=(int a, SecureDeleteResult b) => a != (int)b.code;
        public static bool operator ==(SecureDeleteResult a, LogLev b) => (a.code == SILConst.EXIT_SUCCESS ? LogLev.Info : LogLev.Error) == b;
        public static bool operator !=(SecureDeleteResult a, LogLev b) => !(a == b);
        public override bool Equals(object obj) => obj is SecureDeleteResult r && r.code == code;
        public override int GetHashCode() => (int)code;
    }
}
