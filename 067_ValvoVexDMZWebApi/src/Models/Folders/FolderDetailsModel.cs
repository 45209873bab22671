using ValvoVex.DMZ.Application.Contracts.Folders;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the <see cref="FolderDetailsModel" />
    /// </summary>
    public class FolderDetailsModel : SimpleFolderModel
    {
        /// <summary>
        /// Gets or sets the OrgId
        /// </summary>
        public int OrgId { get; set; }

        /// <summary>
        /// Gets or sets the Owner
        /// </summary>
        public string Owner { get; set; }

        /// <summary>
        /// Gets or sets the Description
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Gets or sets the SystemType
        /// </summary>
        public SystemFolderTypeEnum SystemType { get; set; }

        /// <summary>
        /// Gets or sets the CleanType
        /// </summary>
        public CleanTypeEnum CleanType { get; set; }

        /// <summary>
        /// Gets or sets the CleanTimeDays
        /// </summary>
        public int CleanTimeDays { get; set; }

        /// <summary>
        /// Gets or sets the SubfolderCleanTime
        /// </summary>
        public int SubfolderCleanTime { get; set; }

        /// <summary>
        /// Gets or sets the UploadNotificationConfirmationType
        /// </summary>
        public NotificationTypeEnum UploadNotificationConfirmationType { get; set; }

        /// <summary>
        /// Gets or sets the UploadNotificationConfirmationTime
        /// </summary>
        public int UploadNotificationConfirmationTime { get; set; }

        /// <summary>
        /// Gets or sets the NewFileNotificationType
        /// </summary>
        public NotificationTypeEnum NewFileNotificationType { get; set; }

        /// <summary>
        /// Gets or sets the NewFileNotificationTime
        /// </summary>
        public int NewFileNotificationTime { get; set; }

        /// <summary>
        /// Gets or sets the DeliveryRecepientNotificationType
        /// </summary>
        public DeliveryRecipientNotificationTypeEnum DeliveryRecepientNotificationType { get; set; }

        /// <summary>
        /// Gets or sets the ResponseType
        /// </summary>
        public ResponseRedirectTypeEnum ResponseType { get; set; }

        /// <summary>
        /// Gets or sets the ResponseText
        /// </summary>
        public string ResponseText { get; set; }

        /// <summary>
        /// Gets or sets the ResponseTime
        /// </summary>
        public int ResponseTime { get; set; }

        /// <summary>
        /// Gets or sets the NewTime
        /// </summary>
        public int NewTime { get; set; }

        /// <summary>
        /// Gets or sets the EnforceUniqueFilenames
        /// </summary>
        public bool EnforceUniqueFilenames { get; set; }

        /// <summary>
        /// Gets or sets the AllowFileOverwrite
        /// </summary>
        public bool AllowFileOverwrite { get; set; }

        /// <summary>
        /// Gets or sets the ParentInheritRights
        /// </summary>
        public int ParentInheritRights { get; set; }

        /// <summary>
        /// Gets or sets the Quota
        /// </summary>
        public long Quota { get; set; }

        /// <summary>
        /// Gets or sets the file mask rule
        /// </summary>
        public FileMaskMatchingRuleEnum FileMaskRule { get; set; }

        /// <summary>
        /// Gets or sets the file mask.
        /// </summary>
        /// <remarks>
        /// Each masks is space delimited string with up to 10 masks in the list.
        /// The mask itself maybe up to 64 characters long.
        /// You may use '?' wildcard to match any single character, and '*' wildcard to match zero or more characters.
        /// You can mix literal characters and wild cards in the masks as needed.
        /// Example: `.xls , .xlsx`, `*.pdf *.docx`
        /// </remarks>
        public string FileMasks { get; set; }
    }
}
