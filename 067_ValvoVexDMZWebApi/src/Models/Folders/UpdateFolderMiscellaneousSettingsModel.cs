/*
 * Patch body for miscellaneous folder settings. Each setting is nullable so unset values can be
 * told apart from explicit ones, while ApplyToSubfolders is a plain bool that defaults to false.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    public class UpdateFolderMiscellaneousSettingsModel : PatchModelBase
    {
        public bool? HideHistory { get; set; }
        public bool? CreateThumbnails { get; set; }
        public bool? EnforceUniqueFilenames { get; set; }
        public bool? AllowFileOverwrite { get; set; }
        public FileListSortField? CustomSortField { get; set; }

        public bool ApplyToSubfolders { get; set; }
    }
}
