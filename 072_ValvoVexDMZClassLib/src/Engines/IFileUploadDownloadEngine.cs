using System;
using System.Data;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Application.Contracts.FileSystem;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Checks the hash a client computed of a file it downloaded (error 3601 on a mismatch).</summary>
    public interface IFileUploadDownloadEngine
    {
        void ValidateDownload(string downloadId, string hash, string agentBrand, string agentVersion);

        void ValidateDownload(string fileId, long logId, string hash, string agentBrand, string agentVersion);
    }

    public partial class SILFileUploadDownloadEngine : SILSubEngine, IFileUploadDownloadEngine
    {
        public const int ErrHashMismatch = 3601;

        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILFileUploadDownloadEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        /// <summary>
        /// Starts an upload into a folder: the file gets a new ID and a row that stays deleted until
        /// FileEndUploadGood; the organization, the uploading user, the data file the content goes to
        /// ("folder ID/file ID") and the folder are handed back. Returns 40, or 10 with the error set.
        /// </summary>
        public int FileStartOfUpload(int folderId, ref string agentBrand, ref string agentVersion, ref string orgId, ref string userId,
            ref string originalFileName, long fileSize, ref string fileName, ref string externalCreator, ref string newFileId,
            ref string dataFile, ref DataFilePath dataFilePath, ref SILFolder folder)
        {
            Engine.ClearError();
            folder = SILFolder.FromID(Globs.objWrap, folderId.ToString(System.Globalization.CultureInfo.InvariantCulture));
            if (folder == null)
            {
                Fail(ErrFolderNotFound, "Folder " + folderId + " was not found");
                return (int)SILConst.EXIT_ERROR;
            }
            string id = Engine.fileEngine.FileMakeNewID();
            Insert("files", new System.Collections.Generic.Dictionary<string, object> { { "ID", id }, { "InstID", folder.InstID }, { "FolderID", folderId },
                    { "Name", fileName ?? string.Empty }, { "OriginalFilename", fileName ?? string.Empty }, { "FileSize", fileSize }, { "Deleted", 1 },
                    { "UploadStamp", Now }, { "UploadUsername", User.Username }, { "UploadAgentBrand", agentBrand ?? string.Empty },
                    { "UploadAgentVersion", agentVersion ?? string.Empty } });
            if (Engine.ErrorCode != 0)
                return (int)SILConst.EXIT_ERROR;
            newFileId = id;
            orgId = folder.InstID.ToString(System.Globalization.CultureInfo.InvariantCulture);
            userId = User.Username;
            dataFilePath = new DataFilePath(folder.InstID, folderId, id);
            dataFile = folderId.ToString(System.Globalization.CultureInfo.InvariantCulture) + "/" + id;
            return (int)SILConst.EXIT_SUCCESS;
        }

        /// <summary>
        /// Completes an upload started by FileStartOfUpload once its content is stored: the row gets
        /// its name, size and comment and is no longer deleted. Returns 40, or 10 with the error set.
        /// </summary>
        public int FileEndUploadGood(string fileId, int folderId, long fileSize, string hash, string dataFile, string fileName, string comment,
            bool integrityChecked, double elapsedSeconds, string uploadIP, string agentBrand, string agentVersion, string reserved,
            bool notify, bool overwrite)
        {
            Engine.ClearError();
            if (!Exec("UPDATE files SET Name=@n, OriginalFilename=@n, FileSize=@s, Hash=@h, UploadComment=@c, UploadIP=@ip, Deleted=0 WHERE ID=@id AND FolderID=@f",
                    P("@n", fileName ?? string.Empty, "@s", fileSize, "@h", hash ?? string.Empty, "@c", comment ?? string.Empty, "@ip", uploadIP ?? string.Empty,
                      "@id", fileId ?? string.Empty, "@f", folderId)))
                return (int)SILConst.EXIT_ERROR;
            return (int)SILConst.EXIT_SUCCESS;
        }

        /// <summary>A download of several files: the hash recorded for the download (of the zip the handler sent) must match.</summary>
        public void ValidateDownload(string downloadId, string hash, string agentBrand, string agentVersion)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT downloadhash.DownloadHash AS Hash FROM downloadhash " +
                               "WHERE downloadhash.DownloadID=@d AND downloadhash.Username=@u", P("@d", downloadId ?? string.Empty, "@u", User.Username));
            if (t == null)
                return;
            if (t.Rows.Count == 0)
            {
                Fail(ErrUserNotFound, "Download " + downloadId + " was not found");
                return;
            }
            foreach (DataRow r in t.Rows)
                if (!string.Equals(S(r, "Hash"), hash, StringComparison.OrdinalIgnoreCase))
                {
                    Fail(ErrHashMismatch, "The hash of download " + downloadId + " does not match");
                    return;
                }
        }

        /// <summary>One file: the hash must match the one stored at upload.</summary>
        public void ValidateDownload(string fileId, long logId, string hash, string agentBrand, string agentVersion)
        {
            Engine.ClearError();
            DataRow r = Engine.fileEngine.FileRow(fileId, "readfiles");
            if (r == null)
                return;
            bool match = string.Equals(S(r, "Hash"), hash, StringComparison.OrdinalIgnoreCase);
            Engine.LogAuditLong(AuditLogActions.File.DownloadHashCheck, r["InstID"], User.Username, r["FolderID"], S(r, "FolderPath"), fileId,
                S(r, "OriginalFilename"), logId.ToString(System.Globalization.CultureInfo.InvariantCulture), string.Empty, User.IPAddress, match ? 0 : ErrHashMismatch,
                agentBrand: agentBrand ?? string.Empty, agentVersion: agentVersion ?? string.Empty);
            if (!match)
                Fail(ErrHashMismatch, "The hash of file " + fileId + " does not match");
        }
    }
}
