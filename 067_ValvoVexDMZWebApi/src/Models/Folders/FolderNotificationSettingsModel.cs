using ValvoVex.DMZ.Application.Contracts.Folders.Settings;

namespace ValvoVex.DMZ.WebApi.Models.Folders
{
    /// <summary>
    /// Defines the FolderNotificationSettingsModel
    /// </summary>
    public class FolderNotificationSettingsModel
    {
        /// <summary>
        /// Gets or sets the upload confirmation to sender notification time.
        /// </summary>
        public int UploadConfirmationToSenderTime { get; set; }

        /// <summary>
        /// Gets or sets the new file alert to recipient notification time.
        /// </summary>
        public int NewFileAlertToRecipientTime { get; set; }

        /// <summary>
        /// Gets or sets the delivery receipt to sender notification type.
        /// </summary>
        public FolderNotificationType DeliveryReceiptToSender { get; set; }

        /// <summary>
        /// Gets or sets the alert sender file is not downloaded notification days.
        /// </summary>
        public int AlertSenderFileIsNotDownloadedTime { get; set; }

        /// <summary>
        /// Gets or sets the alert sender file is not downloaded notification type.
        /// </summary>
        public FolderNotificationType AlertSenderFileIsNotDownloadedTimeType { get; set; }

        /// <summary>
        /// Gets or sets the notification style.
        /// </summary>
        public FolderNotificationStyleType NotificationStyle { get; set; }
    }
}
