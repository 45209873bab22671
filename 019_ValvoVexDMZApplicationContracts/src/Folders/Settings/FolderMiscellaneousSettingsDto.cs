/*
 * Reports miscellaneous folder flags and a sort field as plain values.
 * UpdateFolderMiscellaneousRequest carries the same five as nullables, so each can be left
 * unchanged.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class FolderMiscellaneousSettingsDto
    {
        public bool HideHistory { get; set; }
        public bool CreateThumbnails { get; set; }
        public bool EnforceUniqueFilenames { get; set; }
        public bool AllowFileOverwrite { get; set; }
        public FileListSortField CustomSortField { get; set; }
    }
}
