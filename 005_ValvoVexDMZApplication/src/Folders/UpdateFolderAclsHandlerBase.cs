/*
 * Holds the permission-writing steps shared by the set and update handlers. The user path first
 * checks the user's role and may switch off share and admin rights on the passed permissions
 * object before converting it to the engine's integer form. The group path converts and writes
 * without any role check. Both return the folder engine's success flag, and callers read failure
 * details from the global engine.
 */
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders
{
    public abstract class UpdateFolderAclsHandlerBase
    {
        private readonly IFolderEngine _folderEngine;
        private readonly IUserEngine _userEngine;
        
        protected UpdateFolderAclsHandlerBase(IFolderEngine folderEngine, IUserEngine userEngine)
        {
            _folderEngine = folderEngine;
            _userEngine = userEngine;
        }

        protected bool SetFolderUserPermissions(string folderId, IFolderAclPermissions permissions, bool overwrite, string notificationMessage, string userId, string tempPassword = null)
        {
            var userName = userId;
            // Must run before GetPermissions, because it edits the permissions object in place and
            // the integers below are read from it.
            ValidatePermissionsForUser(userName, permissions);
            var groupName = "";
            var permissionInt = permissions.GetPermissions();
            var sharePermissionsInt = permissions.GetSharePermissions();
            // userName and groupName are passed by ref, but any values the engine writes back are
            // not used; the temporary-password flag is true only for a non-empty tempPassword.
            return _folderEngine.FolderUserAdd(folderId, null, ref userName, ref permissionInt, ref groupName, false, true, overwrite, !string.IsNullOrEmpty(tempPassword), tempPassword, notificationMessage, sharePermissionsInt);
        }

        private void ValidatePermissionsForUser(string username, IFolderAclPermissions permissions)
        {
            var user = _userEngine.UserGetDetails(username, false, false);
            if (!user.IsEndUserOrHigher())
            {
                permissions.Share = false;
                permissions.Admin = false;
                permissions.SharePermissions?.SetAllOptions(false);
            }
        }

        protected bool SetFolderUserGroupPermissions(string folderId, IFolderAclPermissions permissions, bool overwrite, string notificationMessage, string groupId)
        {
            var permissionInt = permissions.GetPermissions();
            var sharePermissionInt = permissions.GetSharePermissions();
            return _folderEngine.FolderUserGroupAdd(folderId, null, groupId, ref permissionInt, true, overwrite , notificationMessage, sharePermissionInt);
        }
    }
}
