/*
 * Input for updating password permissions, holding field for field the same six settings as
 * PasswordPermissionsDto. All of them are value types, so an unset setting is false or zero rather
 * than null.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordPermissionsUpdateRequest : IRequest
    {
        public PasswordChangeEmailNotificationTypes PasswordChangeEmailNotificationType { get; set; }
        public bool AllowToChangeOwnPassword { get; set; }
        public bool AllowPasswordChangeRequests { get; set; }
        public bool IsRecaptchaRequired { get; set; }
        public bool IsSecurityQuestionsRequired { get; set; }
        public int PasswordEmailLinkMaxAge { get; set; }
    }
}
