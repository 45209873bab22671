/*
 * Flat snapshot of one folder as handed to callers: its identity and place in the tree, cleanup,
 * notification and response settings, upload rules, quota, permission, file masks and sharing
 * counts. It holds no logic, and the details and list results wrap it.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderDto
    {
        public int Id { get; set; }
        public int ParentId { get; set; }
        public string Name { get; set; }
        public string Path { get; set; }
        /// <summary>
        /// PathHash travels as its own string, and nothing here derives it from Path.
        /// </summary>
        public string PathHash { get; set; }
        public int OrgId { get; set; }
        public string Owner { get; set; }
        public string Description { get; set; }

        public SystemFolderTypeEnum SystemType { get; set; }
        public FolderTypeEnum FolderType { get; set; }

        /// <summary>
        /// The clean type pairs with two plain int counts, and nothing here checks their range.
        /// </summary>
        public CleanTypeEnum CleanType { get; set; }
        public int CleanTimeDays { get; set; }
        public int SubfolderCleanTime { get; set; }
        public System.DateTime LastContentChangeTime { get; set; }

        public NotificationTypeEnum NoteUpConfirmType { get; set; }
        public int NoteUpConfirmTime { get; set; }
        public NotificationTypeEnum NoteNewFileType { get; set; }
        public int NoteNewFileTime { get; set; }

        public DeliveryRecipientNotificationTypeEnum NoteDelRcpType { get; set; }
        public ResponseRedirectTypeEnum ResponseType { get; set; }
        public string ResponseText { get; set; }
        public int ResponseTime { get; set; }
        public int NewTime { get; set; }

        public bool EnforceUniqueFilenames { get; set; }

        public bool AllowFileOverwrite { get; set; }
        /// <summary>
        /// ParentInheritRights is an int, while UpdateFolderRequest.InheritAccess is a nullable
        /// bool, so code that maps between them must convert.
        /// </summary>
        public int ParentInheritRights { get; set; }
        /// <summary>
        /// A long, the same width as FolderQuota.Quota.
        /// </summary>
        public long Quota { get; set; }
        public Folders.IFolderPermission Permission { get; set; }

        public FileMaskMatchingRuleEnum FileMaskRule { get; set; }
        /// <summary>
        /// A single string here, while FolderFileMasksSettingsDto and UpdateFolderFileMasksRequest
        /// use string arrays, so mapping must split or join.
        /// </summary>
        public string FileMasks { get; set; }

        public bool IsShared { get; set; }
        /// <summary>
        /// Whoever builds the DTO fills these counts, and nothing here keeps them in step with the
        /// folder.
        /// </summary>
        public int SubfolderCount { get; set; }
        public int TotalFileCount { get; set; }

        public int SharedWithUsersCount { get; set; }
        public int SharedWithGroupsCount { get; set; }
    }
}
