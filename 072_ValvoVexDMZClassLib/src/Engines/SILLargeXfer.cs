using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Start, end and abort of one file upload or download through the web: the files row of an
    /// upload (Deleted=2 while the content arrives), the download count and the audit log.
    /// </summary>
    public class SILLargeXfer
    {
        private readonly SILGlobals m_globs;

        public SILLargeXfer(ref SILGlobals globs)
        {
            m_globs = globs;
        }

        public int ErrorCode { get; private set; }

        public string ErrorDescription { get; private set; } = string.Empty;

        private SILEngine Engine => m_globs.objEngine;
        private SILCurrentUser User => m_globs.objUser;
        private DbConn Conn => m_globs.objWrap.Connection;

        private bool Fail(int code, string description)
        {
            ErrorCode = code;
            ErrorDescription = description;
            m_globs.objDebug.Log(LogLev.Error, "SILLargeXfer: " + code + " " + description);
            return false;
        }

        private bool TakeEngineError()
        {
            return Fail(Engine.ErrorCode == 0 ? 2020 : Engine.ErrorCode, Engine.ErrorDescription);
        }

        private static Dictionary<string, object> P(params object[] nv)
        {
            var d = new Dictionary<string, object>();
            for (int i = 0; i + 1 < nv.Length; i += 2)
                d[(string)nv[i]] = nv[i + 1] ?? DBNull.Value;
            return d;
        }

        private bool Exec(string sql, Dictionary<string, object> p)
        {
            string reason = "no connection";
            if (Conn == null || !Conn.DoExec(sql, p, out reason))
                return Fail(1000, "Database error: " + reason);
            return true;
        }

        /// <summary>
        /// Starts an upload into the folder (0: as a package attachment of the user): checks the user
        /// may write there and that the name is free (unless the folder allows overwriting), and adds
        /// the file row. Hands back the file's ID and where its content goes.
        /// </summary>
        public bool StartLargeFileUpload(string folderId, bool reserved, string fileName, long fileSize, string uploadStamp,
            string agentBrand, string agentVersion, string ipAddress, string comment, ref string fileId, ref string errorDescription,
            ref DataFilePath filePath, ref string type, ref string description, ref string folderPath, ref string status, ref int folderType)
        {
            ErrorCode = 0;
            ErrorDescription = string.Empty;
            if (!int.TryParse(folderId, out int fid))
                return Fail(2056, "Invalid folder ID " + folderId);
            if (string.IsNullOrWhiteSpace(fileName) || !SILUtility.IsValidFileName(fileName))
                return Fail(2076, "Invalid file name '" + fileName + "'");
            // Folder 0: a package attachment, kept in the user's attachment folder.
            SILFolder folder = fid == 0 ? new MailboxEngine(Engine, m_globs).AttachmentFolder(User.Username) : Engine.folderEngine.FolderGetDetails(fid);
            if (folder == null)
                return TakeEngineError();
            fid = folder.ID;
            if (!SILUtility.BitIsSet(folder.Relationship, 21))
                return Fail(2010, "Not allowed to upload to folder " + folderId);
            string existing = Conn.ReadValue("SELECT ID FROM files WHERE FolderID=@f AND OriginalFilename=@n AND Deleted=0", P("@f", fid, "@n", fileName));
            if (!string.IsNullOrEmpty(existing))
            {
                if (folder.AllowFileOverwrite == 0)
                {
                    errorDescription = "A file named " + fileName + " already exists in the folder";
                    return Fail(2088, errorDescription);
                }
            }
            fileId = Engine.fileEngine.FileMakeNewID();
            DataSet ds = Conn.DoRead_DS("INSERT INTO files (ID, InstID, FolderID, ParentID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername, UploadIP, UploadComment, UploadAgentBrand, UploadAgentVersion) " +
                                        "VALUES (@id, @i, @f, 0, @n, @n, @s, 2, @now, @u, @ip, @c, @ab, @av); SELECT @id",
                P("@id", fileId, "@i", folder.InstID, "@f", fid, "@n", fileName, "@s", fileSize, "@now", uploadStamp, "@u", User.Username, "@ip", ipAddress ?? string.Empty,
                  "@c", comment ?? string.Empty, "@ab", agentBrand ?? string.Empty, "@av", agentVersion ?? string.Empty), out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return Fail(1000, "Unable to add the file: " + reason);
            fileId = Convert.ToString(ds.Tables[0].Rows[0][0], CultureInfo.InvariantCulture);
            filePath = new DataFilePath(folder.InstID, fid, fileId);
            m_globs.FileSystemFactory.Create().CreateDirectoryIfNotExists(filePath.Folder);
            folderPath = folder.FolderPath;
            folderType = folder.FolderType;
            status = "uploading";
            return true;
        }

        /// <summary>Completes an upload: the file row gets its size, hash and scan results and becomes visible; a file of the same name is replaced.</summary>
        public bool EndLargeFileUpload(string fileId, string folderId, long fileSize, string reserved1, string reserved2, string reserved3,
            string fileName, string comments, string hash, bool integrityVerified, string reserved4, double duration, bool reserved5,
            string reserved6, bool avScanned, bool customScanned, string scannerName, string scannerId, string scanError,
            string secondScannerName, string secondScannerId, string secondScanError, ref string dlpViolation, string hashAlgorithm)
        {
            ErrorCode = 0;
            DataSet ds = Conn.DoRead_DS("SELECT * FROM files WHERE ID=@id AND Deleted=2 AND UploadUsername=@u", P("@id", fileId ?? string.Empty, "@u", User.Username), out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return Fail(2020, "No upload of file " + fileId + " is in progress");
            DataRow r = ds.Tables[0].Rows[0];
            if (!Exec("UPDATE files SET Deleted=1 WHERE FolderID=@f AND OriginalFilename=@n AND Deleted=0 AND ID<>@id", P("@f", r["FolderID"], "@n", r["OriginalFilename"], "@id", fileId)))
                return false;
            if (!Exec("UPDATE files SET Deleted=0, FileSize=@s, Hash=@h, UploadComment=@c, UploadIntegrity=@iv, VirusChecked=@av, CScanName=@cs, DLPViolation=@dlp, DLPMetaData=@dlpText WHERE ID=@id",
                    P("@s", fileSize, "@h", hash ?? string.Empty, "@c", comments ?? string.Empty, "@iv", integrityVerified ? 1 : 0, "@av", avScanned ? 1 : 0,
                      "@cs", scannerName ?? string.Empty, "@dlp", string.IsNullOrEmpty(dlpViolation) ? 0 : 1, "@dlpText", dlpViolation ?? string.Empty, "@id", fileId)))
                return false;
            Exec("UPDATE folders SET LastContentActivityStamp=@now WHERE ID=@f", P("@now", DateTime.Now, "@f", r["FolderID"]));
            Engine.LogAuditLong(AuditLogActions.File.Upload, r["InstID"], User.Username, r["FolderID"], string.Empty, fileId, fileName,
                string.Empty, string.Empty, User.IPAddress, 0, xferSize: fileSize, duration: duration);
            return true;
        }

        /// <summary>Abandons an upload: its file row and any content received are removed.</summary>
        public void AbortLargeFileUpload(string fileId, string folderId, string fileName, string errorCode, string errorDescription,
            string reserved, bool reserved2, string reserved3, string scannerName)
        {
            DataSet ds = Conn?.DoRead_DS("SELECT * FROM files WHERE ID=@id AND Deleted=2", P("@id", fileId ?? string.Empty), out string reason);
            if (ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return;
            DataRow r = ds.Tables[0].Rows[0];
            Exec("DELETE FROM files WHERE ID=@id", P("@id", fileId));
            try
            {
                m_globs.FileSystemFactory.Create().Delete(SILFileEngine.StorePath(r["InstID"], r["FolderID"], fileId));
            }
            catch (IOException)
            {
            }
            int.TryParse(errorCode, out int code);
            Engine.LogAuditLong(AuditLogActions.File.Upload, r["InstID"], User.Username, r["FolderID"], string.Empty, fileId, fileName,
                string.Empty, string.Empty, User.IPAddress, code == 0 ? 1 : code, message: errorDescription ?? string.Empty, cscanName: scannerName ?? string.Empty);
        }

        /// <summary>Starts a download: the file must exist and the user may read it (or the public link allows it).</summary>
        public bool StartLargeFileDownload(string fileId, string reserved, string agentBrand, string agentVersion, string ipAddress, string username,
            out int folderId, out string fileOwner, out string fileName, out DataFilePath filePath, out string fileNumber, out string notificationId,
            out string logStatus, out string ownerRealName, out string ownerEmail, out int folderType, string publicLinkId = "")
        {
            folderId = 0;
            fileOwner = fileName = fileNumber = notificationId = logStatus = ownerRealName = ownerEmail = string.Empty;
            filePath = null;
            folderType = 0;
            ErrorCode = 0;
            SILFile file = Engine.fileEngine.FileGetDetailsInternal(fileId, publicLinkId);
            if (file == null)
                return TakeEngineError();
            folderId = int.Parse(file.FolderID, CultureInfo.InvariantCulture);
            fileOwner = file.UploadUsername;
            ownerRealName = file.UploadUserRealname;
            fileName = file.OriginalFilename;
            fileNumber = file.ID;
            filePath = new DataFilePath(int.Parse(file.OrgID, CultureInfo.InvariantCulture), folderId, file.ID);
            return true;
        }

        /// <summary>Completes a download: counts it (also on its public link) and writes the audit entry.</summary>
        public bool EndLargeFileDownload(string fileId, string folderId, string agentBrand, string agentVersion, string logStatus, bool sendNotification,
            string pszNotifyAddr, double durationInSeconds, string fileType, out string pszErrorDescription, bool fIsMultipleFileDownload, string publicLinkId = "")
        {
            pszErrorDescription = string.Empty;
            if (!Exec("UPDATE files SET DownloadCount=DownloadCount+1 WHERE ID=@id", P("@id", fileId ?? string.Empty)))
            {
                pszErrorDescription = ErrorDescription;
                return false;
            }
            Exec("DELETE FROM newfiles WHERE FileID=@id AND Username=@u", P("@id", fileId, "@u", User.Username));
            if (!string.IsNullOrEmpty(publicLinkId))
                Exec("UPDATE publiclinks SET DownloadCount=DownloadCount+1 WHERE ID=@l", P("@l", publicLinkId));
            Engine.LogAuditLong(AuditLogActions.File.Download, User.InstID, User.Username, folderId, string.Empty, fileId, string.Empty,
                string.Empty, string.Empty, User.IPAddress, 0, agentBrand: agentBrand ?? string.Empty, agentVersion: agentVersion ?? string.Empty, duration: durationInSeconds);
            return true;
        }

        /// <summary>Records a failed download in the audit log.</summary>
        public void AbortLargeFileDownload(string fileId, string folderId, string agentBrand, string agentVersion, string dtePfn, bool sendNotification,
            string pszNotifyAddr, string errorCode)
        {
            int.TryParse(errorCode, out int code);
            Engine.LogAuditLong(AuditLogActions.File.Download, User.InstID, User.Username, folderId, string.Empty, fileId, string.Empty,
                string.Empty, string.Empty, User.IPAddress, code == 0 ? 1 : code, message: dtePfn ?? string.Empty);
        }
    }
}
