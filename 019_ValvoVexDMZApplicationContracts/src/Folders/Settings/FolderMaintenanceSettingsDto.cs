/*
 * Reports maintenance settings: the cleanup block, the DisplayNewFilesForDays count, and the quota
 * block.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class FolderMaintenanceSettingsDto
    {
        public FolderCleanup FolderCleanup { get; set; }
        public int DisplayNewFilesForDays { get; set; }
        public FolderQuota FolderQuota { get; set; }
    }
}
