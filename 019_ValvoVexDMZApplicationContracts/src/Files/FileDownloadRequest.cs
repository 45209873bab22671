/*
 * Download request for a file id, with an optional public link id and a flag for multi-file
 * downloads.
 */
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class FileDownloadRequest : PublicLinkFileRequest
    {
        public FileDownloadRequest()
        {
        }

        public FileDownloadRequest(string id, bool isMultipleFileDownload = false)
            : base(id)
        {
            this.IsMultipleFileDownload = isMultipleFileDownload;
        }

        /// <summary>
        /// DefaultValue only describes the default; the bool starts false on its own.
        /// </summary>
        [DefaultValue(false)]
        public bool IsMultipleFileDownload { get; set; }
    }
}
