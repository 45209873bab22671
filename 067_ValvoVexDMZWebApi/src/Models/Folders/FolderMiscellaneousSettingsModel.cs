using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the FolderMiscellaneousSettingsModel
    /// </summary>
    public class FolderMiscellaneousSettingsModel
    {
        /// <summary>
        /// Gets or sets a value indicating whether hide history.
        /// </summary>
        public bool HideHistory { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether create thumbnails.
        /// </summary>
        public bool CreateThumbnails { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether enforce unique filenames.
        /// </summary>
        public bool EnforceUniqueFilenames { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether allow file overwrite.
        /// </summary>
        public bool AllowFileOverwrite { get; set; }

        /// <summary>
        /// Gets or sets the custom sort field.
        /// </summary>
        public FileListSortField CustomSortField { get; set; }
    }
}
