/*
 * State of a resumable upload: the file id, a byte count and the maximum chunk size.
 */
namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class ResumableFileUploadModel
    {
        public string FileId { get; set; }
        public long Bytes { get; set; }

        public long MaxChunkSize { get; set; }
    }
}
