/*
 * Reports a folder's file mask matching rule and its masks as an array.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class FolderFileMasksSettingsDto
    {
        public FileMaskMatchingRuleEnum Rule { get; set; }
        public string[] Masks { get; set; }
    }
}
