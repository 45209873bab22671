/*
 * Returns the miscellaneous settings block in reply to an update, beside the base error state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderMiscellaneousSettingsResult : HasErrorResult
    {
        public FolderMiscellaneousSettingsDto FolderMiscellaneousSettings { get; set; }
    }
}
