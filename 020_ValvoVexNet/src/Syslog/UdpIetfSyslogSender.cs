/*
 * Delivers IETF syslog messages as single UDP datagrams to the endpoint resolved by the base
 * class, connecting once in the constructor.
 */
using System;
using System.Net.Sockets;

namespace ValvoVex.Net.Syslog
{
    public class UdpIetfSyslogSender : IetfSyslogSender
    {
        #region Members and Properties

        public const Int32 DEFAULT_PORT = 514;
        /// <summary>
        /// 65507 is the largest UDP payload over IPv4: 65535 minus an 8-byte UDP header and a
        /// 20-byte IP header.
        /// </summary>
        private const int MAX_MSG_LENGTH = 65507;
        private UdpClient m_client;

        #endregion

        #region Constructors

        public UdpIetfSyslogSender(string Hostname, Facility Facility, string ApplicationName)
            : this(Hostname, DEFAULT_PORT, Facility, ApplicationName)
        { }

        public UdpIetfSyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName)
            : base(Hostname, Port, Facility, ApplicationName)
        {
            m_client = new UdpClient();
            // Connecting fixes the default remote endpoint, so Send needs no address.
            m_client.Connect(receiverendpoint);
        }

        #endregion

        #region Public Methods

        public void Close()
        {
            if (m_client != null)
                m_client.Close();
        }

        #endregion

        #region Protected Methods

        protected override void SendBytes(byte[] MessageBytes)
        {
            // Longer messages are cut to their first 65507 bytes rather than split.
            if (MessageBytes.Length > MAX_MSG_LENGTH)
            {
                m_client.Send(MessageBytes, MAX_MSG_LENGTH);
            }
            else
            {
                m_client.Send(MessageBytes, MessageBytes.Length);
            }
        }

        #endregion
    }
}
