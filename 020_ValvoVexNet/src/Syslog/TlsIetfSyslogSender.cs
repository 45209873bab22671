/*
 * Sends IETF syslog messages over a TLS-wrapped TCP connection. The constructor connects and
 * completes the TLS handshake at once, so an unreachable receiver or a rejected certificate makes
 * construction throw. Each message is framed by its byte count. A certificate with no policy
 * errors is always accepted; any other is accepted only when the ignore flag was passed in.
 */
using System;
using System.Net.NetworkInformation;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.Net.Syslog
{
    public class TlsIetfSyslogSender : IetfSyslogSender
    {
        #region Members and Properties

        public const Int32 DEFAULT_PORT = 6514;
        /// <summary>
        /// Read by IgnoreCertProbsValidation during the handshake.
        /// </summary>
        bool m_ignorecertprobs;
        private TcpClient m_tcpclient;
        private SslStream m_sslstream;

        #endregion

        #region Constructors

        public TlsIetfSyslogSender(string Hostname, Facility Facility, string ApplicationName)
            : this(Hostname, DEFAULT_PORT, Facility, ApplicationName)
        { }

        // Use this constructor if you are using self-signed certificates or certificates provided by an untrusted authority
        public TlsIetfSyslogSender(string Hostname, Facility Facility, string ApplicationName, bool IgnoreCertProbs)
            : this(Hostname, DEFAULT_PORT, Facility, ApplicationName, IgnoreCertProbs)
        { }

        public TlsIetfSyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName)
            : this(Hostname, Port, Facility, ApplicationName, false)
        { }

        public TlsIetfSyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName, bool IgnoreCertProbs)
            : base(Hostname, Port, Facility, ApplicationName)
        {
            // Must be set before AuthenticateAsClient below, which invokes the validation
            // callback.
            m_ignorecertprobs = IgnoreCertProbs;

            m_tcpclient = new TcpClient();
            m_tcpclient.Connect(receiverendpoint);
            // With leaveInnerStreamOpen false, closing the SslStream also closes the TCP network
            // stream.
            m_sslstream = new SslStream(m_tcpclient.GetStream(), false, new RemoteCertificateValidationCallback(IgnoreCertProbsValidation));
            // Hostname is the name the server certificate is checked against; a mismatch shows up
            // as a policy error, allowed only when the flag is set.
            m_sslstream.AuthenticateAsClient(Hostname);
        }

        #endregion

        #region Public Methods

        public void Close()
        {
            if (m_sslstream != null)
                m_sslstream.Close();
        }

        #endregion

        #region Protected Methods

        protected override void SendBytes(byte[] MessageBytes)
        {
            // Octet-count framing: a 120-byte message is preceded by the ASCII text "120 ", so the
            // receiver knows where it ends.
            m_sslstream.Write(System.Text.Encoding.ASCII.GetBytes(MessageBytes.Length.ToString() + " "));
            m_sslstream.Write(MessageBytes);
            // Flush pushes both writes out as one message.
            m_sslstream.Flush();
        }

        #endregion

        #region Private Methods

        // The following method is invoked by the RemoteCertificateValidationDelegate.
        private bool IgnoreCertProbsValidation(object sender, X509Certificate certificate, X509Chain chain, SslPolicyErrors sslPolicyErrors)
        {
            if (sslPolicyErrors == SslPolicyErrors.None)
            {
                return true;
            }
            else
            {
                // Any error, whether a name mismatch, an untrusted chain or a missing certificate,
                // is accepted only when the flag was set.
                return m_ignorecertprobs;
            }
        }

        #endregion
    }
}
