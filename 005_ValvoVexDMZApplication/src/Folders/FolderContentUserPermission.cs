/*
 * Which folder contents a user may list: all, files, folders, or none.
 */
namespace ValvoVex.DMZ.Application.Folders
{
    internal enum FolderContentUserPermission
    {
        CanListAll,
        CanListFiles,
        CanListFolders,
        CanNotList
    }

}
