/*
 * Holds a folder's cleanup switch and the day counts after which old files and empty subfolders
 * are deleted.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderCleanup
    {
        public bool IsCleanupEnabled { get; set; }
        public int DeleteOldFilesAfterDays { get; set; }
        public int DeleteEmptySubfoldersAfterDays { get; set; }
    }
}
