/*
 * Base for the syslog senders. The constructor validates the application name, caches the local
 * host entry and resolves the receiver endpoint that subclasses connect to. It also supplies the
 * priority calculation and the character filtering that derived formatters use.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.NetworkInformation;

namespace ValvoVex.Net.Syslog
{
    public abstract class SyslogSender
    {
        #region Members and Properties

        protected IPHostEntry thishost;
        protected IPEndPoint receiverendpoint;
        public string ApplicationName { get; set; }
        public Facility Facility { get; set; }

        #endregion

        #region Constructors

        public SyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName)
        {
            // A null name makes ToCharArray throw. An empty name passes, since TrueForAll is true
            // on an empty list.
            if (IsValidApplicationName(ApplicationName))
            {            
                thishost = Dns.GetHostEntry(Dns.GetHostName());

                IPAddress ipaddr = null;
                // do we have a literal IP?
                if (IPAddress.TryParse(Hostname, out ipaddr))            
                {
                    receiverendpoint = new IPEndPoint(ipaddr, Port);
                }
                else
                {
                    // Doesn't parse as IPv4 or IPv6 so lets try DNS
                    IPHostEntry remotehost = Dns.GetHostEntry(Hostname);
                    // When the name needs DNS, only the first resolved address is used, which may
                    // be IPv4 or IPv6.
                    receiverendpoint = new IPEndPoint(remotehost.AddressList[0], Port);            
                }
                this.Facility = Facility;
                this.ApplicationName = ApplicationName;
            }
            else
            {
                throw new ArgumentException("Application Name contains invalid characters. Only printable ASCII non-space characters are allowed.");
            }
        }

        #endregion

        #region Abstract Methods

        public abstract void SendMessage(Severity Severity, DateTime Timestamp, String Message);

        #endregion

        #region Public Methods

        public virtual void SendMessage(Severity Severity, String Message)
        {
            // Timestamps default to local time.
            SendMessage(Severity, DateTime.Now, Message);
        }

        #endregion

        #region Protected Methods

        protected virtual int CalculatePriority(Facility Facility, Severity Severity)
        {
            // Facility value 1 with severity value 5 gives 1*8+5 = 13.
            return (int)Facility * 8 + (int)Severity;
        }

        protected virtual bool IsValidApplicationName(string ApplicationName)
        {
            return new List<char>(ApplicationName.ToCharArray()).TrueForAll(c => IsPrintableASCIINonSpaceChar(c));
        }

        protected string ReplaceNonPrintableASCIIChars(string msg)
        {
            string finalmsg = string.Empty;
            char[] chararray = msg.ToCharArray();
            // Each UTF-16 unit outside 32 to 126 becomes a numeric entity, e.g. é (233) becomes
            // "&#233;".
            foreach (char c in chararray)
            {
                int code = Convert.ToInt32(c);
                // Codes 9 through 13 are tab, line feed, vertical tab, form feed and carriage
                // return. They are flattened to spaces so a message stays on one line.
                if (code >= 9 && code <= 13)
                {
                    finalmsg += " ";
                }
                // 32=Space and 33=Exclamation Point
                else if (code >= 32 && code <= 126)
                {
                    // add normally
                    finalmsg += c.ToString();
                }
                else
                {
                    // Replace the Nonprinting char
                    finalmsg += "&#" + code.ToString() + ";";
                }
            }
            // Trimming also removes the spaces produced from leading or trailing line breaks.
            return finalmsg.Trim();
        }

        protected bool IsPrintableASCIINonSpaceChar(char Char)
        {
            int code = Convert.ToInt32(Char);
            // The range 33 through 126 excludes space (32) and DEL (127).
            return code >= 33 && code <= 126;
        }

        #endregion
    }
}
