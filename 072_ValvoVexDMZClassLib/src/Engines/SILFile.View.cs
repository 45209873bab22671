using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILFile
    {
        /// <summary>"1" when the file has a thumbnail beside its content (files.Thumbnail).</summary>
        public string Thumbnail { get; set; } = "0";

        /// <summary>The file with this ID (not deleted) with its folder's path, or null when there is none.</summary>
        public static SILFile FromID(SILGlobals globs, object id)
        {
            DataSet ds = globs.objWrap.Connection?.DoRead_DS("SELECT files.*, folders.FolderPath FROM files LEFT JOIN folders ON folders.ID=files.FolderID WHERE files.ID=@id AND files.Deleted=0",
                new Dictionary<string, object> { { "@id", Convert.ToString(id, CultureInfo.InvariantCulture) ?? string.Empty } }, out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return null;
            DataRow r = ds.Tables[0].Rows[0];
            SILFile f = FromRow(r, SILDBWrap.MakeNonNull(r["FolderPath"]));
            f.Thumbnail = SILDBWrap.MakeNonNull(r["Thumbnail"], "0");
            return f;
        }
    }

    /// <summary>The folder the user works in (the browser interface sets it); none until then.</summary>
    public class SILFolderState
    {
        private SILFolder m_current;

        public bool HasCurrent => m_current != null;

        public SILFolder GetCurrent() => m_current;

        public void SetCurrent(SILFolder folder) => m_current = folder;
    }

    public partial class SILCurrentUser
    {
        private readonly SILFolderState m_folderState = new SILFolderState();

        /// <summary>The folder the user works in.</summary>
        public SILFolderState FolderState => m_folderState;
    }

    public partial class SILUtility
    {
        /// <summary>The extension of a file name without its dot ("" when it has none).</summary>
        public string GetFileExtension(string fileName)
        {
            string ext = System.IO.Path.GetExtension(fileName ?? string.Empty);
            return ext.Length > 0 ? ext.Substring(1) : string.Empty;
        }
    }

    public partial class SILFileEngine
    {
        private static readonly string[] s_thumbnailExts = { "gif", "jpeg", "jpg", "png", "tif", "tiff", "bmp" };

        /// <summary>Whether files with this extension are images the site shows and makes thumbnails of.</summary>
        public bool FileIsValidThumbnailExt(string ext) => s_thumbnailExts.Contains((ext ?? string.Empty).ToLowerInvariant());

        /// <summary>Reads two fields of a file row into the given variables (empty when there is no such file).</summary>
        public void FileGetFields(string fileId, string field1, ref string value1, string field2, ref string value2)
        {
            value1 = FileGetField(fileId, field1, 0);
            value2 = FileGetField(fileId, field2, 0);
            if (value1 == SILDBWrap.ERROR_VALUE) value1 = string.Empty;
            if (value2 == SILDBWrap.ERROR_VALUE) value2 = string.Empty;
        }

        /// <summary>The file is no longer new to the user who has now seen it: the user's newfiles marks of the file (the given one, or all) are dropped.</summary>
        public void FileDeleteNewFileTokens(string fileId, string tokenId, string username)
        {
            var p = new Dictionary<string, object> { { "@f", fileId ?? string.Empty }, { "@t", tokenId ?? string.Empty }, { "@u", username ?? string.Empty } };
            m_globs.objWrap.DoUpdateQuery("DELETE FROM newfiles WHERE FileID=@f AND Username=@u AND (@t='' OR ID=@t)", p);
        }
    }

    public partial class SILFileUploadDownloadEngine
    {
        /// <summary>
        /// Whether the current user may download the file (the download right on its folder, or
        /// on the folder it is reached through); gives the file name and the store path of its
        /// content. False with the engine error otherwise.
        /// </summary>
        public bool CheckOKToDownload(string fileId, SILFolder throughFolder, ref string fileName, ref DataFilePath dataFilePath, string reserved)
        {
            Engine.ClearError();
            SILFile file = SILFile.FromID(Globs, fileId);
            if (file == null)
                return Fail(2058, "File " + fileId + " was not found");
            SILFolder folder = throughFolder ?? SILFolder.FromID(Globs.objWrap, file.FolderID);
            if (folder == null || (throughFolder != null && throughFolder.ID.ToString(CultureInfo.InvariantCulture) != file.FolderID && !throughFolder.IsVirtual()))
                return Fail(2058, "File " + fileId + " is not in that folder");
            if (!User.MayXF(ref folder, "download"))
                return Fail(2010, "No download right in folder " + folder.FolderPath);
            fileName = file.OriginalFilename;
            dataFilePath = new DataFilePath(int.Parse(file.OrgID, CultureInfo.InvariantCulture), int.Parse(file.FolderID, CultureInfo.InvariantCulture), file.ID);
            return true;
        }

        /// <summary>
        /// Where in the local file store the file's (encrypted) content lies: the files folder of
        /// the settings, then its organization, folder and ID, as the local file system lays it
        /// out; <paramref name="file"/> gets the file. "" with the engine error when there is no such file.
        /// </summary>
        public string FileLocalPath(string fileId, string reserved, string reserved2, ref SILFile file)
        {
            Engine.ClearError();
            file = SILFile.FromID(Globs, fileId);
            if (file == null)
            {
                Fail(2058, "File " + fileId + " was not found");
                return string.Empty;
            }
            var path = new DataFilePath(int.Parse(file.OrgID, CultureInfo.InvariantCulture), int.Parse(file.FolderID, CultureInfo.InvariantCulture), file.ID);
            return FileUtility.ConcatDirs(new[] { SystemSettings.FilesBaseDir }.Concat(path.Parts).ToArray());
        }
    }

    public partial class SILEngine
    {
        /// <summary>An audit entry of the current user for a file in a folder (the short form of LogAuditLong).</summary>
        public void LogAuditNormal(Enum action, object folderId, string folderPath, object fileId, string fileName, string r1, string r2, string r3,
            string r4, string r5, string r6, string r7, int errorNumber, string parm1 = "", string parm2 = "")
        {
            LogAuditLong(action, m_globs.objUser.InstID, m_globs.objUser.Username, folderId, folderPath, fileId, fileName, string.Empty, string.Empty,
                m_globs.objUser.IPAddress, errorNumber, parm1, parm2);
        }
    }
}
