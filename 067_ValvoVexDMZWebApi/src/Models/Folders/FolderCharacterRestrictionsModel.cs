using ValvoVex.DMZ.Application.Contracts.Folders.Settings;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="FolderCharacterRestrictionsModel" />
    /// </summary>
    public class FolderCharacterRestrictionsModel
    {
        /// <summary>
        ///     Gets or sets the CharSet
        /// </summary>
        public FolderCharSetType CharSet { get; set; }
        /// <summary>
        ///     Gets or sets the custom CharSet
        /// </summary>
        public string CustomCharSet { get; set; }
    }
}
