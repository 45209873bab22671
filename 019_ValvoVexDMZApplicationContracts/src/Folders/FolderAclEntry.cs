/*
 * One folder ACL entry, giving its subject's type, two ids and name together with the permissions
 * it grants.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderAclEntry
    {
        public FolderAclEntryTypeEnum Type { get; set; }
        public string Id { get; set; }
        public string EntryId { get; set; }
        public string Name { get; set; }

        public IFolderAclPermissions Permissions { get; set; }
    }
}
