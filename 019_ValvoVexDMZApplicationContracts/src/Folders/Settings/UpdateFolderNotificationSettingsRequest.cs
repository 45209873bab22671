/*
 * Partial update of a folder's notification settings. Each nullable property left null means no
 * change, and a matching ShouldChange method reports whether that property was supplied.
 * HasFieldsToUpdate is true when any of those methods returns true.
 */
using ValvoVex.DMZ.Application.Contracts.Validation;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public class UpdateFolderNotificationSettingsRequest : FolderRequest
    {
        public int? UploadConfirmationToSenderTime { get; set; }

        public int? NewFileAlertToRecipientTime { get; set; }

        public FolderNotificationType? DeliveryReceiptToSender { get; set; }

        public int? AlertSenderFileIsNotDownloadedTime { get; set; }

        public FolderNotificationType? AlertSenderFileIsNotDownloadedTimeType { get; set; }

        public FolderNotificationStyleType? NotificationStyle { get; set; }

        [HideValidatorMessage]
        public bool ApplyToSubfolders { get; set; }

        public bool ShouldChangeUploadConfirmationToSenderTime() => this.UploadConfirmationToSenderTime.HasValue;

        public bool ShouldChangeNewFileAlertToRecipientTime() => this.NewFileAlertToRecipientTime.HasValue;

        public bool ShouldChangeDeliveryReceiptToSender() => this.DeliveryReceiptToSender.HasValue;

        public bool ShouldChangeAlertSenderFileIsNotDownloadedTime() => this.AlertSenderFileIsNotDownloadedTime.HasValue;

        /// <summary>
        /// The type counts only if the time is given, the time is not -1, and the type is given. So
        /// a time of -1 with a type set yields false, while a time of 3 with a type set yields
        /// true.
        /// </summary>
        public bool ShouldChangeAlertSenderFileIsNotDownloadedTimeType()
            => this.ShouldChangeAlertSenderFileIsNotDownloadedTime() &&
               this.AlertSenderFileIsNotDownloadedTime.Value != -1 &&
               this.AlertSenderFileIsNotDownloadedTimeType.HasValue;

        public bool ShouldChangeNotificationStyle() => this.NotificationStyle.HasValue;

        /// <summary>
        /// Returns false when every nullable property is null; ApplyToSubfolders is a plain bool
        /// that none of these checks reads.
        /// </summary>
        public bool HasFieldsToUpdate()
            => this.ShouldChangeUploadConfirmationToSenderTime() ||
               this.ShouldChangeNewFileAlertToRecipientTime() ||
               this.ShouldChangeDeliveryReceiptToSender() ||
               this.ShouldChangeAlertSenderFileIsNotDownloadedTime() ||
               this.ShouldChangeAlertSenderFileIsNotDownloadedTimeType() ||
               this.ShouldChangeNotificationStyle();
    }
}
