/*
 * Reports a folder's notification settings. Upload confirmations and new-file alerts each have a
 * type and a time, delivery receipts have only a type, the not-downloaded alert lists its time
 * before its type, and one style covers them all.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class FolderNotificationSettingsDto
    {
        public FolderNotificationType UploadConfirmationToSenderType { get; set; }
        public int UploadConfirmationToSenderTime { get; set; }

        public FolderNotificationType NewFileAlertToRecipientType { get; set; }
        public int NewFileAlertToRecipientTime { get; set; }

        public FolderNotificationType DeliveryReceiptToSender { get; set; }

        public int AlertSenderFileIsNotDownloadedTime { get; set; }
        public FolderNotificationType AlertSenderFileIsNotDownloadedTimeType { get; set; }

        public FolderNotificationStyleType NotificationStyle { get; set; }
    }
}
