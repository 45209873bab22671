/*
 * Full file details, extending the simple file resource model with organization, folder, file
 * types, upload source, DLP results, download count, original name and hash.
 */
using ValvoVex.DMZ.Application.Contracts.Files.Enum;

namespace ValvoVex.DMZ.WebApi.Models.Files
{
    public class FileDetailsModel : SimpleFileResourceModel
    {
        public string OrgID { get; set; }
        /// <summary>
        /// FolderID is an int here, whereas DestinationFolderId in the copy/move body is a string.
        /// </summary>
        public int FolderID { get; set; }
        public FileTypeEnum OriginalFileType { get; set; }
        public FileTypeEnum CurrentFileType { get; set; }
        public string UploadComment { get; set; }
        public string UploadIP { get; set; }
        public string UploadAgentBrand { get; set; }
        public string UploadAgentVersion { get; set; }
        public int UploadIntegrity { get; set; }
        public bool DLPChecked { get; set; }
        public int DLPMetaData { get; set; }
        public string DLPViolation { get; set; }
        public bool DLPBlocked { get; set; }
        public string UploadUsername { get; set; }
        public string UploadUserFullName { get; set; }
        public int DownloadCount { get; set; }
        public string OriginalFilename { get; set; }
        public string Hash { get; set; }
    }
}
