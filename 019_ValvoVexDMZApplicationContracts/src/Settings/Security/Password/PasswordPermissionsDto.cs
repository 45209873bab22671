/*
 * Password self-service settings: the change notification type, whether users may change their own
 * password or request changes, reCAPTCHA and security question requirements, and an email link
 * maximum age.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordPermissionsDto
    {
        public PasswordChangeEmailNotificationTypes PasswordChangeEmailNotificationType { get; set; }
        public bool AllowToChangeOwnPassword { get; set; }
        public bool AllowPasswordChangeRequests { get; set; }
        public bool IsRecaptchaRequired { get; set; }
        public bool IsSecurityQuestionsRequired { get; set; }
        public int PasswordEmailLinkMaxAge { get; set; }
    }
}
