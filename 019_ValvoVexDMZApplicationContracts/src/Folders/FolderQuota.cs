/*
 * Groups a folder's quota size, its level, and a flag for applying it to files in subfolders.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderQuota
    {
        public long Quota { get; set; }
        public QuotaLevel QuotaLevel { get; set; }
        public bool ApplyToFilesInSubfolders { get; set; }
    }
}
