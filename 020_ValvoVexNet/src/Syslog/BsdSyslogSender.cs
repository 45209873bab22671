/*
 * Sends BSD-style syslog lines over UDP to the receiver endpoint held by the SyslogSender base.
 * Each line is built as "<PRI>timestamp host app: text" and encoded as ASCII. SendMessage cuts
 * anything past 1024 bytes. SendMessageRecur instead splits a long line into several datagrams,
 * each tagged with a part number. The socket is connected once in the constructor and released by
 * Close.
 */
using System;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Globalization;

namespace ValvoVex.Net.Syslog
{
    public class BsdSyslogSender : SyslogSender
    {
        #region Members and Properties

        public const Int32 DEFAULT_PORT = 514;
        /// <summary>
        /// Byte limit per datagram: SendMessage discards the excess, while SendMessageRecur carries
        /// it into further parts.
        /// </summary>
        private const int MAX_MSG_LENGTH = 1024;
        private UdpClient m_client;

        #endregion

        #region Constructors

        public BsdSyslogSender(string Hostname, Facility Facility, string ApplicationName)
            : this(Hostname, DEFAULT_PORT, Facility, ApplicationName)
        { }

        public BsdSyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName)
            : base(Hostname, Port, Facility, ApplicationName)
        {
            m_client = new UdpClient();
            // Connecting fixes the default remote endpoint, so the Send calls below need no
            // address.
            m_client.Connect(receiverendpoint);
        }

        #endregion

        #region Public Methods

        public override void SendMessage(Severity Severity, DateTime Timestamp, String Message)
        {
            string msg = FormatMessage(Severity, Timestamp, Message);
            // ASCII encoding turns any non-ASCII character into '?', so one character is one byte
            // and the length check counts characters.
            byte[] bytes = Encoding.ASCII.GetBytes(msg);
            if (bytes.Length > MAX_MSG_LENGTH)
            {
                // Only the first 1024 bytes go out; the rest is dropped.
                m_client.Send(bytes, MAX_MSG_LENGTH);
            }
            else
            {
                m_client.Send(bytes, bytes.Length);
            }
        }

        public void SendMessageRecur(Severity Severity, DateTime Timestamp, String MessageHeader, String Message, int Part)
        {
            string header = MessageHeader;
            // Parts after the first are always tagged. Part 1 is tagged only once it proves too
            // long, so a message that fits one datagram carries no marker.
            if (Part > 1)
            {
                header += "TRUNCATION PART #" + Part.ToString() + ": ";
            }

            string msg = FormatMessage(Severity, Timestamp, header+Message);
            byte[] bytes = Encoding.ASCII.GetBytes(msg);
            if (bytes.Length > MAX_MSG_LENGTH)
            {
                if (Part == 1)
                {
                   header += "TRUNCATION PART #1: ";
                   // The header just grew, so the line is formatted and encoded again before the
                   // split.
                   msg = FormatMessage(Severity, Timestamp, header+Message);
                   bytes = Encoding.ASCII.GetBytes(msg);                
                }
                // Everything from byte 1024 on, including any prefix text, becomes the next part's
                // message. That part gets a fresh priority, timestamp, host, app and "TRUNCATION
                // PART #2: " prefix. It may therefore split again; a 2500-byte first line sends
                // 1024, and its 1476-byte remainder is re-wrapped and split once more.
                m_client.Send(bytes, MAX_MSG_LENGTH);

                // send the rest as further messages
                int remlen = bytes.Length - MAX_MSG_LENGTH;
                byte[] rembytes = new byte[remlen];
                for (int i = 0; i < remlen; i++)
                    rembytes[i] = bytes[i + MAX_MSG_LENGTH];
                string remMessage = System.Text.Encoding.ASCII.GetString(rembytes);

                // Passes the original header, not the grown one, so markers do not pile up;
                // recursion depth is one level per part.
                SendMessageRecur(Severity, Timestamp, MessageHeader, remMessage, Part + 1);
            }
            else
                m_client.Send(bytes, bytes.Length);

        }

        public void SendMessageRecur(Severity Severity, DateTime Timestamp, String MessageHeader, String Message)
        {
            SendMessageRecur(Severity, Timestamp, MessageHeader, Message, 1);
        }
        /// <summary>
        /// Same as the overload above with an empty header.
        /// </summary>
        public void SendMessageRecur(Severity Severity, DateTime Timestamp, String Message)
        {
            SendMessageRecur(Severity, Timestamp, "", Message, 1);
        }

        public void Close()
        {
            if (m_client != null)
                m_client.Close();
        }
        #endregion

        #region Private Methods

        private string FormatMessage(Severity Severity, DateTime Timestamp, String Message)
        {
            // CalculatePriority lives in the base; the result is the number inside the angle
            // brackets.
            int priority = CalculatePriority(Facility, Severity);
            return String.Format("<{0}>{1} {2} {3}: {4}", priority, FormatTimestamp(Timestamp), FormatHostname(), ApplicationName, ReplaceNonPrintableASCIIChars(Message));
        }

        private string FormatTimestamp(DateTime Timestamp)
        {
            // The day is space-padded to two characters, so day 5 gives " 5". Month and time use
            // the invariant culture, e.g. "Mar  5 09:07:03".
            return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", Timestamp.ToString("MMM", CultureInfo.InvariantCulture), Timestamp.Day.ToString(CultureInfo.InvariantCulture).PadLeft(2, ' '), Timestamp.ToString("HH:mm:ss", CultureInfo.InvariantCulture));
        }

        private string FormatHostname()
        {            
            // AddressList[0] is read here even when the host name is non-empty.
            if (thishost.HostName == String.Empty || thishost.HostName == thishost.AddressList[0].ToString()) // .NET Core on the Mac OS returns the Machine IP address for HostName
            {
                return thishost.AddressList[0].ToString();
            }
            else if (thishost.HostName.Contains("."))
            {
                // Keeps the short name only, e.g. "host1.corp.local" becomes "host1".
                return thishost.HostName.Substring(0, thishost.HostName.IndexOf("."));
            }
            else
            {
                return thishost.HostName;
            }
        }

        #endregion
    }
}
