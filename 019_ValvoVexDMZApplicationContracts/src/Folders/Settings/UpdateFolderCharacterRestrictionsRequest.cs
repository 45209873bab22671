/*
 * Sets character rules for the folder in the base Id, with optional replacement of illegal
 * characters and a subfolder flag. Unlike the sibling update requests, its fields are not
 * nullable.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderCharacterRestrictionsRequest : FolderRequest
    {
        public FolderCharSetType CharSet { get; set; }
        public string CustomCharSet { get; set; }
        public bool ReplaceIllegalCharacters { get; set; }
        public string ReplacementValue { get; set; }
        public bool ApplyToSubfolders { get; set; }
    }
}
