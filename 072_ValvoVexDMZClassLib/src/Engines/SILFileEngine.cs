using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// File operations. A file's content is kept in the file store as FilesBaseDir\org\folder\fileID
    /// (encrypted with the organization's key by the upload streams); the files table holds its
    /// details. The current user's rights come from the folder it is in.
    /// </summary>
    public partial class SILFileEngine : SILSubEngine, IFileEngine
    {
        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        /// <summary>Where the file's content is stored.</summary>
        public static DataFilePath StorePath(object instId, object folderId, object fileId)
        {
            return new DataFilePath(Convert.ToInt32(instId, CultureInfo.InvariantCulture), Convert.ToInt32(folderId, CultureInfo.InvariantCulture),
                Convert.ToString(fileId, CultureInfo.InvariantCulture));
        }

        private const string FileSelect = "SELECT files.*, users.RealName AS UploadUserRealname, folders.FolderPath, folders.Owner AS FolderOwner, folders.FolderType AS FolderTypeOfFile, folders.SystemType AS FolderSystemType, " +
                                          "(SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me) AS IsNew " +
                                          "FROM files LEFT JOIN users ON users.Username=files.UploadUsername LEFT JOIN folders ON folders.ID=files.FolderID ";

        /// <summary>The file row if the current user may do the action with it (error 2020 / 2010 otherwise).</summary>
        internal DataRow FileRow(string fileId, string action, int deleted = 0)
        {
            if (!long.TryParse(fileId, out long id))
            {
                Fail(ErrInvalidId, "Invalid file ID " + fileId);
                return null;
            }
            DataRow r = Row(FileSelect + "WHERE files.ID=@id AND files.Deleted=@d", P("@id", id, "@me", User.Username, "@d", deleted));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrFolderNotFound, "File " + fileId + " was not found");
                return null;
            }
            if (!User.MayXF(I(r, "InstID"), S(r, "FolderID"), I(r, "FolderTypeOfFile"), I(r, "FolderSystemType"), S(r, "FolderOwner"), action))
            {
                Fail(ErrForbidden, "No access to file " + fileId);
                return null;
            }
            return r;
        }

        public SILFile FileGetDetails(string fileId)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "listfiles");
            return r == null ? null : SILFile.FromRow(r, S(r, "FolderPath"));
        }

        /// <summary>The file a download reads: through a public link when one is given, else by the user's folder rights.</summary>
        public SILFile FileGetDetailsInternal(string fileId, string publicLinkId)
        {
            Engine.ClearError();
            if (!string.IsNullOrEmpty(publicLinkId))
            {
                if (!Engine.publicLinkEngine.IsLinkValidForFile(publicLinkId, fileId))
                    return null;
                DataRow pr = Row(FileSelect + "WHERE files.ID=@id AND files.Deleted=0", P("@id", fileId, "@me", User.Username));
                if (pr == null && Engine.ErrorCode == 0)
                    Fail(ErrFolderNotFound, "File " + fileId + " was not found");
                return pr == null ? null : SILFile.FromRow(pr, S(pr, "FolderPath"));
            }
            DataRow r = FileRow(fileId, "readfiles");
            return r == null ? null : SILFile.FromRow(r, S(r, "FolderPath"));
        }

        /// <summary>A package attachment the current user uploaded or may read through the package.</summary>
        public SILFile FileTempAttachmentGetDetails(string fileId)
        {
            Engine.ClearError();
            DataRow r = Row(FileSelect + "WHERE files.ID=@id AND files.Deleted=0 AND (files.UploadUsername=@me OR EXISTS (SELECT 1 FROM msgattachments a INNER JOIN msgboxes m ON m.MsgID=a.MsgID WHERE a.FileID=files.ID AND m.Username=@me AND m.Deleted=0))",
                P("@id", fileId ?? string.Empty, "@me", User.Username));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrFolderNotFound, "Attachment " + fileId + " was not found");
                return null;
            }
            return SILFile.FromRow(r, S(r, "FolderPath"));
        }

        public List<SILFile> FilesListAll(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending, bool newOnly)
        {
            Engine.ClearError();
            var parms = P("@me", User.Username, "@inst", User.InstID);
            string from = "FROM files LEFT JOIN users ON users.Username=files.UploadUsername LEFT JOIN folders ON folders.ID=files.FolderID WHERE files.Deleted=0 AND files.InstID=@inst";
            if (User.Permission < (int)UserPermissionType.Admin)
                from += " AND EXISTS (SELECT 1 FROM folderperms WHERE folderperms.ID=files.FolderID AND folderperms.Username=@me AND (folderperms.Permission & " + (1L << 22) + ")<>0)";
            if (newOnly)
                from += " AND EXISTS (SELECT 1 FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me)";
            string sort = "files." + SortColumn(sortBy, "OriginalFilename", "OriginalFilename", "FileSize", "UploadStamp", "UploadUsername");
            DataTable t = Page("SELECT files.*, users.RealName AS UploadUserRealname, folders.FolderPath, (SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=files.ID AND newfiles.Username=@me) AS IsNew",
                from, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => SILFile.FromRow(r, S(r, "FolderPath"))).ToList();
        }

        private SILFolder WritableFolder(int folderId)
        {
            SILFolder folder = Engine.folderEngine.FolderGetDetails(folderId);
            if (folder != null && !SILUtility.BitIsSet(folder.Relationship, 21))
            {
                Fail(ErrForbidden, "Not allowed to write files to folder " + folderId);
                return null;
            }
            return folder;
        }

        /// <summary>
        /// Whether the file may take the name in the folder: another file of that name is deleted where
        /// the folder allows overwriting (AllowFileOverwrite), refuses it where the folder keeps names
        /// unique (EnforceUniqueFilenames), and may stay beside it otherwise. A rename never takes a name in use.
        /// </summary>
        private bool NameFreeIn(int folderId, string name, string fileId, bool rename = false)
        {
            DataRow existing = Row("SELECT ID FROM files WHERE FolderID=@f AND OriginalFilename=@n AND Deleted=0 AND ID<>@self", P("@f", folderId, "@n", name, "@self", fileId));
            if (existing == null)
                return true;
            DataRow folder = Row("SELECT AllowFileOverwrite, EnforceUniqueFilenames FROM folders WHERE ID=@f", P("@f", folderId));
            if (!rename && I(folder, "AllowFileOverwrite") == 1)
                return Exec("UPDATE files SET Deleted=1 WHERE ID=@id", P("@id", L(existing, "ID")));
            if (rename || I(folder, "EnforceUniqueFilenames") == 1)
                return Fail(ErrAlreadyExists, "A file named " + name + " already exists in the folder");
            return true;
        }

        /// <summary>
        /// Copies a file row and its stored content (or the converted content, then of that file type) into the folder,
        /// uploaded by the given user (or the file's uploader); the new file's ID, or 0.
        /// </summary>
        internal int CopyFileRow(string fileId, SILFolder dest, string newName = "", int fileType = 0, byte[] content = null, string uploader = null)
        {
            DataRow r = Row("SELECT * FROM files WHERE ID=@id", P("@id", fileId));
            if (r == null || dest == null)
                return 0;
            var values = new Dictionary<string, object>();
            foreach (DataColumn c in r.Table.Columns)
                if (c.ColumnName != "ID")
                    values[c.ColumnName] = r[c];
            values["FolderID"] = dest.ID;
            values["InstID"] = dest.InstID;
            values["DownloadCount"] = 0;
            if (!string.IsNullOrEmpty(newName))
                values["OriginalFilename"] = values["Name"] = newName;
            if (uploader != null)
                values["UploadUsername"] = uploader;
            string newId = FileMakeNewID();
            values["ID"] = newId;
            var fs = m_globs.FileSystemFactory.Create();
            DataFilePath from = StorePath(r["InstID"], r["FolderID"], fileId), to = StorePath(dest.InstID, dest.ID, newId);
            if (content != null)
            {
                fs.CreateDirectoryIfNotExists(to.Folder);
                try
                {
                    values["Hash"] = ByteArrayUtility.Convert.ToHex(Core.Cryptography.Encryption.EncryptToFile(to, content, fs));
                }
                catch (Exception ex)
                {
                    Fail(3730, "Unable to store the converted content of file " + fileId + ": " + ex.Message);
                    return 0;
                }
                values["FileSize"] = content.LongLength;
                values["CurrentFileTypeID"] = fileType;
            }
            else if (fs.Exists(from))
            {
                fs.CreateDirectoryIfNotExists(to.Folder);
                var copied = fs.Copy(from, to);
                if (copied != null && !copied.IsSuccessful)
                {
                    Fail(3730, "Unable to copy the content of file " + fileId);
                    return 0;
                }
            }
            if (Insert("files", values) == 0 && Engine.ErrorCode != 0)
                return 0;
            return int.Parse(newId, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Copies the file into the folder, converted to the format (3 CSV, 4 XML) when one is given (see Converted);
        /// the copy keeps the file's uploader with keepOrigUploader, else the current user uploaded it.
        /// </summary>
        public int FileCopy(string fileId, int destinationFolderId, string format, string keepOrigUploader, bool audit, bool reserved, string reserved2)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "readfiles");
            if (r == null)
                return 0;
            SILFolder dest = WritableFolder(destinationFolderId);
            if (dest == null)
                return 0;
            if (!Converted(r, fileId, format, out int type, out string newName, out byte[] content))
                return 0;
            if (!NameFreeIn(dest.ID, string.IsNullOrEmpty(newName) ? S(r, "OriginalFilename") : newName, "0"))
                return 0;
            return CopyFileRow(fileId, dest, newName, type, content, SILUtility.StrToBool(keepOrigUploader) ? null : User.Username);
        }

        /// <summary>
        /// Moves the file into the folder (the path hash it was reached by is not needed). With a
        /// format (3 CSV, 4 XML) the converted file is stored there as a new file and the original deleted.
        /// The file keeps its uploader with keepOrigUploader, else the current user uploaded it.
        /// </summary>
        public bool FileMove(string fileId, int destinationFolderId, string pathHash, string format, string keepOrigUploader)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "deletefiles");
            if (r == null)
                return false;
            SILFolder dest = WritableFolder(destinationFolderId);
            if (dest == null)
                return false;
            if (!Converted(r, fileId, format, out int type, out string newName, out byte[] content))
                return false;
            string name = string.IsNullOrEmpty(newName) ? S(r, "OriginalFilename") : newName;
            if (!NameFreeIn(dest.ID, name, fileId))
                return false;
            string uploader = SILUtility.StrToBool(keepOrigUploader) ? S(r, "UploadUsername") : User.Username;
            if (content != null)
                return CopyFileRow(fileId, dest, newName, type, content, uploader) != 0 && FileDelete(fileId, false, false);
            var fs = m_globs.FileSystemFactory.Create();
            DataFilePath from = StorePath(r["InstID"], r["FolderID"], fileId), to = StorePath(dest.InstID, dest.ID, fileId);
            if (I(r, "FolderID") != dest.ID && fs.Exists(from))
            {
                fs.CreateDirectoryIfNotExists(to.Folder);
                var moved = fs.Move(from, to);
                if (moved != null && !moved.IsSuccessful)
                    return Fail(3730, "Unable to move the content of file " + fileId);
            }
            return Exec("UPDATE files SET FolderID=@f, InstID=@i, OriginalFilename=@n, Name=@n, UploadUsername=@u WHERE ID=@id", P("@f", dest.ID, "@i", dest.InstID, "@n", name, "@u", uploader, "@id", fileId));
        }

        public bool FileRename(string fileId, string folderId, string newName)
        {
            Engine.ClearError();
            if (string.IsNullOrWhiteSpace(newName) || !SILUtility.IsValidFileName(newName))
                return Fail(ErrNameInvalid, "Invalid file name '" + newName + "'");
            DataRow r = FileRow(fileId, "writefiles");
            if (r == null)
                return false;
            if (!NameFreeIn(I(r, "FolderID"), newName, fileId, true))
                return false;
            return Exec("UPDATE files SET OriginalFilename=@n, Name=@n WHERE ID=@id", P("@n", newName, "@id", fileId));
        }

        /// <summary>Deletes a file the current user may delete in its folder (checkAcl), with its audit entry.</summary>
        bool IFileEngine.FileDelete(string fileId, bool sendNotification, bool checkAcl)
        {
            Engine.ClearError();
            if (checkAcl && FileRow(fileId, "deletefiles") == null)
                return false;
            return FileDelete(fileId, true, true);
        }

        public bool FileCreateNewFileTokenForCurrentUser(string fileId)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "listfiles");
            return r != null && MarkNew(r, User.Username);
        }

        public bool FileDeleteNewFileTokenForCurrentUser(string fileId)
        {
            Engine.ClearError();
            DataRow r = FileRow(fileId, "listfiles");
            return r != null && Exec("DELETE FROM newfiles WHERE FileID=@f AND Username=@u", P("@f", fileId, "@u", User.Username));
        }

        private bool MarkNew(DataRow file, string username)
        {
            if (Count("SELECT COUNT(*) FROM newfiles WHERE FileID=@f AND Username=@u", P("@f", L(file, "ID"), "@u", username)) > 0)
                return true;
            return Insert("newfiles", new Dictionary<string, object> { { "InstID", I(file, "InstID") }, { "FolderID", I(file, "FolderID") }, { "FileID", L(file, "ID") }, { "Username", username } }) > 0;
        }

        /// <summary>The other user must be able to list the files of the file's folder.</summary>
        private DataRow ForOtherUser(string fileId, string userId, ref SILUser user)
        {
            DataRow r = FileRow(fileId, "listfiles");
            if (r == null)
                return null;
            SILUser other = Engine.userEngine.UserGetDetails(userId, false, false);
            if (other == null)
                return null;
            bool mayList = Count("SELECT COUNT(*) FROM " + SILFolderEngine.EntryRights("@f") + " WHERE Username=@u AND (Permission & " + (1L << 22) + ")<>0",
                               P("@f", I(r, "FolderID"), "@u", userId)) > 0 || (int)other.Permission >= (int)UserPermissionType.Admin && other.OrgID == I(r, "InstID");
            if (!mayList)
            {
                Fail(ErrForbidden, "User " + userId + " has no access to the file's folder");
                return null;
            }
            user = other;
            return r;
        }

        public bool FileCreateNewFileTokenForUser(string fileId, string userId, ref SILUser user)
        {
            Engine.ClearError();
            DataRow r = ForOtherUser(fileId, userId, ref user);
            return r != null && MarkNew(r, userId);
        }

        public bool FileDeleteNewFileTokensForUser(string fileId, string userId, ref SILUser user)
        {
            Engine.ClearError();
            DataRow r = ForOtherUser(fileId, userId, ref user);
            return r != null && Exec("DELETE FROM newfiles WHERE FileID=@f AND Username=@u", P("@f", fileId, "@u", userId));
        }

        /// <summary>For each user with rights on the file's folder: whether the file is new for that user.</summary>
        public List<FileIsNewForUserDto> FileGetPagedRenewInfo(string fileId, ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending)
        {
            Engine.ClearError();
            DataRow file = FileRow(fileId, "listfiles");
            if (file == null)
                return null;
            string sort = "users." + SortColumn(sortBy, "LoginName", "LoginName", "RealName", "Email");
            DataTable t = Page("SELECT users.*, (SELECT COUNT(*) FROM newfiles WHERE newfiles.FileID=@file AND newfiles.Username=users.Username) AS IsNew",
                "FROM users INNER JOIN " + SILFolderEngine.EntryRights("@folder") + " ON folderperms.Username=users.Username WHERE users.Deleted=0",
                P("@file", L(file, "ID"), "@folder", I(file, "FolderID")), ref collectionInfo, pageNum, perPage, sort, sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => new FileIsNewForUserDto { IsNew = I(r, "IsNew") != 0, User = SILUser.FromRow(r) }).ToList();
        }
    }
}
