using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the FolderFileMasksSettingsModel
    /// </summary>
    public class FolderFileMasksSettingsModel
    {
        /// <summary>
        /// Gets or sets the match rule.
        /// </summary>
        public FileMaskMatchingRuleEnum Rule { get; set; }

        /// <summary>
        /// Gets or sets the masks.
        /// </summary>
        public string[] Masks { get; set; }
    }
}
