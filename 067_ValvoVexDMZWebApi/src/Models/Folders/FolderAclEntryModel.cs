using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="FolderAclEntryModel" />
    /// </summary>
    public class FolderAclEntryModel
    {
        /// <summary>
        ///     Gets or sets the type
        /// </summary>
        public FolderAclEntryTypeEnum? Type { get; set; }
        /// <summary>
        ///     Gets or sets the id
        /// </summary>
        public string Id { get; set; }
        /// <summary>
        ///     Gets or sets the entryId
        /// </summary>
        public string EntryId { get; set; }
        /// <summary>
        ///     Gets or sets a value indicating whether user is a home folder user
        /// </summary>
        public bool IsHomeFolderUser { get; set; }
        /// <summary>
        ///     Gets or sets a value indicating whether this is editable
        /// </summary>
        public bool IsEditable { get; set; }
        /// <summary>
        ///     Gets or sets a value indicating whether this is deletable
        /// </summary>
        public bool IsDeletable { get; set; }
        /// <summary>
        ///     Gets or sets the permissions
        /// </summary>
        public FolderAclPermissionsModel Permissions { get; set; }
    }
}
