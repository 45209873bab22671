/*
 * Patch body for folder notification settings. Its fields are nullable, so values the client sends
 * can be told apart from ones left unset.
 */
using ValvoVex.DMZ.Application.Contracts.Folders.Settings;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    public class UpdateFolderNotificationSettingsModel : PatchModelBase
    {
        public FolderNotificationStyleType? NotificationStyle { get; set; }
        public int? UploadConfirmationToSenderTime { get; set; }
        public int? NewFileAlertToRecipientTime { get; set; }

        /// <summary>
        /// These attributes limit the Swagger schema for this field to the values None and
        /// Immediately.
        /// </summary>
        [SwaggerIncludeEnumValue(FolderNotificationType.None)]
        [SwaggerIncludeEnumValue(FolderNotificationType.Immediately)]
        public FolderNotificationType? DeliveryReceiptToSender { get; set; }

        public int? AlertSenderFileIsNotDownloadedTime { get; set; }

        /// <summary>
        /// Only Minutes, Hours and Days are listed in the Swagger schema for this field.
        /// </summary>
        [SwaggerIncludeEnumValue(FolderNotificationType.Minutes)]
        [SwaggerIncludeEnumValue(FolderNotificationType.Hours)]
        [SwaggerIncludeEnumValue(FolderNotificationType.Days)]
        public FolderNotificationType? AlertSenderFileIsNotDownloadedTimeType { get; set; }

        /// <summary>
        /// This is a plain bool, so it defaults to false when the client omits it.
        /// </summary>
        public bool ApplyToSubfolders { get; set; }
    }
}
