using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the <see cref="FolderCopyMoveModel" />.
    /// </summary>
    public class FolderCopyMoveModel
    {
        /// <summary>
        /// Gets or sets the destination folder ID.
        /// </summary>
        public int DestinationFolderId { get; set; }
    }
}
