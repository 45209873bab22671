/*
 * Two notification values: None at 0 and Immediately at 0x10, which is 16.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public enum DeliveryRecipientNotificationTypeEnum
    {
        None = 0,
        Immediately = 0x10
    }
}
