/*
 * Password-change email options; None is 0 and therefore the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public enum PasswordChangeEmailNotificationTypes
    {
        None = 0,
        SendPasswordByEmail = 1,
        SendResetLinkByEmail = 2
    }
}
