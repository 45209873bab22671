/*
 * Partial update of miscellaneous folder flags and the sort field. A property left null means keep
 * the current value, and each ShouldChange method reports whether one was given. HasFieldsToUpdate
 * combines the five checks with OR, so a handler can skip a request that has nothing to change.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class UpdateFolderMiscellaneousRequest : FolderRequest, IUpdateRequest
    {
        /// <summary>
        /// false is a real value here: HideHistory = false turns the setting off, while null leaves
        /// it as it is.
        /// </summary>
        public bool? HideHistory { get; set; }
        public bool? CreateThumbnails { get; set; }
        public bool? EnforceUniqueFilenames { get; set; }
        public bool? AllowFileOverwrite { get; set; }
        public FileListSortField? CustomSortField { get; set; }
        public bool ApplyToSubfolders { get; set; }

        public bool ShouldChangeHideHistory()
        {
            return HideHistory.HasValue;
        }

        public bool ShouldChangeCreateThumbnails()
        {
            return CreateThumbnails.HasValue;
        }

        public bool ShouldChangeEnforceUniqueFilenames()
        {
            return EnforceUniqueFilenames.HasValue;
        }

        public bool ShouldChangeAllowFileOverwrite()
        {
            return AllowFileOverwrite.HasValue;
        }

        public bool ShouldChangeCustomSortField()
        {
            return CustomSortField.HasValue;
        }

        /// <summary>
        /// ApplyToSubfolders is not among the checks, so a request that sets only that flag returns
        /// false.
        /// </summary>
        public bool HasFieldsToUpdate()
        {
            return
                ShouldChangeHideHistory() ||
                ShouldChangeCreateThumbnails() ||
                ShouldChangeEnforceUniqueFilenames() ||
                ShouldChangeAllowFileOverwrite() ||
                ShouldChangeCustomSortField();
        }
    }
}
