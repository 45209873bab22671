/*
 * One chunk of an upload into the folder in the base Id: file id, chunk size, hash, and the byte
 * range as a System.Net.Http Content-Range value.
 */
using System.Net.Http.Headers;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderUploadFilePartRequest : FolderRequest
    {
        public FolderUploadFilePartRequest()
        {
        }

        public FolderUploadFilePartRequest(int id) : base(id)
        {
        }

        public string FileId { get; set; }
        public long ChunkSize { get; set; }
        public ContentRangeHeaderValue UploadRange { get; set; }
        public string FileHash { get; set; }
    }
}
