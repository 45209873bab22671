/*
 * Sends plain-text alert emails over SMTP using settings stored by Initialize, which must run
 * before any send because the send path reads those settings directly. Each send builds a
 * MailMessage, opens an RfcSmtpClient for the configured server and port, applies SSL, timeout and
 * optional credentials, then sends. When certificate errors are to be ignored, the process-wide
 * ServicePointManager validation callback is swapped for one that accepts every certificate. A
 * static lock is held while it is swapped, and the finally block restores it. Send failures are
 * logged and swallowed.
 */
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using System;
using System.Net;
using System.Net.Mail;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.Threading;

namespace ValvoVex.Net.Mail
{
    public class SmtpNotificationService : IEmailNotificationService
    {
        private readonly ILogger _logger;
        /// <summary>
        /// Null until Initialize runs.
        /// </summary>
        private EmailNotificationSettings _settings;
        /// <summary>
        /// Static, so it serializes callback swaps across every instance; a second sender that
        /// ignores certificate errors waits here until the first send finishes.
        /// </summary>
        private static readonly object CertificateCallbackLock = new object();

        public SmtpNotificationService(ILogger logger)
        {
            _logger = logger;
        }

        public void Initialize(EmailNotificationSettings settings)
        {
            _settings = settings;
        }

        public void SendAlertNotificationMessage(string subject, string body)
        {
            // Settings are read here, outside the try in SendNotificationMessage, so calling
            // before Initialize throws to the caller instead of being logged.
            SendNotificationMessage(subject, body, _settings.AlertNotificationToAddress, _settings.AlertNotificationFromAddress);
        }

        private void SendNotificationMessage(string subject, string body, string toAddress, string fromAddress)
        {
            string method = "SmtpNotificationService.SendNotificationMessage";
            RemoteCertificateValidationCallback previousCallback = ServicePointManager.ServerCertificateValidationCallback;
            // Tells the finally block whether the lock is held and a callback needs restoring.
            bool callbackReplaced = false;
            try
            {
                MailMessage message = new MailMessage(fromAddress, toAddress, subject, body);

                using (RfcSmtpClient smtpClient = new RfcSmtpClient(_settings.SmtpServer, _settings.SmtpPort))
                {
                    if (_settings.EnableSsl)
                    {
                        _logger.Debug(string.Format("{0}: SSL enabled - IgnoreCertErrors={1}", method, _settings.IgnoreCertErrors));
                        smtpClient.EnableSsl = true;
                        if (_settings.IgnoreCertErrors)
                        {
                            Monitor.Enter(CertificateCallbackLock);
                            callbackReplaced = true;
                            // Read again under the lock, so the value restored is the one current
                            // when this thread took the lock.
                            previousCallback = ServicePointManager.ServerCertificateValidationCallback;
#pragma warning disable S4830 // Server certificates should be verified during SSL/TLS connections
                            ServicePointManager.ServerCertificateValidationCallback = delegate (
                                object o,
                                X509Certificate cert,
                                X509Chain chain,
                                SslPolicyErrors sslerrors)
                            { return true; };
#pragma warning restore S4830
                       }
                    }
                    else
                    {
                        _logger.Debug(string.Format("{0}: SSL disabled", method));
                    }

                    // Setting is in seconds and Timeout takes milliseconds, e.g. 30 becomes 30000.
                    smtpClient.Timeout = _settings.SmtpConnectionTimeoutSeconds * 1000;
                    if (_settings.HasSmtpCredentials) {
                        smtpClient.Credentials = new NetworkCredential(_settings.SmtpUsername, _settings.SmtpPassword);
                    }

                    smtpClient.Send(message);
                    _logger.Info(string.Format("{0}: Email notification with subject '{1}' sent to {2} via {3}:{4}", method, subject, toAddress, _settings.SmtpServer, _settings.SmtpPort));
                }
            }
            catch (Exception ex)
            {
                // The exception is not rethrown, so callers cannot tell whether the alert went
                // out.
                _logger.Error(string.Format("{0}: Error sending email notification with subject '{1}' to {2} via {3}:{4}", method, subject, toAddress, _settings.SmtpServer, _settings.SmtpPort));
                _logger.Exception(method, ex);
            }
            finally
            {
                if (callbackReplaced)
                {
                    // The callback is restored before the lock is released, so the next waiting
                    // sender saves the original callback rather than the accept-all one.
                    ServicePointManager.ServerCertificateValidationCallback = previousCallback;
                    Monitor.Exit(CertificateCallbackLock);
                }
            }
        }
    }
}
