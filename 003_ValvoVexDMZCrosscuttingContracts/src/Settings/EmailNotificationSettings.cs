namespace ValvoVex.DMZ.Crosscutting.Contracts.Settings
{
  /// <summary>
  /// Settings for email Notifications.
  /// This is only used for Email Alert Notifications.
  /// </summary>
  public class EmailNotificationSettings
  {
    /// <summary>
    /// SMTP server hostname or IP address for Email Alert Notifications.
    /// </summary>
    public string SmtpServer { get; set; }

    /// <summary>
    /// SMTP server access port for Email Alert Notifications.
    /// </summary>
    public int SmtpPort { get; set; }

    /// <summary>
    /// SMTP server Connection Timeout in seconds for Email Alert Notifications.
    /// </summary>
    public int SmtpConnectionTimeoutSeconds { get; set; }

    /// <summary>
    /// SMTP server login username for Email Alert Notifications.  Can be empty if no login is required.
    /// </summary>
    public string SmtpUsername { get; set; }

    /// <summary>
    /// SMTP login password. Can be empty if no login is required.
    /// </summary>
    public string SmtpPassword { get; set; }

    /// <summary>
    /// Simple check if they have a login username or not
    /// </summary>
    public bool HasSmtpCredentials => !string.IsNullOrEmpty(SmtpUsername);

    /// <summary>
    /// TO Email address for Alert Notifications.
    /// </summary>
    public string AlertNotificationToAddress { get; set; }

    /// <summary>
    /// TO Email address for CRITICAL Alert Notifications.
    /// </summary>
    public string AlertNotificationCriticalToAddress { get; set; }

    /// <summary>
    /// FROM Email address for Alert Notifications.
    /// </summary>
    public string AlertNotificationFromAddress { get; set; }

    /// <summary>
    /// Hard setting for using SSL.
    /// </summary>
    public bool EnableSsl { get; set; }

    /// <summary>
    /// Ignore Mail Server Certificate errors reported by the SMTP server.
    /// </summary>
    public bool IgnoreCertErrors { get; set; }
  }
}
