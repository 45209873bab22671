/*
 * Returns character restrictions beside the base error state. The DTO carries only the character
 * set, not the replacement or subfolder options.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderCharacterRestrictionsResult : HasErrorResult
    {
        public FolderCharacterRestrictionsDto FolderCharacterRestrictions { get; set; }
    }
}
