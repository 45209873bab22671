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

        /// <summary>
        /// Media type of the download; the controllers send it as Content-Type.
        /// </summary>
        public string ContentType { get; set; } = "application/octet-stream";

        // Names the Web API controllers read for the values above.
        public long? ContentLength => FileSize;

        /// <summary>
        /// The whole download as bytes, read from FileStream.
        /// </summary>
        public byte[] Content
        {
            get
            {
                if (FileStream == null)
                {
                    return null;
                }

                if (FileStream is MemoryStream memoryStream)
                {
                    return memoryStream.ToArray();
                }

                using (var copy = new MemoryStream())
                {
                    FileStream.CopyTo(copy);
                    return copy.ToArray();
                }
            }
        }
    }
}
