using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folders: details, listings, add/copy/move/delete, settings and access entries.</summary>
    public interface IFolderEngine
    {
        SILFolder FolderGetDetails(int folderId, string pathHash = "");

        bool IsFolderShared(int folderId);

        IEnumerable<SILFolder> FolderListSummary(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy,
            bool sortAscending, string orgId, string nameMask, string pathMask, string[] sharedTo, bool reserved, bool reserved2);

        List<SILFolder> SubFolderListSummary(int folderId, int pageNum, int perPage, OutCollectionInfo collectionInfo,
            string sortBy, bool sortAscending, string nameMask = "");

        IEnumerable<SILFile> FolderListFilesIn(int folderId, string pathHash, ref OutCollectionInfo collectionInfo, int pageNum,
            int perPage, string sortBy, bool sortAscending, bool newOnly, string nameMask);

        int FolderAdd(string name, ref int newId, ref int folderType, ref int parentIdNumber, ref string folderPath,
            ref string mailbase, ref bool disableAutoDelete, ref string parentId, ref bool inheritFolderUserPerms,
            ref bool notifyDelete, ref bool caseInsensitive, ref int inheritPermissions, bool skipDestPermsCheck);

        bool FolderDelete(int folderId, bool audit, ref List<string> folderIdList, ref List<string> folderTypeList, bool clearFolderPerms);

        int FolderCopy(string folderId, string destinationFolderId);

        bool FolderMove(string folderId, string destinationFolderId);

        bool FolderChangeKeys(int folderId, string name, string description, bool audit);

        bool FolderChangeParentInheritRights(string folderId, string pathHash, bool inherit, bool audit);

        FolderFileMasksSettingsDto GetFolderFileMasksSettings(int folderId, string pathHash);

        bool FolderChangeAllowedMasks(int folderId, string pathHash, ref string masks, FileMaskMatchingRuleEnum rule, bool audit);

        FolderMaintenanceSettingsDto GetFolderMaintenanceSettings(int folderId, string pathHash);

        bool FolderChangeMaintenanceSettings(int folderId, string pathHash, string cleanType, string cleanTime,
            string subfolderCleanTime, string newTime, string quota, string quotaLevel, string quotaAppliesToSubfolders);

        FolderNotificationSettingsDto GetFolderNoteSettings(int folderId, string pathHash);

        bool FolderChangeNoteSettings(int folderId, string pathHash, FolderNotificationType senderType, int senderTime,
            FolderNotificationType recipientType, int recipientTime, FolderNotificationType deliveryReceipt,
            FolderNotificationType noDownloadType, int noDownloadTime, FolderNotificationStyleType style, bool audit, ref int folderLevel);

        bool FolderChangeMiscellaneousSettings(int folderId, string pathHash, bool hideHistory, bool thumbnails,
            bool enforceUniqueFilenames, bool allowFileOverwrite, ref int customSortField);

        bool FolderChangeFileFolderNameRestrictions(int folderId, string pathHash, FolderCharSetType charSet, string customCharSet,
            bool replaceIllegalCharacters, string replacementValue, bool audit);

        bool FolderUserAdd(string folderId, string userId, int permissions, OverrideBehaviourType overrideFlag, bool reserved,
            bool audit, bool overwrite, bool sendPassword, string tempPassword, string notificationMessage, int sharePermissions);

        bool FolderUserGroupAdd(string folderId, string pathHash, string groupId, ref int permissions, bool audit, bool overwrite,
            string notificationMessage, int sharePermissions);

        bool FolderUserDelete(int folderId, string entityId, string entityType);

        FolderAclEntry FolderUserGetEntryDetails(int folderId, string entityId, FolderAclEntryTypeEnum entityType);

        List<FolderAclEntry> FolderUserList(int folderId);

        List<FolderAclEntry> FolderGroupList(int folderId);
    }
}
