/*
 * Full folder permission set: the base file and listing flags plus subfolder, share and admin
 * rights and nested share permissions.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public interface IFolderAclPermissions : IFolderAclPermissionsBase
    {
        bool AddDeleteSubfolders { get; set; }
        bool Share { get; set; }
        bool Admin { get; set; }
        IFolderShareAclPermissions SharePermissions { get; set; }
    }
}
