/*
 * Splits folder ACL flags into two sets. The base set holds six file and listing rights. The
 * extended set adds subfolder, share and admin flags plus a nested share permissions object.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Acls
{
    public interface IFolderAclPermissionsBase
    {
        bool ReadFiles { get; set; }

        bool WriteFiles { get; set; }

        bool DeleteFiles { get; set; }

        bool ListFiles { get; set; }

        bool Notify { get; set; }

        bool ListUsers { get; set; }
    }

    public interface IFolderAclPermissions
        : IFolderAclPermissionsBase
    {
        bool AddDeleteSubfolders { get; set; }

        bool Share { get; set; }

        bool Admin { get; set; }

        /// <summary>
        /// Share rights are held in a separate object rather than as flags on this one.
        /// </summary>
        IFolderShareAclPermissions SharePermissions { get; set; }
    }
}
