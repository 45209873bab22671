/*
 * Base for handlers that grant folder access to a user or a user group. Permission objects are
 * turned into folder and share bitmasks through FolderExtensions and passed to the folder engine.
 * For a single user, the permissions are first trimmed according to that user's level.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.ClassLib;

namespace ValvoVex.DMZ.Application.Folders.Acls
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

        protected bool SetFolderUserPermissions(int folderId, IFolderAclPermissions permissions, bool overwrite,
            string notificationMessage, string userId, OverrideBehaviourType overrideFlag, string tempPassword = null)
        {
            // Must run before the bitmasks are computed, because it may clear flags on the
            // caller's permissions object.
            ValidatePermissionsForUser(userId, permissions);
            int folderPermissions = FolderExtensions.GetPermissions(permissions);
            int sharePermissions = FolderExtensions.GetSharePermissions(permissions);
            // A non-empty tempPassword also sets the flag telling the engine that a temporary
            // password is supplied.
            return _folderEngine.FolderUserAdd(folderId.ToString(), userId, folderPermissions, overrideFlag, false, true,
                overwrite, !string.IsNullOrEmpty(tempPassword), tempPassword, notificationMessage, sharePermissions);
        }

        private void ValidatePermissionsForUser(string username, IFolderAclPermissions permissions)
        {
            SILUser user = _userEngine.UserGetDetails(username, false, false);
            // A user below end-user level loses share and admin rights and every share option. An
            // unknown user, for whom the lookup returns null, keeps the permissions as given.
            if (user != null && !user.IsEndUserOrHigher())
            {
                permissions.Share = false;
                permissions.Admin = false;
                IFolderShareAclPermissions sharePermissions = permissions.SharePermissions;
                if (sharePermissions == null)
                {
                    return;
                }
                FolderExtensions.SetAllOptions(sharePermissions, false);
            }
        }

        protected bool SetFolderUserGroupPermissions(int folderId, IFolderAclPermissions permissions, bool overwrite,
            string notificationMessage, string groupId)
        {
            int folderPermissions = FolderExtensions.GetPermissions(permissions);
            int sharePermissions = FolderExtensions.GetSharePermissions(permissions);
            // Group grants skip the per-user level check.
            return _folderEngine.FolderUserGroupAdd(folderId.ToString(), null, groupId, ref folderPermissions, true,
                overwrite, notificationMessage, sharePermissions);
        }
    }
}
