using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;

namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.Password
{
    /// <summary>
    /// Password change permissions and notification settings. The unit of PasswordEmailLinkMaxAge
    /// is not fixed by this model, so check the consuming code before changing how it is read.
    /// </summary>
    public class PasswordPermissionsModel
    {
        /// <summary>
        /// Indicates the type of email notification that should be sent to users when their passwords are changed.
        /// </summary>
        public PasswordChangeEmailNotificationTypes PasswordChangeEmailNotificationType { get; set; }

        /// <summary>
        /// Controls whether users may change their own password.
        /// </summary>
        public bool AllowToChangeOwnPassword { get; set; }

        /// <summary>
        /// Controls whether users may request passwords be changed, either through
        /// an auto-generated email or by providing answers to security questions.
        /// </summary>
        public bool AllowPasswordChangeRequests { get; set; }

        /// <summary>
        /// Controls whether a user’s password-change attempt is blocked if they enter the Captcha
        /// incorrectly.
        /// </summary>
        public bool IsRecaptchaRequired { get; set; }

        /// <summary>
        /// All external users are required to register security questions and answers, and external
        /// users who want to change their password must provide answers to these security questions.
        /// If a password-change request is received without answers to qualifying security questions, 
        /// the password is not changed.
        /// </summary>
        public bool IsSecurityQuestionsRequired { get; set; }

        /// <summary>
        /// This setting controls the maximum age limit of the link. When a password change request is received,
        /// a link is emailed to the user; if the user does not act on this link within the amount of time you set in this
        /// field, their password change request expires. 
        /// </summary>
        public int PasswordEmailLinkMaxAge { get; set; }
    }
}
