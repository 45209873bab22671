using System.IO;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Downloaded file content along with its metadata.
    /// </summary>
    public class DownloadFileResult : HasErrorResult
    {
        public string Filename { get; set; }

        public string OriginalFilename { get; set; }

        public long FileSize { get; set; }

        public string Hash { get; set; }

        /// <summary>
        /// A stream handed to the caller, who is responsible for disposing of it.
        /// </summary>
        public Stream FileStream { get; set; }
    }
}
