/*
 * Declares an email alert service that takes its settings through Initialize and sends alerts as
 * subject and body strings.
 */
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;

namespace ValvoVex.Net.Mail
{
    public interface IEmailNotificationService
    {
        void Initialize(EmailNotificationSettings settings);

        void SendAlertNotificationMessage(string subject, string body);
    }
}
