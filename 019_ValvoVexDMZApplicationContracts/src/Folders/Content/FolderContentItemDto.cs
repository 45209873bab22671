using System;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Content
{
    /// <summary>
    /// One entry in a folder listing, which can be either a file or a subfolder, as told by Type.
    /// </summary>
    public class FolderContentItemDto
    {
        /// <summary>
        /// Gets or sets the item id.
        /// </summary>
        /// <value>The identifier.</value>
        public int Id { get; set; }

        /// <summary>
        /// Gets or sets the item parent id.
        /// </summary>
        /// <value>The parent identifier.</value>
        public int ParentId { get; set; }

        /// <summary>
        /// Gets or sets the type of content item.
        /// </summary>
        /// <value>The type.</value>
        public ContentItemTypeEnum Type { get; set; }

        /// <summary>
        /// Gets or sets the item name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets item path.
        /// </summary>
        /// <value>The path.</value>
        public string Path { get; set; }

        /// <summary>
        /// Gets or sets the last update UTC time.
        /// </summary>
        /// <value>The last update UTC time.</value>
        public DateTime LastUpdateTime { get; set; }

        /// <summary>
        /// Gets or sets the size for files.
        /// </summary>
        /// <value>Size.</value>
        public long? Size { get; set; }

        /// <summary>
        /// Gets or sets the type of folder.
        /// </summary>
        /// <value>The type of folder.</value>
        public FolderTypeEnum? FolderType { get; set; }

        /// <summary>
        /// Gets a value indicating whether folder is shared.
        /// </summary>
        /// <value>True if folder is shared.</value>
        public bool? IsShared { get; set; }
    }
}
