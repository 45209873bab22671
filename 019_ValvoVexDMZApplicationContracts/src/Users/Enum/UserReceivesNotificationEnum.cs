/*
 * Notification settings numbered 0 to 2; ReceivesNoNotifications is 0, the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserReceivesNotificationEnum
    {
        ReceivesNoNotifications = 0,
        ReceivesNotifications = 1,
        AdminReceivesNotifications = 2
    }
}
