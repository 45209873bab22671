/*
 * Returns the folder's file mask rule and masks in reply to an update, beside the base error
 * state.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderFileMasksSettingsResult : HasErrorResult
    {
        public FolderFileMasksSettingsDto FolderFileMasksSettings { get; set; }
    }
}
