using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the FolderMaintenanceSettingsModel
    /// </summary>
    public class FolderMaintenanceSettingsModel
    {
        /// <summary>
        /// Gets or sets the folder cleanup settings applied during maintenance.
        /// </summary>
        public FolderCleanup FolderCleanup { get; set; }

        /// <summary>
        /// Gets or sets the display new files for days.
        /// </summary>
        public int DisplayNewFilesForDays { get; set; }

        /// <summary>
        /// Gets or sets the folder quota.
        /// </summary>
        public FolderQuota FolderQuota { get; set; }
    }
}
