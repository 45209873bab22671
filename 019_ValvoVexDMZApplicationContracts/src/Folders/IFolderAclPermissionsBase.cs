/*
 * Basic folder permission flags covering reading, writing, deleting and listing files,
 * notification and listing users.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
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
}
