/*
 * Creates a new SmtpNotificationService bound to the given logger; callers must still call
 * Initialize with settings before sending.
 */
using ValvoVex.DMZ.Core;

namespace ValvoVex.Net.Mail
{
    public class SmtpNotificationServiceFactory : IEmailNotificationServiceFactory
    {
        public IEmailNotificationService GetService(ILogger logger)
        {
            return new SmtpNotificationService(logger);
        }
    }
}
