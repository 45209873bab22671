/*
 * Upload request for the folder in the base Id. UploadType starts non-null unless a caller assigns
 * null.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderUploadFileRequest : FolderRequest
    {
        public FolderUploadFileRequest()
        {
        }

        public FolderUploadFileRequest(int id) : base(id)
        {
        }

        public string UploadType { get; set; } = "";
    }
}
