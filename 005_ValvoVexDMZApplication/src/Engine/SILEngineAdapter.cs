/*
 * Exposes a ClassLib.SILEngine through the ISILEngine contract by forwarding each call to the
 * wrapped engine. Most folder methods first parse a string folder ID into an int; if it doesn't
 * parse, they write an error code and a localized message onto the engine and return a failure
 * value without calling it. Folder and file results come back as SIL types and are turned into
 * FolderDto or FileDto through AutoMapper's static Mapper, which must already hold those maps.
 * Error state lives only on the wrapped engine, so after a false, null or 0 result callers read
 * ErrorCode and ErrorDescription to see either the engine's own error or one set here.
 */
using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Org;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Application.Folders;

namespace ValvoVex.DMZ.Application.Engine
{
    /// <summary>
    /// Adds no state of its own beyond the two injected services. Every error a caller sees comes
    /// from the shared engine instance.
    /// </summary>
    public class SILEngineAdapter : ISILEngine
    {
        /// <summary>
        /// Error code stored on the engine when a string ID fails to parse as an int.
        /// </summary>
        private const int SIL_ERROR_ID_INVALID = 2056;
        /// <summary>
        /// Message ID passed to _i18N.GetMsg together with the rejected value. The result becomes
        /// the error description.
        /// </summary>
        private const int SIL_ERROR_INVALID_INPUT = 60000;

        /// <summary>
        /// Both the target of every forwarded call and the holder of error state that
        /// SetParameterError writes into.
        /// </summary>
        private readonly ClassLib.SILEngine _silEngine;
        private readonly ISILGetMsg _i18N;

        /// <summary>
        /// Neither argument is checked for null here, so a null engine fails on the first member
        /// access.
        /// </summary>
        public SILEngineAdapter(ClassLib.SILEngine silEngine, ISILGetMsg i18N)
        {
            _silEngine = silEngine;
            _i18N = i18N;
        }

        #region properties
        // Error handling
        public int ErrorCode { get { return _silEngine.ErrorCode; } }
        /// <summary>
        /// Both properties read live values from the engine, so they reflect whichever call last
        /// set them, including SetParameterError.
        /// </summary>
        public string ErrorDescription { get { return _silEngine.ErrorDescription; } }
        #endregion
        #region Folders
        /// <summary>
        /// The engine fills collectionInfo through the ref. A null engine result stays null;
        /// otherwise each SILFolder is mapped one by one into a new list.
        /// </summary>
        public List<FolderDto> FolderListSummary(ref OutCollectionInfo collectionInfo, int pageNum = 1,
            int perPage = -1, string sortBy = "", bool sortAscending = true, string orgID = "", string nameMask = "",
            string pathMask = "")
        {
            var result = _silEngine.FolderListSummary(ref collectionInfo, pageNum, perPage, sortBy, sortAscending, orgID, nameMask, pathMask);
            return result?.Select(AutoMapper.Mapper.Map<ClassLib.SILFolder, FolderDto>).ToList();
        }

