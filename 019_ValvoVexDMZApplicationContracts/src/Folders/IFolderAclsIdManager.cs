/*
 * Converts between a folder ACL entry and a string id.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public interface IFolderAclsIdManager
    {
        string GetNewId(FolderAclEntry folderAclEntry);
        FolderAclEntry ParseId(string id);
    }
}
