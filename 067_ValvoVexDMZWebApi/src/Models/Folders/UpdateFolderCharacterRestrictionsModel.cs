using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    ///     Defines the <see cref="UpdateFolderCharacterRestrictionsModel" />
    /// </summary>
    public class UpdateFolderCharacterRestrictionsModel : PatchModelBase
    {
        /// <summary>
        ///     Gets or sets the CharSet
        /// </summary>
        [SwaggerExcludeEnumValue(FolderCharSetType.UnicodeNoDotDashSpace)]
        public FolderCharSetType CharSet { get; set; }

        /// <summary>
        ///     Gets or sets the custom CharSet
        /// </summary>
        public string CustomCharSet { get; set; }

        /// <summary>
        ///     Gets or sets a value indicating whether replace illegal characters.
        /// </summary>
        public bool ReplaceIllegalCharacters { get; set; }

        /// <summary>
        ///     Gets or sets the character replacement value.
        /// </summary>
        public string ReplacementValue { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether apply settings to subfolders.
        /// </summary>
        public bool ApplyToSubfolders { get; set; }
    }
}
