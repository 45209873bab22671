using ValvoVex.DMZ.Application.Contracts.Folders;

using System;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the <see cref="FolderContentItemModel" />
    /// </summary>
    public class FolderContentItemModel
    {
        /// <summary>
        /// Gets or sets the Id
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Gets or sets the parent folder Id
        /// </summary>
        public int ParentId { get; set; }

        /// <summary>
        /// Gets or sets the content type.
        /// </summary>
        public ContentItemTypeEnum Type { get; set; }

        /// <summary>
        /// Gets or sets the item name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the item last updated time.
        /// </summary>
        public DateTime LastUpdateTime { get; set; }

        /// <summary>
        /// Gets or sets the item path.
        /// </summary>
        public string Path { get; set; }

        /// <summary>
        /// Gets or sets the item size.
        /// </summary>
        /// <remarks>
        /// Used for Packages and Files
        /// </remarks>
        public long? Size { get; set; }

        /// <summary>
        /// Gets or sets the folder type.
        /// </summary>
        /// <remarks>
        /// Used for Mailboxes and Shared Folders
        /// </remarks>
        public FolderTypeEnum? FolderType { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether this is shared
        /// </summary>
        /// <remarks>
        /// Used for Mailboxes and Shared Folders
        /// </remarks>
        public bool? IsShared { get; set; }
    }
}
