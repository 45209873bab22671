using ValvoVex.DMZ.Application.Contracts.Folders.Acls;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="FolderAclPermissionsModel" />
    /// </summary>
    public class FolderAclPermissionsModel
    {
        /// <summary>
        ///     Gets or sets a value indicating whether this ReadFiles
        /// </summary>
        public bool ReadFiles { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this WriteFiles
        /// </summary>
        public bool WriteFiles { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this DeleteFiles
        /// </summary>
        public bool DeleteFiles { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this ListFiles
        /// </summary>
        public bool ListFiles { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this Notify
        /// </summary>
        public bool Notify { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this AddDeleteSubfolders
        /// </summary>
        public bool AddDeleteSubfolders { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this Share
        /// </summary>
        public bool Share { get; set; }

        /// <summary>
        ///     Gets or sets the SharePermissions
        /// </summary>
        public FolderShareAclPermissionsModel SharePermissions { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this Admin
        /// </summary>
        public bool Admin { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether this ListUsers
        /// </summary>
        public bool ListUsers { get; set; }
    }
}
