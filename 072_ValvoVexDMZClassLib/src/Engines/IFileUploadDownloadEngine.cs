using System;
using System.Data;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Checks the hash a client computed of a file it downloaded (error 3601 on a mismatch).</summary>
    public interface IFileUploadDownloadEngine
    {
        void ValidateDownload(string downloadId, string hash, string agentBrand, string agentVersion);

        void ValidateDownload(string fileId, long logId, string hash, string agentBrand, string agentVersion);
    }

    public class SILFileUploadDownloadEngine : SILSubEngine, IFileUploadDownloadEngine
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

        /// <summary>A download of several files: every file's hash recorded for the download must match.</summary>
        public void ValidateDownload(string downloadId, string hash, string agentBrand, string agentVersion)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT filedownloadhash.Hash FROM filedownloadhash INNER JOIN downloadhash ON downloadhash.DownloadID=filedownloadhash.DownloadID " +
                               "WHERE filedownloadhash.DownloadID=@d AND downloadhash.Username=@u", P("@d", downloadId ?? string.Empty, "@u", User.Username));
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
