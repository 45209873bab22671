/*
 * Folder kind flag: User is 0, System implicitly 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum SystemFolderTypeEnum
    {
        User = 0,
        System
    }
}
