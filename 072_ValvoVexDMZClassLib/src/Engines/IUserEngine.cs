using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>User accounts, group membership and the address book of the current user.</summary>
    public interface IUserEngine
    {
        bool UserAdd(string myLoginName, ref string myUsername, string pass1, string pass2,
            string mustChangePassword, object myInstId,
            string realName, string email, string receivesNotification,
            int permission, string notes, string langCode, string homeFolderPath,
            ref string groupList, ref string cloneParentUsername,
            ref string userAuthMethod, ref bool skipGroupCheck, ref string sendPasswordByEmail,
            ref bool addedViaExtAuth, ref bool bypassPermCheck,
            int promptIfRealNameExists, int promptIfHomeFolderExists,
            ref string existingHomeFolderPath, ref string suggestedHomeFolderPath, string sendAsUser = "", bool notifyAdmins = false);

        bool UserAddClone(ref string cloneUserId, ref string loginName, ref string newUserId, ref string realName,
            ref string password, ref string password2, ref string mustChangePassword, ref string email, ref string notes,
            string langCode, string homeFolderPath, bool keepClonedDefaultFolder, bool leaveLogDirInPlace,
            int promptIfRealNameExists, int homeFolderOption, ref string reserved, ref string reserved2, string sendAsUser);

        SILUser UserGetDetails(string userId, bool checkPermission, bool reserved);

        IEnumerable<SILUser> UserList(OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy,
            bool sortAscending, string reserved, string permissionFilter, string statusFilter, string reserved2,
            string reserved3, bool reserved4, string orgId, string loginName, string realName, string email, bool exactMatch);

        bool UserDelete(string userId, string lockLockedGroups);

        bool UserChangeSecurity(string userId, string status, string statusNote, bool audit);

        bool UserChangeSetting(ref string userId, ref string settingName, ref string settingValue, bool audit);

        bool UserChangePassword(ref string userId, ref string oldPasswordHash, ref string newPassword, ref string newPassword2,
            ref string mustChangePassword, int reserved, ref string validationFlags, ref bool reservedBool,
            ref string reserved2, ref string reserved3, ref int reservedInt, string sendAsUser);

        List<GroupDto> UserListMemberGroups(ref OutCollectionInfo collectionInfo, ref string userId, int pageNum, int perPage, bool reserved);

        bool UserGroupMemberAdd(string groupId, string userId);

        bool UserGroupMemberDelete(string groupId, string userId, bool audit);

        string CreateTempUser(string email, ref string verificationCode);

        bool UserAddrBookCheckEntryExists(string email, string name, string reserved);

        bool UserUnregAddrBookAddEntry(string email, string name, string reserved, bool audit);

        IEnumerable<SILContact> UserListUserAddressBook(string userId, ref OutCollectionInfo collectionInfo, string search,
            string sortBy, string sortDirection, int pageNum, int perPage);

        SILContact UserUnregAddrBookGetEntry(string entryId);

        bool UserUnregAddrBookChangeEntry(string entryId, string email, string name);

        bool UserUnregAddrBookDeleteEntry(string entryId);
    }
}
