/*
 * Builds IETF-style syslog messages and leaves transport to subclasses through SendBytes. The
 * header is priority, version 1, an ISO-like timestamp, host name and application name, followed
 * by '-' placeholders. The body is the message as UTF-8, preceded by a UTF-8 byte order mark.
 * Unlike the BSD sender, there is no length limit or splitting here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Sockets;
using System.Text;
using System.Globalization;

namespace ValvoVex.Net.Syslog
{
    public abstract class IetfSyslogSender : SyslogSender
    {
        #region Members and Properties

        protected const int PROTOCOL_VERSION = 1;
        protected const string NILVALUE = "-";

        #endregion

        #region Constructors

        public IetfSyslogSender(string Hostname, Int32 Port, Facility Facility, string ApplicationName)
            : base(Hostname, Port, Facility, ApplicationName)
        { }

        #endregion

        #region Protected Methods

        /// <summary>
        /// Receives the full assembled message; any framing on the wire is the subclass's job.
        /// </summary>
        protected abstract void SendBytes(byte[] MessageBytes);

        #endregion

        #region Public Methods

        public override void SendMessage(Severity Severity, DateTime Timestamp, String Message)
        {
            //MessageProcID, MessageID and StructuredData is set to NILVALUE according to the RFC unless specified otherwise.
            string header = FormatHeader(Severity, Timestamp);

            string msgProcID = NILVALUE;

            // Concatenate our ASCII encoded and our UTF8 encoded strings together
            string strEntry = $"{header} {msgProcID} ";
            byte[] entryBytes = Encoding.ASCII.GetBytes(strEntry);             
            // The UTF-8 byte order mark, placed between the ASCII header and the UTF-8 text.
            byte[] bomBytes = Encoding.UTF8.GetPreamble();
            byte[] msgBytes = Encoding.UTF8.GetBytes(Message);
            // Layout is header bytes, then BOM, then message bytes, with no separator between BOM
            // and message.
            byte[] resultBytes = new byte[entryBytes.Length + bomBytes.Length + msgBytes.Length];
            entryBytes.CopyTo(resultBytes, 0);
            bomBytes.CopyTo(resultBytes, entryBytes.Length);
            msgBytes.CopyTo(resultBytes, entryBytes.Length + bomBytes.Length);
            SendBytes(resultBytes);
        }

        #endregion

        #region Private Methods

        private string FormatHeader(Severity Severity, DateTime Timestamp)
        {
            int priority = CalculatePriority(Facility, Severity);
            // Argument {5} is used twice, giving two '-' fields.
            return String.Format("<{0}>{1} {2} {3} {4} {5} {5}", priority, PROTOCOL_VERSION, FormatTimestamp(Timestamp), FormatHostname(), ApplicationName, NILVALUE);
        }

        private string FormatTimestamp(DateTime Timestamp)
        {
            string date = Timestamp.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
            // "ff" keeps two fractional digits and "K" adds the offset: "Z" for UTC, e.g. "+02:00"
            // for local, and nothing for unspecified kind; 14:03:07.450 UTC gives "14:03:07.45Z".
            string time = Timestamp.ToString("HH:mm:ss.ffK", CultureInfo.InvariantCulture);
            return String.Format("{0}T{1}", date, time);
        }
        
        private string FormatHostname()
        {            
            // Falls back to the first address, or to '-' when there is none; a non-empty name is
            // kept whole, domain included.
            if(thishost.HostName == String.Empty)
            {                
                if(thishost.AddressList.Count() == 0)
                    return NILVALUE;
                else
                    return thishost.AddressList[0].ToString();
            }
            return thishost.HostName;
        }

        #endregion
    }
}
