/*
 * Notification style: Normal at 0, InboxOutbox implicitly 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Folders.Settings
{
    public enum FolderNotificationStyleType
    {
        Normal = 0,
        InboxOutbox
    }
}
