namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    /// <summary>
    /// Rights given through a folder share: the file-level set only.
    /// </summary>
    public interface IFolderShareAclPermissions : IFolderAclPermissionsBase
    {
    }
}
