namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Progress of an upload that can be resumed.
    /// </summary>
    public class ResumableFileUploadDto
    {
        /// <summary>
        /// Gets or sets the file identifier.
        /// </summary>
        /// <value>The file identifier.</value>
        public string FileId { get; set; }

        /// <summary>
        /// Gets or sets the size of the uploaded data in bytes.
        /// </summary>
        /// <value>The uploaded size in bytes.</value>
        public long Bytes { get; set; }

        /// <summary>
        /// Gets or sets the max size of the chunk.
        /// </summary>
        /// <value>The max size of the chunk.</value>
        public long MaxChunkSize { get; set; }
    }
}
