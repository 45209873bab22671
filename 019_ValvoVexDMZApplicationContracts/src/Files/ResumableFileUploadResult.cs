using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Upload progress for resuming an upload.
    /// </summary>
    public class ResumableFileUploadResult : HasErrorResult
    {
        /// <summary>
        /// Gets or sets the result of resumable file upload.
        /// </summary>
        /// <value>The resumable file upload result.</value>
        public ResumableFileUploadDto ResumableFileUpload { get; set; }
    }
}
