using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the UpdateFolderFileMasksSettingsModel
    /// </summary>
    public class UpdateFolderFileMasksSettingsModel : PatchModelBase
    {
        /// <summary>
        /// Gets or sets the match rule.
        /// </summary>
        public FileMaskMatchingRuleEnum? Rule { get; set; }

        /// <summary>
        /// Gets or sets the masks.
        /// </summary>
        public string[] Masks { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether apply settings to subfolders.
        /// </summary>
        public bool ApplyToSubfolders { get; set; }
    }
}
