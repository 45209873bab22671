/*
 * Declares a factory that builds an IEmailNotificationService from a supplied ILogger.
 */
using ValvoVex.DMZ.Core;

namespace ValvoVex.Net.Mail
{
    public interface IEmailNotificationServiceFactory
    {
        IEmailNotificationService GetService(ILogger logger);
    }
}
