/*
 * Patch body for folder maintenance settings: cleanup, quota and the number of days files are
 * shown as new, with a flag to apply the change to subfolders.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    public class UpdateFolderMaintenanceSettingsModel : PatchModelBase
    {
        public FolderCleanup FolderCleanup { get; set; }
        public int? DisplayNewFilesForDays { get; set; }
        public FolderQuota FolderQuota { get; set; }

        public bool ApplyToSubfolders { get; set; }
    }
}
