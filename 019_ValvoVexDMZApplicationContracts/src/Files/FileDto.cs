using System;
using ValvoVex.DMZ.Application.Contracts.Files.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// A file together with its upload and scanning metadata.
    /// </summary>
    public class FileDto
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>The identifier.</value>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the path.
        /// </summary>
        /// <value>The path.</value>
        public string Path { get; set; }

        /// <summary>
        /// Gets or sets the size.
        /// </summary>
        /// <value>The size.</value>
        public long Size { get; set; }

        /// <summary>
        /// Gets or sets the upload stamp.
        /// </summary>
        /// <value>The upload stamp.</value>
        public DateTime UploadStamp { get; set; }

        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>The identifier.</value>
        public string OrgID { get; set; }

        /// <summary>
        /// Gets or sets the folder identifier.
        /// </summary>
        /// <value>The folder identifier.</value>
        public string FolderID { get; set; }

        /// <summary>
        /// Gets or sets the type of the original file.
        /// </summary>
        /// <value>The type of the original file.</value>
        public FileTypeEnum OriginalFileType { get; set; }

        /// <summary>
        /// Gets or sets the type of the current file.
        /// </summary>
        /// <value>The type of the current file.</value>
        public FileTypeEnum CurrentFileType { get; set; }

        /// <summary>
        /// Gets or sets the upload comment.
        /// </summary>
        /// <value>The upload comment.</value>
        public string UploadComment { get; set; }

        /// <summary>
        /// Gets or sets the upload IP.
        /// </summary>
        /// <value>The upload IP.</value>
        public string UploadIP { get; set; }

        /// <summary>
        /// Gets or sets the upload agent brand.
        /// </summary>
        /// <value>The upload agent brand.</value>
        public string UploadAgentBrand { get; set; }

        /// <summary>
        /// Gets or sets the upload agent version.
        /// </summary>
        /// <value>The upload agent version.</value>
        public string UploadAgentVersion { get; set; }

        /// <summary>
        /// Gets or sets the upload integrity.
        /// </summary>
        /// <value>The upload integrity.</value>
        public int UploadIntegrity { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [DLP checked].
        /// </summary>
        /// <value><c>true</c> if [DLP check]; otherwise, <c>false</c>.</value>
        public bool DLPChecked { get; set; }

        /// <summary>
        /// Gets or sets the DLP meta data.
        /// </summary>
        /// <value>The DLP meta data.</value>
        public int DLPMetaData { get; set; }

        /// <summary>
        /// Gets or sets the DLP violation.
        /// </summary>
        /// <value>The DLP violation.</value>
        public string DLPViolation { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [DLP blocked].
        /// </summary>
        /// <value><c>true</c> if [DLP blocked]; otherwise, <c>false</c>.</value>
        public bool DLPBlocked { get; set; }

        /// <summary>
        /// Gets or sets the name of the upload user.
        /// </summary>
        /// <value>The name of the upload user.</value>
        public string UploadUsername { get; set; }

        /// <summary>
        /// Gets or sets the real name of the upload user.
        /// </summary>
        /// <value>The real name of the upload user.</value>
        public string UploadUserRealname { get; set; }

        /// <summary>
        /// Gets or sets the download count.
        /// </summary>
        /// <value>The download count.</value>
        public int DownloadCount { get; set; }

        /// <summary>
        /// Gets or sets the original filename.
        /// </summary>
        /// <value>The original filename.</value>
        public string OriginalFilename { get; set; }

        /// <summary>
        /// Gets or sets the hash.
        /// </summary>
        /// <value>The hash</value>
        public string Hash { get; set; }

        /// <summary>
        /// Tells whether the file is marked as new, without a per-user view.
        /// </summary>
        public bool IsNew { get; set; }
    }
}
