using System;
using System.Net;
using System.Net.Mail;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.Net.Mail
{
    /// <summary>
    /// An SMTP client that sends an HELO or EHLO SMTP transaction with a proper FQDN per RFC 5321
    /// </summary>
    public class RfcSmtpClient : SmtpClient
    {
        private static readonly FieldInfo localHostName = GetLocalHostNameField();

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="RfcSmtpClient"/> class.
        /// </summary>
        public RfcSmtpClient()
        {
            Initialize();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RfcSmtpClient"/> class that sends e-mail by using the specified SMTP server. 
        /// </summary>
        /// <param name="host">A <see cref="System.String"/> that specifies the SMTP server used for sending e-mail messages.</param>
        public RfcSmtpClient(string host)
            : base(host)
        {
            Initialize();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="RfcSmtpClient"/> class that sends e-mail by using the specified SMTP server and port.
        /// </summary>
        /// <param name="host">A <see cref="System.String"/> that specifies the SMTP server used for sending e-mail messages.</param>
        /// <param name="port">An <see cref="System.Int32"/> greater than zero that represents the port to be used on host.</param>
        public RfcSmtpClient(string host, int port)
            : base(host, port)
        {
            Initialize();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Indicates what name to use when identifying the sender of the email with SlpSMTP server. 
        /// </summary>
        public string LocalHostName { 
            get
            {
                if (null == RfcSmtpClient.localHostName) {
                    return null;
                }
                return (String)RfcSmtpClient.localHostName.GetValue(this);
            }
            set
            {
                if (String.IsNullOrEmpty(value)) {
                    throw new ArgumentNullException("Invalid local host name '" + value + "'.");
                }
                if (null != RfcSmtpClient.localHostName) {
                    RfcSmtpClient.localHostName.SetValue(this, value);
                }
            } 
        }
        
        #endregion

        #region Overrides

        private void Initialize()
        {
            // Get IPGlobalProperties information on this machine
            IPGlobalProperties properties = IPGlobalProperties.GetIPGlobalProperties();
            // If the HostName property is not empty and DomainName property is not empty, set the LocalHostName property to HostName.DomainName property value.
            if (!String.IsNullOrEmpty(properties.HostName) && !String.IsNullOrEmpty(properties.DomainName))
                LocalHostName = properties.HostName + "." + properties.DomainName;
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }

        #endregion

        #region Private Methods

        private static FieldInfo GetLocalHostNameField()
        {
            // Use Reflection to find the hidden field that stores the LocalHostName value
            BindingFlags bindingFlags = BindingFlags.Instance | BindingFlags.NonPublic;
            return typeof(SmtpClient).GetField("localHostName", bindingFlags);
        }

        #endregion
    }
}
