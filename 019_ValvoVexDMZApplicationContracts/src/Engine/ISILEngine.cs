using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Org;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Engine
{
    public interface ISILEngine
    {
        /// <summary>
        /// Gets the error code.
        /// </summary>
        /// <value>
        /// The error code.
        /// </value>
        int ErrorCode { get; }

        /// <summary>
        /// Gets the error description.
        /// </summary>
        /// <value>
        /// The error description.
        /// </value>
        string ErrorDescription { get; }


        /// <summary>
        /// Gets the folder list summary.
        /// </summary>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <param name="orgId">The org identifier.</param>
        /// <param name="nameMask">The name mask.</param>
        /// <param name="pathMask">The path mask.</param>
        /// <returns></returns>
        List<FolderDto> FolderListSummary(ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "",
            bool sortAscending = true, string orgId = "", string nameMask = "", string pathMask = "");


        /// <summary>
        /// Deletes the folder.
        /// </summary>
        /// <param name="id">The identifier.</param>
        /// <param name="isAuditEnabled">if set to <c>true</c> [is audit enabled].</param>
        /// <param name="folderIdList">The folder identifier list.</param>
        /// <param name="folderTypeList">The folder type list.</param>
        /// <param name="clearFolderPerms">if set to <c>true</c> [clear folder perms].</param>
        /// <returns></returns>
        bool FolderDelete(string id, bool isAuditEnabled, ref List<string> folderIdList, ref List<string> folderTypeList,
            bool clearFolderPerms = true);

        /// <summary>
        /// Gets the folder details.
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <returns></returns>
        FolderDto FolderGetDetails(string folderId);

        /// <summary>
        /// Determines whether [is folder shared] [the specified folder identifier].
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <returns></returns>
        bool IsFolderShared(string folderId);

        /// <summary>
        /// Folders the add.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="systemType">Type of the system.</param>
        /// <param name="folderType">Type of the folder.</param>
        /// <param name="fileType">Type of the file.</param>
        /// <param name="owner">The owner.</param>
        /// <param name="description">The description.</param>
        /// <param name="audit">if set to <c>true</c> [audit].</param>
        /// <param name="parentId">The parent identifier.</param>
        /// <param name="clearFolderPerms">if set to <c>true</c> [clear folder perms].</param>
        /// <param name="noAutoPerms">if set to <c>true</c> [no automatic perms].</param>
        /// <param name="force">if set to <c>true</c> [force].</param>
        /// <param name="inheritPerms">The inherit perms.</param>
        /// <param name="skipDestPermsCheck">if set to <c>true</c> [skip dest perms check].</param>
        /// <returns></returns>
        string FolderAdd(string name, ref int systemType, ref int folderType, ref int fileType, ref string owner,
            ref string description, ref bool audit, ref string parentId, ref bool clearFolderPerms,
            ref bool noAutoPerms, ref bool force, ref int inheritPerms, bool skipDestPermsCheck = false);

        /// <summary>
        /// Folders the list access controls.
        /// </summary>
        /// <param name="id">The identifier.</param>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <returns></returns>
        List<FolderAclEntry> FolderListAccessControls(string id, ref OutCollectionInfo collectionInfo, int pageNum = 1,
            int perPage = -1, string sortBy = "", bool sortAscending = true);

        /// <summary>
        /// Folders the user delete.
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <param name="entityId">The user identifier.</param>
        /// <param name="entityType">Type of the entity.</param>
        /// <returns></returns>
        bool FolderUserDelete(string folderId, string entityId, string entityType);

        /// <summary>
        /// Folders the user add.
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <param name="userId">The user identifier.</param>
        /// <param name="permissions">The permissions.</param>
        /// <param name="overwrite">if set to <c>true</c> [overwrite].</param>
        /// <returns></returns>
        bool FolderUserAdd(string folderId, string userId, IFolderAclPermissions permissions, bool overwrite = false);

        /// <summary>
        /// Folders the user group add.
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <param name="groupId">The group identifier.</param>
        /// <param name="permissions">The permissions.</param>
        /// <param name="overwrite">if set to <c>true</c> [overwrite].</param>
        /// <returns></returns>
        bool FolderUserGroupAdd(string folderId, string groupId, IFolderAclPermissions permissions,
            bool overwrite = false);

        /// <summary>
        /// Folders the rename.
        /// </summary>
        /// <param name="folderId">The folder identifier.</param>
        /// <param name="newName">The new name.</param>
        /// <returns></returns>
        bool FolderRename(string folderId, string newName);

        /// <summary>
        /// Folders the list files in.
        /// </summary>
        /// <param name="id">The identifier.</param>
        /// <param name="pathHash">The path hash.</param>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <param name="newOnly">if set to <c>true</c> [new only].</param>
        /// <param name="mask">The mask.</param>
        /// <returns></returns>
        List<FileDto> FolderListFilesIn(string id, string pathHash, ref OutCollectionInfo collectionInfo,
            int pageNum = 1,
            int perPage = -1,
            string sortBy = "", bool sortAscending = true, bool newOnly = false, string mask = "");

        /// <summary>
        /// Subs the folder list summary.
        /// </summary>
        /// <param name="parentFolderId">The parent folder identifier.</param>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <param name="mask">The mask.</param>
        /// <returns></returns>
        List<FolderDto> SubFolderListSummary(string parentFolderId, ref OutCollectionInfo collectionInfo, int pageNum,
            int perPage,
            string sortBy = "", bool sortAscending = true,
            string mask = "");

        /// <summary>
        /// Files the get details.
        /// </summary>
        /// <param name="fileId">The file identifier.</param>
        /// <returns></returns>
        FileDto FileGetDetails(string fileId);

        /// <summary>
        /// Files the list information.
        /// </summary>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <returns></returns>
        List<FileDto> FilesListAll(ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "", bool sortAscending = true);

        /// <summary>
        /// Files the copy.
        /// </summary>
        /// <param name="fileId">The file identifier.</param>
        /// <param name="destinationFolderId">The destination folder identifier.</param>
        /// <param name="exportFileType">Type of the export file.</param>
        /// <param name="keepOrigUploader">The keep original uploader.</param>
        /// <returns></returns>
        int FileCopy(string fileId, string destinationFolderId, string exportFileType = "", string keepOrigUploader = "");

        /// <summary>
        /// Files the rename.
        /// </summary>
        /// <param name="fileId">The file identifier.</param>
        /// <param name="folderId">The folder identifier.</param>
        /// <param name="newName">The new name.</param>
        /// <param name="customCharset">The custom charset.</param>
        /// <param name="charSet">The character set.</param>
        /// <returns></returns>
        bool FileRename(string fileId, string folderId, string newName, ref string customCharset,
            int charSet = -1);

        /// <summary>
        /// Files the delete.
        /// </summary>
        /// <param name="fileId">The file identifier.</param>
        /// <param name="audit">if set to <c>true</c> [audit].</param>
        /// <param name="force">if set to <c>true</c> [force].</param>
        /// <returns></returns>
        bool FileDelete(string fileId, bool audit, bool force = false);

        /// <summary>
        /// Users the group list members.
        /// </summary>
        /// <param name="groupId">The group identifier.</param>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <returns></returns>
        IEnumerable<UserDto> UserGroupListMembers(string groupId, ref OutCollectionInfo collectionInfo, int pageNum = 1,
            int perPage = -1);

        /// <summary>
        /// Users the group add.
        /// </summary>
        /// <param name="name">The name.</param>
        /// <param name="description">The description.</param>
        /// <returns></returns>
        string UserGroupAdd(string name, string description);

        /// <summary>
        /// Users the group get details.
        /// </summary>
        /// <param name="groupId">The group identifier.</param>
        /// <returns></returns>
        GroupDto UserGroupGetDetails(string groupId);

        /// <summary>
        /// Sil user group list.
        /// </summary>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="page">The page.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <param name="orgId">The org identifier.</param>
        /// <param name="groupTypeFilter">The group type filter.</param>
        /// <param name="pageLetter">The page letter.</param>
        /// <returns></returns>
        List<GroupDto> UserGroupList(ref OutCollectionInfo collectionInfo, int page, int perPage,
            string sortBy = "", bool sortAscending = true, string orgId = "", string groupTypeFilter = "",
            string pageLetter = "");

        /// <summary>
        /// Sil user list.
        /// </summary>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="sortBy">The sort by.</param>
        /// <param name="sortAscending">if set to <c>true</c> [sort ascending].</param>
        /// <param name="pageLetter">The page letter.</param>
        /// <param name="permissionFilter">The permission filter.</param>
        /// <param name="statusFilter">The status filter.</param>
        /// <param name="groupIdFilter">The group identifier filter.</param>
        /// <param name="searchString">The search string.</param>
        /// <param name="searchSortField">if set to <c>true</c> [search sort field].</param>
        /// <param name="orgId">The org identifier.</param>
        /// <param name="userName">Name of the user.</param>
        /// <param name="realName">Name of the real.</param>
        /// <param name="email">The email.</param>
        /// <returns></returns>
        IEnumerable<UserDto> UserList(ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "",
            bool sortAscending = true, string pageLetter = "", string permissionFilter = "", string statusFilter = "",
            string groupIdFilter = "", string searchString = "",
            bool searchSortField = false,
            string orgId = "", string userName = "", string realName = "", string email = "");

        /// <summary>
        /// Users the get details.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="ignoreDeleted">if set to <c>true</c> [ignore deleted].</param>
        /// <returns></returns>
        UserDto UserGetDetails(string username, bool ignoreDeleted = false);

        /// <summary>
        /// Users the list member groups.
        /// </summary>
        /// <param name="collectionInfo">The collection information.</param>
        /// <param name="username">The username.</param>
        /// <param name="pageNum">The page number.</param>
        /// <param name="perPage">The per page.</param>
        /// <param name="fullInfo">if set to <c>true</c> [full information].</param>
        /// <returns></returns>
        IEnumerable<GroupDto> UserListMemberGroups(ref OutCollectionInfo collectionInfo, string username,
            int pageNum = 1,
            int perPage = -1, bool fullInfo = false);

        /// <summary>
        /// Users the add.
        /// </summary>
        /// <param name="myLoginName">Name of my login.</param>
        /// <param name="myUsername">My username.</param>
        /// <param name="pass1">The pass1.</param>
        /// <param name="pass2">The pass2.</param>
        /// <param name="mustChangePassword">The must change password.</param>
        /// <param name="myInstId">My inst identifier.</param>
        /// <param name="realName">Name of the real.</param>
        /// <param name="email">The email.</param>
        /// <param name="receivesNotification">The receives notification.</param>
        /// <param name="permission">The permission.</param>
        /// <param name="notes">The notes.</param>
        /// <param name="langCode">The lang code.</param>
        /// <param name="homeFolderPath">The home folder path.</param>
        /// <param name="groupList">The group list.</param>
        /// <param name="cloneParentUsername">The clone parent username.</param>
        /// <param name="userAuthMethod">The user authentication method.</param>
        /// <param name="skipGroupCheck">if set to <c>true</c> [skip group check].</param>
        /// <param name="sendPasswordByEmail">The send password by email.</param>
        /// <param name="addedViaExtAuth">if set to <c>true</c> [added via external authentication].</param>
        /// <param name="bypassPermCheck">if set to <c>true</c> [bypass perm check].</param>
        /// <param name="promptIfRealNameExists">The prompt if real name exists.</param>
        /// <param name="promptIfHomeFolderExists">The prompt if home folder exists.</param>
        /// <param name="existingHomeFolderPath">The existing home folder path.</param>
        /// <param name="suggestedHomeFolderPath">The suggested home folder path.</param>
        /// <param name="sendAsUser">The sendAsUser</param>
        /// <returns></returns>
        bool UserAdd(string myLoginName, ref string myUsername, string pass1, string pass2,
            string mustChangePassword, object myInstId,
            string realName, string email, string receivesNotification,
            int permission, string notes, string langCode, string homeFolderPath,
            ref string groupList, ref string cloneParentUsername,
            ref string userAuthMethod, ref bool skipGroupCheck, ref string sendPasswordByEmail,
            ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists,
            ref string existingHomeFolderPath, ref string suggestedHomeFolderPath, string sendAsUser = "");

        /// <summary>
        /// Users the add clone.
        /// </summary>
        /// <param name="originUsername">The origin username.</param>
        /// <param name="myLoginName">Name of my login.</param>
        /// <param name="myUsername">My username.</param>
        /// <param name="realName">Name of the real.</param>
        /// <param name="pass1">The pass1.</param>
        /// <param name="pass2">The pass2.</param>
        /// <param name="mustChangePassword">The must change password.</param>
        /// <param name="email">The email.</param>
        /// <param name="notes">The notes.</param>
        /// <param name="sendPasswordByEmail">The send password by email.</param>
        /// <param name="homeFolderPath">The home folder path.</param>
        /// <param name="addedViaExtAuth">if set to <c>true</c> [added via external authentication].</param>
        /// <param name="bypassPermCheck">if set to <c>true</c> [bypass perm check].</param>
        /// <param name="promptIfRealNameExists">The prompt if real name exists.</param>
        /// <param name="promptIfHomeFolderExists">The prompt if home folder exists.</param>
        /// <param name="existingHomeFolderPath">The existing home folder path.</param>
        /// <param name="suggestedHomeFolderPath">The suggested home folder path.</param>
        /// <param name="sendAsUser">The sendAsUser</param>
        /// <returns></returns>
        bool UserAddClone(string originUsername, string myLoginName, ref string myUsername, string realName,
            string pass1, string pass2, string mustChangePassword,
            string email, string notes, ref string sendPasswordByEmail, string homeFolderPath,
            ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists,
            ref string existingHomeFolderPath, ref string suggestedHomeFolderPath, string sendAsUser = "");

        /// <summary>
        /// Users the delete.
        /// </summary>
        /// <param name="myUsername">My username.</param>
        /// <param name="deleteHomeFolder">The delete home folder.</param>
        /// <returns></returns>
        bool UserDelete(string myUsername, string deleteHomeFolder);

        /// <summary>
        /// Users the change password.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="newPassword">The new password.</param>
        /// <param name="oldPassword">The old password.</param>
        /// <returns></returns>
        bool UserChangePassword(string username, string newPassword, string oldPassword);

        /// <summary>
        /// Users the change status.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="userStatus">The user status.</param>
        /// <param name="securityNotice">The security notice.</param>
        /// <param name="force">if set to <c>true</c> [force].</param>
        /// <returns></returns>
        bool UserChangeStatus(string username, UserStatusEnum userStatus, string securityNotice, bool force = false);

        /// <summary>
        /// Users the change setting.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="setting">The setting name.</param>
        /// <param name="value">The selected value.</param>
        /// <returns></returns>
        bool UserChangeSetting(string username, string setting, string value);

        /// <summary>
        /// Insts the get instance information.
        /// </summary>
        /// <param name="orgId">The organization identifier.</param>
        /// <returns></returns>
        OrgInfoDto InstGetInstPublicInfo(string orgId = "");
    }
}
