/*
 * Notification modes: None 0, Batch 3 and Immediately 0x10 (16), matching
 * DeliveryRecipientNotificationTypeEnum's values.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum NotificationTypeEnum
    {
        None = 0,
        Batch = 3,
        Immediately = 0x10
    }
}