        /// <summary>
        /// The folder ID must parse as an int. For example, "12" becomes 12 and is forwarded, while
        /// "12a" or "" sets the invalid-ID error and returns false. folderIdList and folderTypeList
        /// go to the engine by ref, so any entries it writes reach the caller.
        /// </summary>
        public bool FolderDelete(string folderId, bool isAuditEnabled, ref List<string> folderIdList, ref List<string> folderTypeList, bool clearFolderPerms = true)
        {
            int folderIdInt;
            // int.TryParse accepts surrounding whitespace and a sign, so " -5" parses to -5 and is
            // passed on.
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT,folderId);
                return false;
            }
            return _silEngine.FolderDelete(folderIdInt, isAuditEnabled, ref folderIdList, ref folderTypeList,
                clearFolderPerms);
        }

        /// <summary>
        /// Returns null both for an unparseable ID and when the engine finds nothing. Only the
        /// error fields tell the two cases apart.
        /// </summary>
        public FolderDto FolderGetDetails(string folderId)
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return null;
            }
            var result = _silEngine.FolderGetDetails(folderIdInt);
            // Mapping is skipped on null so Mapper.Map never sees a null source.
            return result == null ? null : AutoMapper.Mapper.Map<ClassLib.SILFolder, FolderDto>(result);
        }

        /// <summary>
        /// A false result can mean the folder isn't shared or that the ID didn't parse. In the
        /// second case the error fields hold SIL_ERROR_ID_INVALID.
        /// </summary>
        public bool IsFolderShared(string folderId)
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return false;
            }
            return _silEngine.IsFolderShared(folderIdInt);
        }

        /// <summary>
        /// No ID parsing happens here; parentId goes to the engine as a string. Every ref argument
        /// is passed straight through, so the engine's changes to them are visible to the caller.
        /// </summary>
        public string FolderAdd(string name, ref int systemType, ref int folderType, ref int fileType, ref string owner, ref string description, ref bool audit, ref string parentId, ref bool clearFolderPerms, ref bool noAutoPerms, ref bool force, ref int inheritPerms, bool skipDestPermsCheck = false)
        {
            return _silEngine.FolderAdd(name, ref systemType, ref folderType, ref fileType, ref owner, ref description,
                ref audit,
                ref parentId, ref clearFolderPerms, ref noAutoPerms, ref force, ref inheritPerms, skipDestPermsCheck);
        }

        public bool FolderRename(string folderId, string newName)
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return false;
            }
            // Receives whatever path the engine writes through the ref. It is discarded when the
            // method returns.
            string existingPath = null;
            // newName is a value parameter here, so a name the engine rewrites through the ref
            // doesn't reach the caller.
            return _silEngine.FolderRename(folderIdInt, ref newName, false, -1, ref existingPath);
        }

        #endregion

       
        #region Folder ACLs
        /// <summary>
        /// The engine's list is returned as is, with no DTO mapping. On a parse failure the result
        /// is null rather than an empty list.
        /// </summary>
        public List<FolderAclEntry> FolderListAccessControls(string folderId, ref OutCollectionInfo collectionInfo, int pageNum = 1,
            int perPage = -1, string sortBy = "", bool sortAscending = true)
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return null;
            }
            return _silEngine.FolderListAccessControls(folderIdInt, ref collectionInfo, pageNum, perPage, sortBy,
                sortAscending);
        }

        /// <summary>
        /// entityId and entityType are handed over by ref, but as value parameters here any engine
        /// changes to them stay local.
        /// </summary>
        public bool FolderUserDelete(string folderId, string entityId, string entityType)
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return false;
            }
            return _silEngine.FolderUserDelete(folderIdInt, ref entityId, ref entityType);
        }

        /// <summary>
        /// folderId is not parsed here and goes to the engine as a string. A null permissions
        /// argument throws before the engine is called.
        /// </summary>
        public bool FolderUserAdd(string folderId, string userId, IFolderAclPermissions permissions, bool overwrite = false)
        {
            var userID = userId;
            var requestedToUpdate = false;
            var isGuest = false;
            var addedViaExtAuth = "";
            // The value from permissions.GetPermissions() is put in the ref slot named require2FA,
            // in the order the engine's signature expects.
            var require2FA = permissions.GetPermissions();
            
            // requestedToUpdate, isGuest, addedViaExtAuth and overwrite are locals or value
            // parameters, so whatever the engine writes into them is dropped.
            return _silEngine.FolderUserAdd(folderId, ref userID, ref require2FA, ref addedViaExtAuth, ref requestedToUpdate, ref isGuest, ref overwrite);
        }

        public bool FolderUserGroupAdd(string folderId, string groupId, IFolderAclPermissions permissions, bool overwrite = false)
        {
            var requestedToUpdate = false;
            // As in FolderUserAdd, the permissions value fills the require2FA slot, and changes to
            // requestedToUpdate and overwrite are discarded.
            var require2FA = permissions.GetPermissions();
            return _silEngine.FolderUserGroupAdd(folderId, groupId, ref require2FA, ref requestedToUpdate, ref overwrite);
        }
        #endregion
        #region files
        /// <summary>
        /// pathHash and mask go through untouched. The engine's SILFile list is mapped to FileDto
        /// items, and a null result stays null.
        /// </summary>
        public List<FileDto> FolderListFilesIn(string folderId, string pathHash,ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "", bool sortAscending = true, bool newOnly = false, string mask = "")
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(folderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, folderId);
                return null;
            }
            var result = _silEngine.FolderListFilesIn(folderIdInt, pathHash, ref collectionInfo, pageNum, perPage, sortBy, sortAscending, newOnly, mask);
            return result?.Select(AutoMapper.Mapper.Map<ClassLib.SILFile, FileDto>).ToList();
        }

        /// <summary>
        /// Unlike the other list methods, pageNum and perPage have no defaults here. The engine
        /// takes them before collectionInfo, so the argument order differs from this signature.
        /// </summary>
        public List<FolderDto> SubFolderListSummary(string parentFolderId, ref OutCollectionInfo collectionInfo,
            int pageNum, int perPage, string sortBy = "", bool sortAscending = true,  string mask = "") 
        {
            int folderIdInt;
            var isParsedDetail = int.TryParse(parentFolderId, out folderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, parentFolderId);
                return null;
            }
            var result = _silEngine.SubFolderListSummary(folderIdInt, pageNum, perPage, ref collectionInfo, sortBy, sortAscending, mask);
            return result?.Select(AutoMapper.Mapper.Map<ClassLib.SILFolder, FolderDto>).ToList();
        }

        /// <summary>
        /// Only the destination folder ID is parsed; fileId stays a string for the engine.
        /// </summary>
        public int FileCopy(string fileId, string destinationFolderId, string exportFileType = "", string keepOrigUploader = "1")
        {
            int destinationFolderIdInt;
            var isParsedDetail = int.TryParse(destinationFolderId, out destinationFolderIdInt);
            if (!isParsedDetail)
            {
                SetParameterError(SIL_ERROR_ID_INVALID, SIL_ERROR_INVALID_INPUT, destinationFolderId);
                // Returns 0 on an unparseable destination, after setting the invalid-ID error.
                return 00;
            }
            // The three trailing arguments are fixed here, so callers can't change them.
            return _silEngine.FileCopy(fileId, destinationFolderIdInt, exportFileType, keepOrigUploader, true, false, "");
        }

        /// <summary>
        /// Rename a file in a folder.
        /// </summary>
        /// <param name="fileId">File ID</param>
        /// <param name="folderId">Folder ID</param>
        /// <param name="newName">New filename to use. Any extension is stripped off, and the original file which is being renamed will be the only one that retains an extension.</param>
        /// <param name="customCharset">Updated custom character set</param>
        /// <param name="charSet">The output charset.</param>
        /// <returns>False on faiure.  See SilEngLastErrorCode.</returns>
        public bool FileRename(string fileId, string folderId, string newName, ref string customCharset, int charSet = -1)
        {
            // The engine takes charSet before the ref customCharset, the reverse of this
            // signature. The engine's update to customCharset flows back to the caller.
            return _silEngine.FileRename(fileId, folderId, newName, charSet, ref customCharset);
        }

        public FileDto FileGetDetails(string fileId)
        {
            var result = _silEngine.FileGetDetails(fileId);
            // Map<FileDto> infers the source type from the runtime object, unlike the explicit
            // two-type maps used elsewhere.
            return result == null ? null : AutoMapper.Mapper.Map<FileDto>(result);
        }

        public List<FileDto> FilesListAll(ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "", bool sortAscending = true)
        {
            var result = _silEngine.FilesListAll(ref collectionInfo, pageNum, perPage, sortBy, sortAscending);
            // Same null-preserving SILFile-to-FileDto projection as FolderListFilesIn, but across
            // all files.
            return result?.Select(AutoMapper.Mapper.Map<ClassLib.SILFile, FileDto>).ToList();
        }
        public bool FileDelete(string fileID, bool audit, bool force = false)
        {
            // audit and force are copied into the engine's ref slots, and any changes the engine
            // makes are not returned.
            return _silEngine.FileDelete(fileID, ref audit, ref force);
        }

        #endregion
        #region users
        /// <summary>
        /// The engine's result is returned directly as the sequence, without mapping.
        /// </summary>
        public IEnumerable<UserDto> UserList(ref OutCollectionInfo collectionInfo, int pageNum = 1, int perPage = -1,
            string sortBy = "", bool sortAscending = true, string pageLetter = "", string permissionFilter = "",
            string statusFilter = "", string groupIdFilter = "", string searchString = "", bool searchSortField = false,
            string orgId = "", string userName = "", string realName = "", string email = "")
        {
            return _silEngine.UserList(ref collectionInfo, pageNum, perPage, sortBy, sortAscending, pageLetter,
                    permissionFilter, statusFilter, groupIdFilter, searchString, searchSortField, orgId, userName,
                    realName, email);
        }

        public UserDto UserGetDetails(string username, bool ignoreDeleted = false)
        {
            // The third engine argument is always false from here.
            return _silEngine.UserGetDetails(username, ignoreDeleted, false);
        }
        
        public IEnumerable<GroupDto> UserListMemberGroups(ref OutCollectionInfo collectionInfo, string username,
            int pageNum = 1, int perPage = -1, bool fullInfo=false)
        {
            // username is a value parameter, so an engine rewrite through the ref isn't seen by
            // the caller.
            return _silEngine.UserListMemberGroups(ref collectionInfo, ref username, pageNum, perPage, fullInfo);
        }

        public bool UserAdd(string myLoginName, ref string myUsername, string pass1, string pass2,
            string mustChangePassword, object myInstId, string realName, string email,
            string receivesNotification, int permission, string notes, string langCode, string homeFolderPath,
            ref string groupList, ref string cloneParentUsername, ref string userAuthMethod, ref bool skipGroupCheck,
            ref string sendPasswordByEmail, ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists, ref string existingHomeFolderPath,
            ref string suggestedHomeFolderPath, string sendAsUser="")
        {
            // Passes every argument through in order and adds a fixed false as the final engine
            // argument. The ref values the engine updates reach the caller.
            return _silEngine.UserAdd(myLoginName, ref myUsername, pass1, pass2,
                mustChangePassword, myInstId, realName, email,
                receivesNotification, permission, notes, langCode, homeFolderPath,
                ref groupList, ref cloneParentUsername, ref userAuthMethod, ref skipGroupCheck,
                ref sendPasswordByEmail, ref addedViaExtAuth, ref bypassPermCheck,
                promptIfRealNameExists, promptIfHomeFolderExists, ref existingHomeFolderPath,
                ref suggestedHomeFolderPath, sendAsUser, false);
        }

        public bool UserAddClone(string originUsername, string myLoginName, ref string myUsername, string realName,
            string pass1, string pass2, string mustChangePassword, string email, string notes,
            ref string sendPasswordByEmail, string homeFolderPath, ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists, ref string existingHomeFolderPath,
            ref string suggestedHomeFolderPath, string sendAsUser="")
        {
            // sendPasswordByEmail, addedViaExtAuth and bypassPermCheck are ref in this signature
            // but passed to the engine by value, so this method never writes them back. Several
            // value parameters here go into ref slots instead, so engine changes to them stay
            // local.
            return _silEngine.UserAddClone(ref originUsername, ref myLoginName, ref myUsername, ref realName,
                ref pass1, ref pass2, ref mustChangePassword, ref email, ref notes, sendPasswordByEmail, homeFolderPath,
                addedViaExtAuth, bypassPermCheck, promptIfRealNameExists, promptIfHomeFolderExists,
                ref existingHomeFolderPath, ref suggestedHomeFolderPath, sendAsUser);
        }
        /// <summary>
        /// Change a user's password.
        /// </summary>
        /// <param name="username">User's mailbox name</param>
        /// <param name="newPassword">New password</param>
        /// <param name="oldPassword">Old password</param>
        /// <returns>True on success</returns>
        public bool UserChangePassword(string username, string newPassword, string oldPassword)
        {
            // Fixed settings for every password change made through this method; the caller can't
            // override them.
            string mustChangePassword = "0", respectPolicies = "1", baseEncodedDerivedKey="", entityGlobalId="";
            int override2FA = 0;
            bool addedViaExtAuth = false;
            // The new password is passed through XHTMLUnClean before use. The resulting string
            // then fills two adjacent ref slots in the engine call.
            newPassword = ClassLib.SILUtility.XHTMLUnClean(newPassword);
            return _silEngine.UserChangePassword(ref username, ref oldPassword, ref newPassword, ref newPassword, ref mustChangePassword, -2, ref respectPolicies, ref addedViaExtAuth, ref baseEncodedDerivedKey, ref entityGlobalId, ref override2FA, "");
        }
        /// <summary>
        /// Change a user's status (active, inactive, locked, expired, etc.).
        /// </summary>
        /// <param name="username">Username</param>
        /// <param name="userStatus">New user status enum</param>
        /// <param name="securityNotice">Security notice</param>
        /// <param name="force">Set true to force the user's status regardless of ValvoVex Central policy</param>
        public bool UserChangeStatus(string username, UserStatusEnum userStatus, string securityNotice, bool force = false)
        {
            // The enum member's name becomes the status string; for example, a defined member
            // yields its identifier. A value with no defined member yields its number as text.
            var userStatusString = userStatus.ToString();
            // Goes to the engine's UserChangeSecurity method. force is passed by value, and the
            // string arguments by ref into locals.
            return _silEngine.UserChangeSecurity(ref username, ref userStatusString, ref securityNotice, force);
        }

        /// <summary>
        /// Change a user setting.
        /// </summary>
        /// <param name="username">Username</param>
        /// <param name="setting">User setting name</param>
        /// <param name="value">Setting value</param>
        public bool UserChangeSetting(string username, string setting, string value)
        {
            // The trailing engine argument is always false from here, and any ref rewrites by the
            // engine stay local.
            return _silEngine.UserChangeSetting(ref username, ref setting, ref value, false);
        }

        public bool UserDelete(string myUsername, string deleteHomeFolder)
        {
            // Forwarded unchanged; deleteHomeFolder is passed as a string, not a bool.
            return _silEngine.UserDelete(myUsername, deleteHomeFolder);
        }
        #endregion
        #region userGroups
        public List<GroupDto> UserGroupList(ref OutCollectionInfo collectionInfo, int page, int perPage,
            string sortBy = "", bool sortAscending = true, string orgId = "", string groupTypeFilter = "", string pageLetter = "")
        {
            // Returns the engine's group list directly; page and perPage have no defaults.
            return _silEngine.UserGroupList(ref collectionInfo, page, perPage, sortBy, sortAscending, orgId, groupTypeFilter, pageLetter);
        }

        public IEnumerable<UserDto> UserGroupListMembers(string groupId, ref OutCollectionInfo collectionInfo, int pageNum = 1,int perPage = -1)
        {
            // Forwarded unchanged, with the engine filling collectionInfo.
            return _silEngine.UserGroupListMembers(groupId, ref collectionInfo, pageNum, perPage);
        }

        /// <summary>
        /// The engine's return value is ignored. The method returns whatever the engine leaves in
        /// the orgID ref slot, which is "" if it writes nothing there.
        /// </summary>
        public string UserGroupAdd(string name, string description)
        {
            string orgID = "";
            string parentGroupID = "";
            string homeDir = "";
            var myName = name;
            var myDescr = description;
            _silEngine.UserGroupAdd(ref myName, ref myDescr, ref orgID, ref parentGroupID, ref homeDir);
            return orgID;
        }
        /// <summary>
        /// Forwards the group ID string unchanged and returns the engine's GroupDto directly.
        /// </summary>
        public GroupDto UserGroupGetDetails(string groupId)
        {
            return _silEngine.UserGroupGetDetails(groupId);
        }

        #endregion

        #region organisations
        /// <summary>
        /// Returns public info about an instrument. The input param instId must be non-empty, but can be a subinstrument ID.
        /// OrgId properties will always be returned as -1.
        /// </summary>
        /// <param name="orgId">the Org's id</param>
        /// <returns>OrgInfoDto of an Org's public info.</returns>
        public OrgInfoDto InstGetInstPublicInfo(string orgId = "")
        {
            // The second engine argument is always empty from here.
            return _silEngine.InstGetInstPublicInfo(orgId, "");
        }
        #endregion

        /// <summary>
        /// Fill _silEngine error codes and description
        /// </summary>
        /// <param name="errorCode"></param>
        /// <param name="errorDescription"></param>
        /// <param name="parameter"></param>
        private void SetParameterError(int errorCode, int errorDescription, string parameter)
        {
            // Written onto the engine, not on this class, so the ErrorCode property reads it back.
            _silEngine.ErrorCode = errorCode;
            // errorDescription is a message ID, not text. GetMsg resolves it with the rejected
            // value as its parameter, and that text becomes ErrorDescription.
            _silEngine.ErrorDescription = _i18N.GetMsg(errorDescription, parameter);
        }
    }
}
