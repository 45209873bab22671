/*
 * Folder request that also names one ACL entry by EntryId.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public class FolderAclRequest : FolderRequest
    {
        public string EntryId { get; set; }
    }
}
