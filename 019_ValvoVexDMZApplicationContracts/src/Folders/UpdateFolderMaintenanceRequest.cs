/*
 * Partial update of maintenance settings for the folder in the base Id. The cleanup block, the
 * quota block and DisplayNewFilesForDays each change only when not null, and each Should method
 * tests one of them.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class UpdateFolderMaintenanceRequest : FolderRequest
    {
        public FolderCleanup FolderCleanup { get; set; }

        public int? DisplayNewFilesForDays { get; set; }

        public FolderQuota FolderQuota { get; set; }

        public bool ApplyToSubfolders { get; set; }

        public bool ShouldChangeFolderCleanup()
        {
            return this.FolderCleanup != null;
        }

        public bool ShouldChangeFolderQuota()
        {
            return this.FolderQuota != null;
        }

        public bool ShouldChangeDisplayNewFilesForDays()
        {
            return DisplayNewFilesForDays.HasValue;
        }

        /// <summary>
        /// ApplyToSubfolders alone does not make this true. If only DisplayNewFilesForDays = 0 is
        /// set, this still returns true, because 0 is a value.
        /// </summary>
        public bool HasFieldsToUpdate()
        {
            return
                ShouldChangeDisplayNewFilesForDays() ||
                ShouldChangeFolderCleanup() ||
                ShouldChangeFolderQuota();
        }
    }
}
