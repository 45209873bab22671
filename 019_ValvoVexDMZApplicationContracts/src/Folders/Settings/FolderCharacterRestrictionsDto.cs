/*
 * Reports a folder's character set choice and any custom character set string.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class FolderCharacterRestrictionsDto
    {
        public FolderCharSetType CharSet { get; set; }
        public string CustomCharSet { get; set; }
    }
}
