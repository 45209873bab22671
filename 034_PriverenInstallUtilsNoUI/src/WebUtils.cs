/*
 * Provides network checks and file downloads that report through an integer return code plus a
 * text log in a ref string, with 0 meaning success. String inputs of the public methods first pass
 * through a helper that cuts them at the first NUL character. Proxy lookup, socket tests, remote
 * file size and single downloads run synchronously on the caller's thread. The batch path parses
 * sectioned key=value text into entries and writes a status file marking each ID Queued. A
 * background thread then downloads the entries one by one through DownloadFile and rewrites each
 * entry's line. Both sides open that file exclusively and retry for up to five seconds, so callers
 * can poll it through ReadBatchDownloadStatusFile while the thread runs.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Net.Security;
using System.Text;
using System.Collections;
using System.Collections.Generic;
namespace Priveren.InstallUtilsNoUI
{
    /// <summary>
    /// The public methods are instance methods but share static state: the proxy credentials the
    /// batch thread uses. Every public method returns 0 for success, and any other value names the
    /// stage that failed. The ref message collects a readable log of the steps taken, on failure
    /// and, for several methods, on success too.
    /// </summary>
    public class WebUtils
    {
        /// <summary>
        /// Proxy credentials for the batch thread. BatchFileDownloadAsync stores them here because
        /// the static thread procedure receives only the download list. Each DownloadFile call made
        /// by that thread reads them back.
        /// </summary>
        private static string m_strProxyUser = "";
        private static string m_strProxyPassword = "";

        /// <summary>
        /// Internal form of the authentication choice. DownloadFile maps the caller's codes 1 and 2
        /// to None and Basic, so these numeric values are not the ones callers pass in.
        /// </summary>
        private enum WebAuthType : int
        {
            None = 0,
            Basic = 1,
        }

        #region Private functions

        /// <summary>
        /// Normalises a string argument. It returns "" for null, for empty text or for text that
        /// starts with a NUL; otherwise it returns the characters before the first NUL. For example
        /// "C:\Temp\a.zip\0\0junk" yields "C:\Temp\a.zip", so NUL-padded text tests and compares
        /// like an ordinary string.
        /// </summary>
        private static string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            if (strInstallShieldString == null)
            {
                return "";
            }

            if (String.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }

            // A leading NUL means the buffer holds no text, so the method returns early instead of
            // building an empty result.
            if (strInstallShieldString[0] == 0)
            {
                return "";
            }

            StringBuilder siInstallShieldString = new StringBuilder();
            // Copies characters up to, but not including, the first NUL; everything after it is
            // dropped.
            foreach (char c in strInstallShieldString)
            {
                if (c == 0)
                {
                    break;
                }

                siInstallShieldString.AppendFormat("{0}", c);
            }

            return siInstallShieldString.ToString();
        }

        /// <summary>
        /// Lenient conversion, used for the Timeout key of batch info. "30" gives 30, and null
        /// gives 0 by Convert's rules. Text such as "abc", or an out-of-range "99999999999", also
        /// gives 0 through the catch. A 0 later becomes the minimum timeout when DownloadFile
        /// clamps it.
        /// </summary>
        private int Helper_StringToInt32(string strStringToConvert)
        {
            int iRetVal = 0;

            try
            {
                iRetVal = Convert.ToInt32(strStringToConvert);
            }
            catch
            {
                iRetVal = 0;
            }

            return iRetVal;
        }

        /// <summary>
        /// Formats an exception as CRLF-separated Name=Value lines, each name prefixed with the
        /// given text. Helper_GetWebExceptionDetails passes "BaseException_" or "InnerException_",
        /// so nested blocks stay apart, e.g. "InnerException_Message=...". If the formatting itself
        /// throws, the lines built so far are returned with a note appended, and nothing
        /// propagates.
        /// </summary>
        private string Helper_GetExceptionDetails(Exception eException, string strPropertyNamePrepend)
        {
            if (eException == null)
            {
                return "Null Exception - details not evailable.";
            }

            string strPrepend = "";
            if (!String.IsNullOrEmpty(strPropertyNamePrepend))
            {
                strPrepend = strPropertyNamePrepend;
            }

            StringBuilder sbBuilder = new StringBuilder();

            try
            {
                // Null members are written as <null>, so each of these four lines appears even
                // when the member is unset and the block keeps a fixed shape.
                sbBuilder.AppendFormat(strPrepend + "Source={0}\r\n", (eException.Source == null) ? "<null>" : eException.Source);
                sbBuilder.AppendFormat(strPrepend + "Message={0}\r\n", (eException.Message == null) ? "<null>" : eException.Message);
                sbBuilder.AppendFormat(strPrepend + "BaseException={0}\r\n", (eException.GetBaseException() == null) ? "<null>" : eException.GetBaseException().ToString());
                sbBuilder.AppendFormat(strPrepend + "InnerException={0}\r\n", (eException.InnerException == null) ? "<null>" : eException.InnerException.ToString());

                if (eException.Data == null)
                {
                    sbBuilder.Append(strPrepend + "DataCount=<null>\r\n");
                }
                else
                {
                    sbBuilder.AppendFormat(strPrepend + "DataCount={0}\r\n", eException.Data.Count);
                    // Data entries become Data_<key>=<value> lines. If enumerating them fails, a
                    // note is added, the lines already written are kept, and the result is still
                    // returned.
                    if (eException.Data.Count > 0)
                    {
                        try
                        {
                            IDictionaryEnumerator oIDEDataEnumerator = eException.Data.GetEnumerator();
                            if (oIDEDataEnumerator != null)
                            {
                                while (oIDEDataEnumerator.MoveNext())
                                {
                                    sbBuilder.AppendFormat(strPrepend + "Data_{0}={1}\r\n", oIDEDataEnumerator.Entry.Key.ToString(), (oIDEDataEnumerator.Entry.Value == null) ? "<null>" : oIDEDataEnumerator.Entry.Value.ToString());
                                }
                            }
                        }
                        catch
                        {
                            sbBuilder.Append("\r\nException occurred while enumerating key=value data.\r\n");
                        }
                    }
                }
            } // try
            catch (Exception ExceptionDetails_e)
            {
                // Partial output plus the formatting error is returned, so the caller's log always
                // gets some text rather than an exception.
                return sbBuilder.ToString() + "\r\n" +
                    "Exception occurred while getting Exception details: " + ExceptionDetails_e.ToString() + "\r\n";
            }

            return sbBuilder.ToString();
        }

        /// <summary>
        /// Formats a WebException for the message log. It writes status, message and response, then
        /// the Data entries, then the base and inner exceptions, each followed by its own prefixed
        /// details block from Helper_GetExceptionDetails. GetBaseException returns the exception
        /// itself when there is no inner exception, so in that case the BaseException block repeats
        /// this WebException's own fields.
        /// </summary>
        private string Helper_GetWebExceptionDetails(WebException weException)
        {
            if (weException == null)
            {
                return "Null WebException - details not evailable.";
            }

            StringBuilder sbBuilder = new StringBuilder();

            try
            {
                sbBuilder.AppendFormat("Source={0}\r\n", (weException.Source == null) ? "<null>" : weException.Source);
                // Status separates failures such as name resolution, connect or timeout from
                // ProtocolError. The size method relies on that split to choose between return
                // codes 1 and 2.
                sbBuilder.AppendFormat("Status={0}\r\n", weException.Status.ToString());
                sbBuilder.AppendFormat("Message={0}\r\n", (weException.Message == null) ? "<null>" : weException.Message);
                sbBuilder.AppendFormat("RemoteHostResponse={0}\r\n", (weException.Response == null) ? "<null>" : weException.Response.ToString());

                if (weException.Data == null)
                {
                    sbBuilder.Append("DataCount=<null>\r\n");
                }
                else
                {
                    sbBuilder.AppendFormat("DataCount={0}\r\n", weException.Data.Count);
                    if (weException.Data.Count > 0)
                    {
                        try
                        {
                            IDictionaryEnumerator oIDEDataEnumerator = weException.Data.GetEnumerator();
                            if (oIDEDataEnumerator != null)
                            {
                                while (oIDEDataEnumerator.MoveNext())
                                {
                                    sbBuilder.AppendFormat("Data_{0}={1}\r\n", oIDEDataEnumerator.Entry.Key.ToString(), (oIDEDataEnumerator.Entry.Value == null) ? "<null>" : oIDEDataEnumerator.Entry.Value.ToString());
                                }
                            }
                        }
                        catch
                        {
                            sbBuilder.Append("\r\nException occurred while enumerating key=value data.\r\n");
                        }
                    }
                }

                // The base exception is written both as its full ToString text and as a prefixed
                // field-by-field block; the inner exception below is handled the same way.
                sbBuilder.AppendFormat("BaseException={0}\r\n", (weException.GetBaseException() == null) ? "<null>" : weException.GetBaseException().ToString());
                if (weException.GetBaseException() != null)
                {
                    sbBuilder.Append(Helper_GetExceptionDetails(weException.GetBaseException(), "BaseException_"));
                }
                sbBuilder.AppendFormat("InnerException={0}\r\n", (weException.InnerException == null) ? "<null>" : weException.InnerException.ToString());
                if (weException.InnerException != null)
                {
                    sbBuilder.Append(Helper_GetExceptionDetails(weException.InnerException, "InnerException_"));
                }
            } // try
            catch (Exception WebExceptionDetails_e)
            {
                return sbBuilder.ToString() + "\r\n" +
                    "Exception occurred while getting WebException details: " + WebExceptionDetails_e.ToString() + "\r\n";
            }

            return sbBuilder.ToString();
        }

        /// <summary>
        /// Deletes a file, turning any exception into false with its text in svError. File.Delete
        /// does not throw when the file is already absent, so that case returns true.
        /// </summary>
        private static bool Helper_DeleteFile(string strFile, ref string svError)
        {
            bool bRetVal = true;

            try
            {
                File.Delete(strFile);
            }
            catch (Exception DeleteFile_e)
            {
                svError = DeleteFile_e.ToString();
                bRetVal = false;
            }

            return bRetVal;
        }

        #endregion // Private functions

        #region Proxy info

        /// <summary>
        /// Reports the system proxy that would serve a URL, without requesting the URL itself.
        /// Return codes: 1 for no URL, 2 when the URL does not parse, 3 when the proxy lookup
        /// throws. Otherwise it returns 0, including when no proxy applies; strErrorMsg then says
        /// "enabled" or "not enabled". The host, port and credential outputs are cleared only after
        /// the URL is validated, so on returns 1 and 2 they keep the caller's values.
        /// </summary>
        public int GetProxyInfo(string strURL, ref string strProxyHost, ref string strProxyPort, ref string strProxyUser, ref string strProxyPassword, ref string strErrorMsg)
        {
            string strFixedURL = Helper_FixInstallShieldString(strURL);
            Uri uriURL = null;

            if (String.IsNullOrEmpty(strFixedURL))
            {
                strErrorMsg = "URL is not specified.";
                return 1;
            }

            try
            {
                // This is just used to get the proxy info. Doesn't actually connect to this URL.
                uriURL = new Uri(strFixedURL);
                if (uriURL == null)
                {
                    strErrorMsg = "Invalid URL - unable to initialize URL object.";
                    return 2;
                }
            }
            catch (Exception InvalidURI_e)
            {
                strErrorMsg = "Invalid URL: " + InvalidURI_e.ToString();
                return 2;
            }

            // ORs extra protocols into the process-wide setting rather than replacing it, so
            // protocols already enabled stay enabled. The change applies to later requests made
            // anywhere in this process.
            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol | SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            strErrorMsg = "";
            strProxyHost = "";
            strProxyPort = "";
            strProxyUser = "";
            strProxyPassword = "";

            try
            {
                IWebProxy SysWebProxy = WebRequest.GetSystemWebProxy();
                // When no proxy applies, GetProxy returns the destination URI itself. So a null
                // result, an empty host, or a host equal to the target's host all mean a direct
                // connection. For a target on host server1 with no proxy configured, ProxyUri.Host
                // is "server1", and the method returns 0 with "not enabled".
                Uri ProxyUri = SysWebProxy.GetProxy(uriURL);
                if (ProxyUri == null)
                {
                    strErrorMsg = "Proxy is not enabled for this protocol.";
                    return 0;
                }

                if (String.IsNullOrEmpty(ProxyUri.Host))
                {
                    strErrorMsg = "Proxy is not enabled for this protocol.";
                    return 0;
                }

                // The host comparison ignores case, so a returned host that differs from the
                // target only in letter case still counts as no proxy.
                if (String.Compare(ProxyUri.Host, uriURL.Host, true) == 0)
                {
                    strErrorMsg = "Proxy is not enabled for this protocol.";
                    return 0;
                }

                // Proxy is configured for the URL. Get the details...
                strErrorMsg = "Proxy is enabled for this protocol.";
                strProxyHost = ProxyUri.Host;
                strProxyPort = Convert.ToString(ProxyUri.Port);

                // Credentials set on the system proxy object take priority. Only a
                // NetworkCredential is read; any other ICredentials implementation leaves user and
                // password empty at this point.
                if (SysWebProxy.Credentials != null)
                {
                    if (SysWebProxy.Credentials is NetworkCredential)
                    {
                        NetworkCredential ProxyCredentials = (NetworkCredential)SysWebProxy.Credentials;

                        strProxyUser = ProxyCredentials.UserName;
                        strProxyPassword = ProxyCredentials.Password;
                    }
                }

                // To get the user name and password, we need to parse them from the attribute UserInfo.
                if (String.IsNullOrEmpty(strProxyUser))
                {
                    if (!String.IsNullOrEmpty(ProxyUri.UserInfo))
                    {
                        if (ProxyUri.UserInfo.IndexOf(':') > 0)
                        {
                            try
                            {
                                strProxyUser = ProxyUri.UserInfo.Substring(0, ProxyUri.UserInfo.IndexOf(':'));
                                strProxyPassword = ProxyUri.UserInfo.Substring(ProxyUri.UserInfo.IndexOf(':') + 1);
                            }
                            catch
                            {
                                strProxyUser = "";
                                strProxyPassword = "";
                            }
                        }
                    }
                }
            } // try
            catch (Exception GetProxyInfo_e)
            {
                strErrorMsg = "Exception occurred while retrieving proxy info: " + GetProxyInfo_e.ToString();
                return 3;
            }

            // No error
            return 0;
        }

        #endregion // Proxy info

        #region TestSocket info

        /// <summary>
        /// Checks that a TCP or UDP endpoint can be connected, given either an IP literal or a host
        /// name. Return codes: 1 for a bad argument, 2 when connecting to an IP literal fails, 3
        /// when the name cannot be resolved, 4 when every resolved address fails. Otherwise it
        /// returns 0. With a host name, each resolved address is tried and reported on its own
        /// line, and one success is enough for 0.
        /// </summary>
        public int TestSocketConnection(string strHost, long lPort, string strProtocol, long lTimeout, ref string strErrorMsg)
        {
            int iPort = 0;
            int iTimeout = 0;
            string strFixedHost = Helper_FixInstallShieldString(strHost);
            string strFixedProtocol = Helper_FixInstallShieldString(strProtocol);

            if (String.IsNullOrEmpty(strFixedHost))
            {
                strErrorMsg = "Host is not specified.";
                return 1;
            }

            // The port must be 1..65535, which also makes the later cast to int lossless.
            if (lPort < 1 || lPort > 65535)
            {
                strErrorMsg = "Invalid port number.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedProtocol))
            {
                strErrorMsg = "Protocol is not specified. Must be one of: 'TCP', 'UDP'.";
                return 1;
            }

            // Protocol names are compared ignoring case, so "tcp" and "Udp" are accepted; the
            // caller's spelling is kept in the messages.
            if (String.Compare(strFixedProtocol, "TCP", true) != 0 && String.Compare(strFixedProtocol, "UDP", true) != 0)
            {
                strErrorMsg = "Unsupported protocol specified ('" + strFixedProtocol + "'). Must be one of: 'TCP', 'UDP'.";
                return 1;
            }

            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol | SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // The timeout is clamped to 5..600 before the cast, so 2 becomes 5 and 1000 becomes
            // 600. Socket ReceiveTimeout and SendTimeout take this value in milliseconds.
            if (lTimeout < 5)
            {
                lTimeout = 5;
            }

            if (lTimeout > 600)
            {
                lTimeout = 600;
            }

            iPort = (int)lPort;
            iTimeout = (int)lTimeout;

            // Check if a valid IP address was provided in the strHost parameter...
            bool bHostIsIP = false;
            IPAddress objIP = null;
            // IPAddress.Parse throws for anything that is not an address literal. So an IPv4 or
            // IPv6 literal takes the direct path, while a name such as "buildserver" falls through
            // to DNS resolution.
            try
            {
                objIP = IPAddress.Parse(strFixedHost);
                if (objIP != null)
                {
                    bHostIsIP = true;
                }
            }
            catch
            {
                objIP = null;
            }

            if (bHostIsIP)
            {
                // The message starts with a header naming the endpoint, and the outcome text is
                // appended after the dash. An example is "IP: '<address>', port: '443', protocol:
                // 'TCP' - Socket connection test successful."
                strErrorMsg =   "IP: '" + objIP.ToString() + "', port: " +
                                "'" + iPort + "', protocol: '" + strFixedProtocol + "' - ";

                Socket socketRemoteSiteAcceptedSocket = null;

                try
                {
                    IPEndPoint EndPoint = new IPEndPoint(objIP, iPort);

                    // TCP maps to a stream socket and UDP to a datagram socket. The validation
                    // above leaves only these two choices, so the Unknown defaults are always
                    // replaced before the socket is created.
                    SocketType eSocketType = SocketType.Unknown;
                    ProtocolType eProtocolType = ProtocolType.Unknown;
                    if (String.Compare(strFixedProtocol, "TCP", true) == 0)
                    {
                        eSocketType = SocketType.Stream;
                        eProtocolType = ProtocolType.Tcp;
                    }
                    else
                    {
                        eSocketType = SocketType.Dgram;
                        eProtocolType = ProtocolType.Udp;
                    }

                    // Taking the address family from the endpoint lets the same code create
                    // sockets for IPv4 and IPv6 addresses.
                    socketRemoteSiteAcceptedSocket = new Socket(EndPoint.AddressFamily, eSocketType, eProtocolType);
                    socketRemoteSiteAcceptedSocket.ReceiveTimeout = iTimeout;
                    socketRemoteSiteAcceptedSocket.SendTimeout = iTimeout;

                    socketRemoteSiteAcceptedSocket.Connect(EndPoint);

                    // The socket is closed on the success, failure and exception paths, so a test
                    // leaves no open connection behind.
                    if (socketRemoteSiteAcceptedSocket.Connected)
                    {
                        strErrorMsg = strErrorMsg + "Socket connection test successful.";
                        socketRemoteSiteAcceptedSocket.Close();
                        return 0;
                    }
                    else
                    {
                        strErrorMsg = strErrorMsg + "Socket connection test failed.";
                        socketRemoteSiteAcceptedSocket.Close();
                        return 2;
                    }
                }
                catch (Exception TestConnection_e)
                {
                    strErrorMsg = strErrorMsg + "Socket connection test failed: " + TestConnection_e.ToString();
                    if (socketRemoteSiteAcceptedSocket != null)
                    {
                        socketRemoteSiteAcceptedSocket.Close();
                    }
                    return 2;
                }
            }
            else
            {
                #region Host is a peer name.

                // Resolution problems return 3 before any socket is made, whether the lookup
                // throws or yields a null or empty address list.
                IPHostEntry oHostEntry = null;
                try
                {
                    oHostEntry = Dns.GetHostEntry(strFixedHost);
                    if (oHostEntry == null)
                    {
                        strErrorMsg = "Socket connection test failed - could not resolve hostname '" + strFixedHost + "'.";
                        return 3;
                    }

                    if (oHostEntry.AddressList == null)
                    {
                        strErrorMsg = "Socket connection test failed - did not obtain IP address of '" + strFixedHost + "'.";
                        return 3;
                    }

                    if (oHostEntry.AddressList.Length == 0)
                    {
                        strErrorMsg = "Socket connection test failed - did not obtain IP address of '" + strFixedHost + "'.";
                        return 3;
                    }
                }
                catch (Exception HostEntry_e)
                {
                    strErrorMsg = "Socket connection test failed - could not resolve hostname '" + strFixedHost + "': " + HostEntry_e.ToString();
                    return 3;
                }

                // The message is reset so it holds only per-address results. Each address then
                // adds its own header and outcome, separated from the previous one by CRLF.
                strErrorMsg = "";
                bool bOneIPOK = false;
                // Every resolved address is tested, even after one succeeds, so the log reports
                // all of them. Take a name that resolves to one IPv6 and one IPv4 address where
                // only the IPv4 one connects: the method returns 0, with one failed line and one
                // successful line.
                foreach (IPAddress ip4Item in oHostEntry.AddressList)
                {
                    #region Test socket for each resolved IP...

                    // Add new line for new test
                    if (!String.IsNullOrEmpty(strErrorMsg))
                    {
                        strErrorMsg = strErrorMsg + "\r\n";
                    }

                    // Add test header
                    strErrorMsg =   strErrorMsg + "IP: '" + ip4Item.ToString() + "', port: " +
                                    "'" + iPort + "', protocol: '" + strFixedProtocol + "' - ";

                    Socket socketRemoteSiteAcceptedSocket = null;
                    try
                    {
                        IPEndPoint EndPoint = new IPEndPoint(ip4Item, iPort);

                        SocketType eSocketType = SocketType.Unknown;
                        ProtocolType eProtocolType = ProtocolType.Unknown;
                        if (String.Compare(strFixedProtocol, "TCP", true) == 0)
                        {
                            eSocketType = SocketType.Stream;
                            eProtocolType = ProtocolType.Tcp;
                        }
                        else
                        {
                            eSocketType = SocketType.Dgram;
                            eProtocolType = ProtocolType.Udp;
                        }

                        socketRemoteSiteAcceptedSocket = new Socket(EndPoint.AddressFamily, eSocketType, eProtocolType);
                        socketRemoteSiteAcceptedSocket.ReceiveTimeout = iTimeout;
                        socketRemoteSiteAcceptedSocket.SendTimeout = iTimeout;

                        socketRemoteSiteAcceptedSocket.Connect(EndPoint);

                        if (socketRemoteSiteAcceptedSocket.Connected)
                        {
                            strErrorMsg = strErrorMsg + "Socket connection test successful.";
                            bOneIPOK = true; // Note: will be true if one IP is ok - not all IPs need to be ok.
                            socketRemoteSiteAcceptedSocket.Close();
                        }
                        else
                        {
                            strErrorMsg = strErrorMsg + "Socket connection test failed.";
                        }
                    }
                    catch (Exception TestConnection_e)
                    {
                        strErrorMsg = strErrorMsg + "Socket connection test failed: " + TestConnection_e.ToString();
                        if (socketRemoteSiteAcceptedSocket != null)
                        {
                            socketRemoteSiteAcceptedSocket.Close();
                        }
                    }

                    #endregion
                } // foreach (IPAddress ip4Item in oHostEntry.AddressList)

                // A single reachable address is enough for 0; 4 is returned only when all resolved
                // addresses failed.
                if (bOneIPOK)
                {
                    return 0;
                }
                else
                {
                    return 4;
                }

                #endregion
            }
        }

        #endregion // TestSocket info

        #region Get web file size

        /// <summary>
        /// Gets the size of a remote file over ftp, http or https, using the system proxy when it
        /// points somewhere other than the target host. Return codes: 0 when the size is found, 1
        /// for a WebException other than a protocol error, 2 for a protocol error such as a missing
        /// file. It returns 3 when an HTTP Content-Length is zero or absent, and 4 for bad input or
        /// any other failure. lFileSize is set to -1 once the URL is valid and is replaced only
        /// when a size is read.
        /// </summary>
        public int GetWebFileSize(string strURL, string strProxyUser, string strProxyPassword, ref long lFileSize, ref string strErrorMsg)
        {
            bool bUsingProxy = false;
            string strFixedURL = Helper_FixInstallShieldString(strURL);
            string strFixedProxyUser = Helper_FixInstallShieldString(strProxyUser);
            string strFixedProxyPassword = Helper_FixInstallShieldString(strProxyPassword);
            IWebProxy objWebProxy = null;
            System.Uri uriURL = null;

            if (String.IsNullOrEmpty(strFixedURL))
            {
                strErrorMsg = "File URL is not specified.";
                return 4;
            }

            // The scheme is checked ignoring case before parsing. The same prefix tests later
            // choose between the FTP and HTTP branches.
            if (!strFixedURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) &&
                !strFixedURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) &&
                !strFixedURL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
            {
                strErrorMsg = "File URL must include a supported protocol. Supported protocols: http, https, ftp.";
                return 4;
            }

            try
            {
                // This is just used to get the proxy info. Doesn't actually connect to this URL.
                uriURL = new System.Uri(strFixedURL);
                if (uriURL == null)
                {
                    strErrorMsg = "Invalid URL - unable to initialize URL object.";
                    return 4;
                }
            }
            catch (Exception InvalidURI_e)
            {
                strErrorMsg = "Invalid URL: " + InvalidURI_e.ToString();
                return 4;
            }

            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol | SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            strErrorMsg = "";
            lFileSize = -1;

            // Proxy use is decided the same way as in GetProxyInfo: a proxy counts only when its
            // host differs from the target host. If the lookup throws, that is logged and the
            // request goes direct instead of failing.
            try
            {
                // Check if proxy settings exist for the target URL.
                bUsingProxy = false;

                uriURL = new System.Uri(strFixedURL);
                objWebProxy = WebRequest.GetSystemWebProxy();
                Uri ProxyUri = objWebProxy.GetProxy(uriURL);
                
                // Proxy info was set and the proxy is not the same as the web resource.
                if (ProxyUri != null && !String.IsNullOrEmpty(ProxyUri.Host))
                {
                    if (String.Compare(ProxyUri.Host, uriURL.Host, true) != 0)
                    {
                        bUsingProxy = true;
                    }
                }

                if (!bUsingProxy)
                {
                    strErrorMsg = strErrorMsg + "Proxy settings not detected.\r\n";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Proxy settings detected (proxy host: '" + ProxyUri.Host + "').\r\n";

                    // Proxy is used - check if we need to authenticate.
                    if (String.IsNullOrEmpty(strFixedProxyUser))
                    {
                        // Proxy user was not specified. Assume proxy server does not require
                        // authentication. If it does, we're going to fail...
                        strErrorMsg = strErrorMsg + "Proxy credentials not provided.\r\n";
                    }
                    else
                    {
                        // We're assuming a username is sufficient for proxy server authentication.
                        strErrorMsg = strErrorMsg + "Using provided credentials for proxy server...\r\n";

                        // The credentials are attached to the system proxy object, and that object
                        // is assigned to the request below; the password may be empty.
                        NetworkCredential ProxyCredentials = new NetworkCredential(strFixedProxyUser, strFixedProxyPassword);
                        objWebProxy.Credentials = ProxyCredentials;
                    }
                }
            }
            catch
            {
                // Could not get proxy info - disable proxy use.
                strErrorMsg = strErrorMsg + "Failed to detect proxy settings.\r\n";
                bUsingProxy = false;
            }

            // The FTP size comes from the SIZE command, and the response's ContentLength carries
            // the reported value. In this branch a size of 0 is still returned with code 0.
            if (strFixedURL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    FtpWebRequest oFtpWebRequest = null;
                    try
                    {
                        // Note: initialization does not actually connect to the FTP server.
                        oFtpWebRequest = (FtpWebRequest)FtpWebRequest.Create(strFixedURL);
                        if (oFtpWebRequest == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to create FTP web request object - unknown error.";
                            return 4;
                        }

                        // The proxy is set only when one was detected; otherwise the request keeps
                        // its default proxy setting.
                        if (bUsingProxy)
                        {
                            oFtpWebRequest.Proxy = objWebProxy;
                        }
                    }
                    catch (UriFormatException FTPUriFormatException_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create FTP web request object - URI format exception: " + FTPUriFormatException_e.ToString();
                        return 4;
                    }
                    catch (Exception FTPWebRequestCreate_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create FTP web request object: " + FTPWebRequestCreate_e.ToString();
                        return 4;
                    }

                    FtpWebResponse oFtpWebResponse = null;
                    try
                    {
                        oFtpWebRequest.Method = "SIZE";
                        oFtpWebResponse = (FtpWebResponse)oFtpWebRequest.GetResponse();
                    }
                    catch (WebException FTPSizeWebException_e)
                    {
                        // ProtocolError means the server answered with an error reply, reported as
                        // 2. Other statuses, such as name resolution or connect failures, are
                        // reported as 1.
                        if (FTPSizeWebException_e.Status == WebExceptionStatus.ProtocolError)
                        {
                            strErrorMsg = strErrorMsg + "Failed to get file size - web exception (protocol error):\r\n" + Helper_GetWebExceptionDetails(FTPSizeWebException_e);
                            return 2;
                        }
                        else
                        {
                            strErrorMsg = strErrorMsg + "Failed to get file size - web exception:\r\n" + Helper_GetWebExceptionDetails(FTPSizeWebException_e);
                            return 1;
                        }
                    }
                    catch (Exception FTPFileSizeException_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to get file size: " + FTPFileSizeException_e.ToString();
                        return 4;
                    }

                    // ContentLength is read before the response is closed. A failure while closing
                    // is ignored because the size is already known.
                    long lSize = oFtpWebResponse.ContentLength;

                    try
                    {
                        oFtpWebResponse.Close();
                    }
                    catch
                    {
                    }

                    lFileSize = lSize;
                }
                catch (Exception FTPGetSizeException_e)
                {
                    strErrorMsg = strErrorMsg + "Failed to get file size: " + FTPGetSizeException_e.ToString();
                    return 4;
                }

                strErrorMsg = strErrorMsg + "File size: " + lFileSize + " bytes.";
                return 0;
            }
            else if (strFixedURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || strFixedURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                // iRetVal starts at the general-failure code, and every error path sets it before
                // jumping to WebFileSizeEnd. This guarantees the WebClient is disposed on each
                // exit from this branch.
                int iRetVal = 4; // ERROR_GENERAL_FAILURE
                WebClient oWebClient = new WebClient();

                try
                {
                    if (bUsingProxy)
                    {
                        oWebClient.Proxy = objWebProxy;
                    }
                    // OpenRead sends the request and returns the body stream. Closing that stream
                    // at once keeps only the response headers, which WebClient then exposes
                    // through ResponseHeaders.
                    oWebClient.OpenRead(strFixedURL).Close();
                }
                catch (WebException OpenWebException_e)
                {
                    if (OpenWebException_e.Status == WebExceptionStatus.ProtocolError)
                    {
                        strErrorMsg = strErrorMsg + "OpenRead() threw WebException (protocol error):\r\n" + Helper_GetWebExceptionDetails(OpenWebException_e);
                        iRetVal = 2; // ERROR_CANNOT_ACCESS_FILE
                        goto WebFileSizeEnd;
                    }
                    else
                    {
                        strErrorMsg = strErrorMsg + "OpenRead() threw WebException:\r\n" + Helper_GetWebExceptionDetails(OpenWebException_e);
                        iRetVal = 1; // ERROR_CONNECTION_FAILED
                        goto WebFileSizeEnd;
                    }
                }
                catch (Exception OpenWebClient_e)
                {
                    strErrorMsg = strErrorMsg + "OpenRead() failed: " + OpenWebClient_e.ToString();
                    iRetVal = 4; // ERROR_GENERAL_FAILURE
                    goto WebFileSizeEnd;
                }

                try
                {
                    // A missing header yields null, which Convert.ToInt64 turns into 0. So an
                    // absent Content-Length ends as code 3 rather than as a conversion error.
                    string strContentLength = oWebClient.ResponseHeaders["Content-Length"];
                    try
                    {
                        long lContentLength = Convert.ToInt64(strContentLength);
                        lFileSize = lContentLength;
                    }
                    catch (FormatException ConvertFormat_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header - format exception: " + ConvertFormat_e.ToString();
                        iRetVal = 4; // ERROR_GENERAL_FAILURE
                        goto WebFileSizeEnd;
                    }
                    catch (OverflowException ConvertOverflow_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header - overflow exception: " + ConvertOverflow_e.ToString();
                        iRetVal = 4; // ERROR_GENERAL_FAILURE
                        goto WebFileSizeEnd;
                    }
                    catch (Exception Convert_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header: " + Convert_e.ToString();
                        iRetVal = 4; // ERROR_GENERAL_FAILURE
                        goto WebFileSizeEnd;
                    }
                }
                catch (Exception ReadContentLengthHeader_e)
                {
                    strErrorMsg = strErrorMsg + "Failed to get file size - failed to read 'Content-Length' header: " + ReadContentLengthHeader_e.ToString();
                    iRetVal = 4; // ERROR_GENERAL_FAILURE
                    goto WebFileSizeEnd;
                }

                // Zero is treated as "no size" and returned as 3, with lFileSize left at 0.
                if (lFileSize == 0)
                {
                    strErrorMsg = strErrorMsg + "Server returned file size 0.";
                    iRetVal = 3; // ERROR_NO_ATTRIBUTE_VALUE
                }
                else
                {
                    strErrorMsg = strErrorMsg + "File size: " + lFileSize + " bytes.";
                    iRetVal = 0; // ERROR_SUCCESS
                }

                // iRetVal is set here

                WebFileSizeEnd:

                try
                {
                    // Disposal runs on all paths through this branch. GC.Collect followed by
                    // WaitForPendingFinalizers blocks until the finalizers queued by that
                    // collection have run, and only then does the method return.
                    oWebClient.Dispose();
                    oWebClient = null;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                }
                catch (Exception DisposeWeClient_e)
                {
                    strErrorMsg = strErrorMsg + "\r\nException occurred while disposing of WebClient object: " + DisposeWeClient_e.ToString();
                }

                return iRetVal;
            }
            else
            {
                strErrorMsg = strErrorMsg + "File URL must include supported protocol. Supported protocols: http, https, ftp.";
                return 4; // ERROR_GENERAL_FAILURE
            }
        }

        #endregion // Get web file size

        #region Download file

        /// <summary>
        /// Downloads one file from ftp, http or https to strTargetFile, using the system proxy and
        /// optional Basic credentials. lAuthType 1 means none; 2 means Basic, which requires both
        /// user and password. Return codes: 1 for an invalid argument, 2 for a URL parse failure, 3
        /// when the request or client cannot be created, 4 when configuring it fails. It returns 5
        /// for no response, writer creation or HTTP transfer failure; 6 when the reader fails; 8
        /// when copying to the file fails; 10 for any other exception; 0 for success.
        /// </summary>
        public int DownloadFile(string strURL, string strProxyUser, string strProxyPassword, string strTargetFile, long lTimeout, long lAuthType, string strAuthUser, string strAuthPassword, ref string strErrorMsg)
        {
            string strFixedURL = Helper_FixInstallShieldString(strURL);
            string strFixedProxyUser = Helper_FixInstallShieldString(strProxyUser);
            string strFixedProxyPassword = Helper_FixInstallShieldString(strProxyPassword);
            string strFixedTargetFile = Helper_FixInstallShieldString(strTargetFile);
            string strFixedAuthUser = Helper_FixInstallShieldString(strAuthUser);
            string strFixedAuthPassword = Helper_FixInstallShieldString(strAuthPassword);
            bool bUsingProxy = false;
            int iTimeout = 10;
            IWebProxy objWebProxy = null;
            System.Uri uriURL = null;
            WebAuthType eWebAuthType = WebAuthType.None;
            string strEncodedAuthCredentials = "";

            if (String.IsNullOrEmpty(strFixedURL))
            {
                strErrorMsg = "Source URL is not specified.";
                return 1;
            }

            if (!strFixedURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) &&
                !strFixedURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase) &&
                !strFixedURL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
            {
                strErrorMsg = "Source URL must include a supported protocol. Supported protocols: http, https, ftp.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedTargetFile))
            {
                strErrorMsg = "Target file is not specified.";
                return 1;
            }

            // Only 1 and 2 are accepted; 0 or any other value returns 1.
            if (lAuthType == 1)
            {
                eWebAuthType = WebAuthType.None;
            }
            else if (lAuthType == 2)
            {
                eWebAuthType = WebAuthType.Basic;

                if (String.IsNullOrEmpty(strFixedAuthUser) || String.IsNullOrEmpty(strFixedAuthPassword))
                {
                    strErrorMsg = "Username and password must be provided for basic authentication.";
                    return 1;
                }

                try
                {
                    // The credentials are joined as user:password, encoded as ISO-8859-1 bytes,
                    // then Base64. For user "a" and password "b" this gives "a:b", bytes 61 3A 62,
                    // and "YTpi". The HTTP branch sends this text in the Authorization header; the
                    // FTP branch uses the plain user and password instead.
                    strEncodedAuthCredentials = Convert.ToBase64String(Encoding.GetEncoding("ISO-8859-1").GetBytes(strFixedAuthUser + ":" + strFixedAuthPassword));
                }
                catch
                {
                    strErrorMsg = "Failed to encode username and password for basic authentication.";
                    return 1;
                }
            }
            else
            {
                strErrorMsg = "Invalid authentication type. Must be 1 or 2.";
                return 1;
            }

            // Note: lTimeout is in seconds (at least for HttpWebRequest).
            // Note: explicit cast is safe because range was checked.
            if (lTimeout < 10)
            {
                lTimeout = 10;
            }

            if (lTimeout > 3600)
            {
                lTimeout = 3600;
            }

            // The value is clamped to 10..3600 seconds, so a batch entry without a Timeout key,
            // which arrives as -1, becomes 10. The FTP branch multiplies it by 1000 for
            // milliseconds; the maximum, 3,600,000, fits in an int.
            iTimeout = (int)lTimeout;

            try
            {
                // This is just used to get the proxy info. Doesn't actually connect to this URL.
                uriURL = new System.Uri(strFixedURL);
                if (uriURL == null)
                {
                    strErrorMsg = "Invalid URL - unable to initialize URL object.";
                    return 2;
                }
            }
            catch (Exception InvalidURI_e)
            {
                strErrorMsg = "Invalid URL: " + InvalidURI_e.ToString();
                return 2;
            }

            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol | SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // The log is reset here, after validation, so it starts with the proxy detection
            // result.
            strErrorMsg = "";

            try
            {
                // Check if proxy settings exist for the target URL.
                bUsingProxy = false;

                uriURL = new System.Uri(strFixedURL);
                objWebProxy = WebRequest.GetSystemWebProxy();
                Uri ProxyUri = objWebProxy.GetProxy(uriURL);
                
                // Proxy info was set and the proxy is not the same as the web resource.
                if (ProxyUri != null && !String.IsNullOrEmpty(ProxyUri.Host))
                {
                    if (String.Compare(ProxyUri.Host, uriURL.Host, true) != 0)
                    {
                        bUsingProxy = true;
                    }
                }

                if (!bUsingProxy)
                {
                    strErrorMsg = strErrorMsg + "Proxy settings not detected.\r\n";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Proxy settings detected (proxy host: '" + ProxyUri.Host + "').\r\n";

                    // Proxy is used - check if we need to authenticate.
                    if (String.IsNullOrEmpty(strFixedProxyUser))
                    {
                        // Proxy user was not specified. Assume proxy server does not require
                        // authentication. If it does, we're going to fail...
                        strErrorMsg = strErrorMsg + "Proxy credentials not provided.\r\n";
                    }
                    else
                    {
                        // We're assuming a username is sufficient for proxy server authentication.
                        strErrorMsg = strErrorMsg + "Using provided credentials for proxy server...\r\n";

                        NetworkCredential ProxyCredentials = new NetworkCredential(strFixedProxyUser, strFixedProxyPassword);
                        objWebProxy.Credentials = ProxyCredentials;
                    }
                }
            }
            catch
            {
                // Could not get proxy info - disable proxy use.
                strErrorMsg = strErrorMsg + "Failed to detect proxy settings.\r\n";
                bUsingProxy = false;
            }


            // The FTP path creates the request, configures a binary RETR, gets the response, and
            // copies its stream into the target file. On every exit it releases the objects in
            // reverse order of creation.
            if (strFixedURL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
            {
                try
                {
                    FtpWebRequest oFtpWebRequest = null;
                    try
                    {
                        // Note: initialization does not actually connect to the FTP server.
                        oFtpWebRequest = (FtpWebRequest)FtpWebRequest.Create(strFixedURL);
                        if (oFtpWebRequest == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to create FTP web request object - unknown error.";
                            return 3;
                        }
                    }
                    catch (UriFormatException FTPUriFormatException_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create FTP web request object - URI format exception: " + FTPUriFormatException_e.ToString();
                        return 3;
                    }
                    catch (Exception FTPWebRequestCreate_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create FTP web request object: " + FTPWebRequestCreate_e.ToString();
                        return 3;
                    }

                    try
                    {
                        if (bUsingProxy)
                        {
                            oFtpWebRequest.Proxy = objWebProxy;
                        }

                        // RETR fetches the file. KeepAlive false closes the control connection
                        // after the transfer, and UseBinary keeps the data free of line-ending
                        // translation.
                        oFtpWebRequest.Method = "RETR";
                        oFtpWebRequest.KeepAlive = false;
                        oFtpWebRequest.UseBinary = true;
                        oFtpWebRequest.Timeout = iTimeout * 1000;

                        if (eWebAuthType == WebAuthType.Basic)
                        {
                            strErrorMsg = strErrorMsg + "Authentication: Basic\r\n";
                            // For FTP the Basic choice becomes a login NetworkCredential; without
                            // credentials, FtpWebRequest logs in anonymously.
                            oFtpWebRequest.Credentials = new NetworkCredential(strFixedAuthUser, strFixedAuthPassword);
                        }
                        else
                        {
                            strErrorMsg = strErrorMsg + "Authentication: None\r\n";
                        }
                    }
                    catch (Exception FTPCinfigureWebRequest_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to configure FTP web request object: " + FTPCinfigureWebRequest_e.ToString();
                        return 4;
                    }

                    FtpWebResponse oFtpWebResponse = null;
                    try
                    {
                        oFtpWebResponse = (FtpWebResponse)oFtpWebRequest.GetResponse();
                        if (oFtpWebResponse == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to get web response object.";
                            return 5;
                        }
                    }
                    catch (Exception FTPGetWebResponse_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to get web response object: " + FTPGetWebResponse_e.ToString();
                        return 5;
                    }

                    StreamReader oStreamReader = null;
                    try
                    {
                        // The reader only wraps and holds the response stream; the copy below uses
                        // its BaseStream, so no text decoding takes place.
                        oStreamReader = new StreamReader(oFtpWebResponse.GetResponseStream());
                        if (oStreamReader == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to create stream reader object - unknown error.";
                            try
                            {
                                oFtpWebResponse.Close();
                            }
                            catch
                            {
                            }
                            try
                            {
                                oFtpWebResponse.Dispose();
                            }
                            catch
                            {
                            }

                            // The codes identify the stage that failed: 6 for the reader, 5 for
                            // the writer and 8 for the copy.
                            return 6;
                        }
                    }
                    catch (Exception FTPCreateStreamReader_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create stream reader object: " + FTPCreateStreamReader_e.ToString();
                        try
                        {
                            oFtpWebResponse.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oFtpWebResponse.Dispose();
                        }
                        catch
                        {
                        }
                        return 6;
                    }

                    StreamWriter oStreamWriter = null;
                    try
                    {
                        // A StreamWriter on a path creates or overwrites the target file. It is
                        // used only for its BaseStream, so the file receives the raw downloaded
                        // bytes.
                        oStreamWriter = new StreamWriter(strFixedTargetFile);
                        if (oStreamWriter == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to initialize stream writer - unknown error.";
                            try
                            {
                                oStreamReader.Close();
                            }
                            catch
                            {
                            }
                            try
                            {
                                oStreamReader.Dispose();
                            }
                            catch
                            {
                            }
                            try
                            {
                                oFtpWebResponse.Close();
                            }
                            catch
                            {
                            }
                            try
                            {
                                oFtpWebResponse.Dispose();
                            }
                            catch
                            {
                            }

                            return 5;
                        }
                    }
                    catch (Exception FTPCreateStreamWriter_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to initialize stream writer: " + FTPCreateStreamWriter_e.ToString();
                        try
                        {
                            oStreamReader.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oStreamReader.Dispose();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oFtpWebResponse.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oFtpWebResponse.Dispose();
                        }
                        catch
                        {
                        }

                        return 5;
                    }

                    try
                    {
                        // CopyTo moves bytes between the underlying streams, bypassing the
                        // reader's and writer's character buffers. Nothing was read or written
                        // through those buffers, so they are empty and Flush adds no bytes.
                        oStreamReader.BaseStream.CopyTo(oStreamWriter.BaseStream);
                        oStreamWriter.Flush();
                    }
                    catch (Exception FTPStreamReadWrite_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to save web response to target file: " + FTPStreamReadWrite_e.ToString();
                        try
                        {
                            oStreamWriter.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oStreamWriter.Dispose();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oStreamReader.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oStreamReader.Dispose();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oFtpWebResponse.Close();
                        }
                        catch
                        {
                        }
                        try
                        {
                            oFtpWebResponse.Dispose();
                        }
                        catch
                        {
                        }

                        return 8;
                    }

                    // Normal cleanup runs in the order writer, reader, response. Each call has its
                    // own try, so a failure in one neither skips the others nor changes the
                    // success result.
                    try
                    {
                        oStreamWriter.Close();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oStreamWriter.Dispose();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oStreamReader.Close();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oStreamReader.Dispose();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oFtpWebResponse.Close();
                    }
                    catch
                    {
                    }
                    try
                    {
                        oFtpWebResponse.Dispose();
                    }
                    catch
                    {
                    }
                    strErrorMsg = strErrorMsg + "Successfully downloaded file.";
                }
                catch (Exception DownoadFTPFile_e)
                {
                    strErrorMsg = strErrorMsg + "Failed to download file: " + DownoadFTPFile_e.ToString();
                    return 10;
                }

                return 0;
            }
            else if (strFixedURL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || strFixedURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
            {
                // The HTTP(S) path has WebClient write the response body straight to the target
                // file. It uses the detected proxy and, when requested, a Basic Authorization
                // header sent up front.
                try
                {
                    WebClient oWebClient = null;
                    try
                    {
                        oWebClient = new WebClient();
                        if (oWebClient == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to create web client object - unknown error.";
                            return 3;
                        }
                    }
                    catch (Exception WebClientCreate_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to create web client object: " + WebClientCreate_e.ToString();
                        return 3;
                    }

                    try
                    {
                        if (bUsingProxy)
                        {
                            oWebClient.Proxy = objWebProxy;
                        }

                        if (eWebAuthType == WebAuthType.Basic)
                        {
                            strErrorMsg = strErrorMsg + "Authentication: Basic\r\n";
                            // The header goes out with the first request rather than in answer to
                            // a challenge, and it carries the Base64 text built during validation.
                            oWebClient.Headers.Add("Authorization", "Basic " + strEncodedAuthCredentials);
                        }
                        else
                        {
                            strErrorMsg = strErrorMsg + "Authentication: None\r\n";
                        }
                    }
                    catch (Exception WebClientConfigure_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to configure web client object: " + WebClientConfigure_e.ToString();
                        try
                        {
                            oWebClient.Dispose();
                        }
                        catch
                        {
                        }
                        return 4;
                    }

                    // This callback accepts valid certificates only. A server whose certificate was issued by a non-standard CA
                    // (e.g. the Engine in the internal LAN) fails with
                    //      System.Net.WebException
                    //      Exception: "The underlying connection was closed: Could not establish trust relationship for the SSL/TLS secure channel."
                    // until that CA is trusted on this machine.
                    RemoteCertificateValidationCallback oCertificateValidationCallback = (sender, certificate, chain, sslPolicyErrors) =>
                    {
                        // Returns true only when the certificate produced no policy errors, so
                        // name mismatches and untrusted chains both reject the connection.
                        return sslPolicyErrors == SslPolicyErrors.None;
                    };

                    bool bOverrodeCallback = false;
                    if (strFixedURL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
                    {
                        try
                        {
                            // The handler is added to a process-wide static property, so it is
                            // removed again on both the failure and the success path below.
                            // bOverrodeCallback makes sure removal is attempted only if the add
                            // succeeded.
                            ServicePointManager.ServerCertificateValidationCallback += oCertificateValidationCallback;
                            bOverrodeCallback = true;
                        }
                        catch (Exception HttpsOverrideCallback_e)
                        {
                            strErrorMsg = strErrorMsg + "Failed to override certificate validation callback: " + HttpsOverrideCallback_e.ToString();
                        }
                    }

                    // The start and end stamps bracket only the DownloadFile call, so the reported
                    // time excludes setup. TimeSpan's default text for two and a half seconds is
                    // "00:00:02.5000000".
                    DateTime dtStart = DateTime.UtcNow;
                    try
                    {
                        oWebClient.DownloadFile(uriURL, strFixedTargetFile);
                    }
                    catch (Exception DownloadFile_e)
                    {
                        strErrorMsg = strErrorMsg + "Failed to download file: " + DownloadFile_e.ToString();
                        try
                        {
                            oWebClient.Dispose();
                        }
                        catch
                        {
                        }
                        if (bOverrodeCallback)
                        {
                            try
                            {
                                ServicePointManager.ServerCertificateValidationCallback -= oCertificateValidationCallback;
                            }
                            catch
                            {
                            }
                        }
                        return 5;
                    }
                    DateTime dtEnd = DateTime.UtcNow;

                    try
                    {
                        oWebClient.Dispose();
                    }
                    catch
                    {
                    }

                    TimeSpan tsDownloadTime = dtEnd - dtStart;
                    if (bOverrodeCallback)
                    {
                        try
                        {
                            ServicePointManager.ServerCertificateValidationCallback -= oCertificateValidationCallback;
                        }
                        catch
                        {
                        }
                    }

                    strErrorMsg = strErrorMsg + "Successfully downloaded file. Download time: " + tsDownloadTime.ToString();
                }
                catch (Exception DownloadHTTPFile_e)
                {
                    strErrorMsg = strErrorMsg + "Failed to download file: " + DownloadHTTPFile_e.ToString();
                    return 10;
                }

                return 0;
            }
            else
            {
                strErrorMsg = "Source URL must include a supported protocol. Supported protocols: http, https, ftp.";
                return 1;
            }
        }
        #endregion // Download file

        #region Batch file download

        #region Batch file download private

        /// <summary>
        /// One parsed batch entry. Because it is a struct, an element read from the list is a copy,
        /// and a change must be written back, as BatchFileDownloadAsync does for strStatusFile.
        /// lTimeout holds -1 until a Timeout key sets it.
        /// </summary>
        private struct structFileDownloadInfo
        {
            public string strID; // Download ID for file
            public string strURL; // URL to download
            public string strTargetFile; // Path of file to save to
            public long lTimeout; // Timeout (connect, read)
            public string strStatusFile; // Path of download status file (updated while downloading)
        }

        /// <summary>
        /// Keys the batch parser recognises inside each section, compared ignoring case: ID,
        /// DownloadURL, TargetFile and Timeout.
        /// </summary>
        private const string FILE_DOWNLOAD_INFO_ID = "ID";
        private const string FILE_DOWNLOAD_INFO_URL = "DownloadURL";
        private const string FILE_DOWNLOAD_INFO_TARGET_FILE = "TargetFile";
        private const string FILE_DOWNLOAD_INFO_TIMEOUT = "Timeout";
        private const string FILE_DOWNLOAD_INFO_CANCEL_FILE = "CancelNotifyFile";

        private const string FILE_DOWNLOAD_INFO_PROGRESS_WINDOW = "ProgressWindow";
        private const string FILE_DOWNLOAD_INFO_BEGIN_MSG = "DownloadBeginMsg";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG = "DownloadProgressMsg";
        private const string FILE_DOWNLOAD_INFO_END_MSG = "DownloadEndMsg";
        private const string FILE_DOWNLOAD_INFO_POST_MSG = "PostDownloadMsg";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_ID = "ProgressMsgID";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_PERCENT = "MsgTokenPercent";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_DETAIL = "MsgTokenDetails";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT = "MsgTokenResult";
        private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT_CAPTION = "MsgTokenResultCaption";
        private const string FILE_DOWNLOAD_INFO_TEXT_CANCELLED = "DownloadTextCancelled";
        private const string FILE_DOWNLOAD_INFO_TEXT_SUCCESS = "DownloadTextSuccess";
        private const string FILE_DOWNLOAD_INFO_TEXT_FAILED = "DownloadTextFailed";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG1 = "DownloadTextProgress1";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG2 = "DownloadTextProgress2";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLING = "DownloadTextCancelling";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_STARTING = "DownloadTextStarting";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLED = "DownloadTextCancelled";
        private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_GETSIZE = "DownloadTextGetSize";
        /// <summary>
        /// Status values written after "ID=" in the status file. Queued is written at creation and
        /// InProgress before each download; then Downloaded, Cancelled or Failed is written from
        /// the DownloadFile result.
        /// </summary>
        private const string FILE_DOWNLOAD_STATUS_QUEUED = "Queued";
        private const string FILE_DOWNLOAD_STATUS_IN_PROGRESS = "InProgress";
        private const string FILE_DOWNLOAD_STATUS_CANCELLED = "Cancelled";
        private const string FILE_DOWNLOAD_STATUS_SUCCESS = "Downloaded";
        private const string FILE_DOWNLOAD_STATUS_FAILED = "Failed";

        #endregion // Batch file download private

        /// <summary>
        /// Starts a batch download and returns once the background thread is launched, not when the
        /// downloads finish. It stores the proxy credentials in the static fields, parses the info
        /// into entries, creates the status file with each ID marked Queued, stamps each entry with
        /// the status file path, and passes the list to the thread. Return codes: 1 for missing
        /// info or status file, 2 for nothing parseable, 3 when the status file is not created, 4
        /// when updating the entries fails, 5 when the thread does not start, 0 for started.
        /// </summary>
        public int BatchFileDownloadAsync(string strDownloadInfo, string strStatusFile, string strProxyUser, string strProxyPassword, ref string strErrorMsg)
        {
            int intIndex;
            string strFixedDownloadInfo = Helper_FixInstallShieldString(strDownloadInfo);
            string strFixedStatusFile = Helper_FixInstallShieldString(strStatusFile);
            m_strProxyUser = Helper_FixInstallShieldString(strProxyUser);
            m_strProxyPassword = Helper_FixInstallShieldString(strProxyPassword);

            if (String.IsNullOrEmpty(strFixedDownloadInfo))
            {
                strErrorMsg = "Configuration info is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedStatusFile))
            {
                strErrorMsg = "Status file is not specified.";
                return 1;
            }

            strErrorMsg = "";
            string strInfoParseError = "";
            List<structFileDownloadInfo> listDownloads = null;

            // Parse download info to get a download list - and download thread can get lazy later. :)
            listDownloads = ParseBatchFileDownloadInfo(strFixedDownloadInfo, ref strInfoParseError);
            if (listDownloads == null)
            {
                strErrorMsg = "Could not parse download info: " + strInfoParseError;
                return 2;
            }

            if (listDownloads.Count == 0)
            {
                strErrorMsg = "Nothing to download. " + strInfoParseError;
                return 2;
            }

            // On success the parser's summary, such as "Found 3 section(s). Accepted 2
            // section(s).", stays at the front of the message, ahead of the final started notice.
            if (!String.IsNullOrEmpty(strInfoParseError))
            {
                strErrorMsg = strErrorMsg + strInfoParseError + "\r\n";
            }

            // Create batch download status file.
            if (!CreateBatchDownloadStatusFile(strFixedStatusFile, listDownloads, ref strInfoParseError))
            {
                strErrorMsg = "Could not create status file: " + strInfoParseError;
                return 3;
            }

            // Set the download status file
            try
            {
                // List elements are struct copies, so each one is read, changed and stored back.
                // Assigning listDownloads[intIndex].strStatusFile directly would not compile.
                for (intIndex = 0; intIndex < listDownloads.Count; intIndex++)
                {
                    structFileDownloadInfo sData = listDownloads[intIndex];
                    sData.strStatusFile = strFixedStatusFile;
                    listDownloads[intIndex] = sData;
                }
            }
            catch (Exception SetStatusFile_e)
            {
                strErrorMsg = strErrorMsg + "Failed to set download status file in download info list: " + SetStatusFile_e.ToString();
                return 4;
            }

            // Start download thread
            try
            {
                // A new Thread is a foreground thread by default, so the host process keeps
                // running until the loop in BatchFileDownloadThread ends.
                System.Threading.Thread oThread = new System.Threading.Thread(BatchFileDownloadThread);
                oThread.Start(listDownloads);
            }
            catch (Exception StartBatchDownload_e)
            {
                strErrorMsg = strErrorMsg + "Failed to start batch download: " + StartBatchDownload_e.ToString();
                return 5;
            }

            strErrorMsg = strErrorMsg + "Batch download has started.";
            return 0;
        }

        /// <summary>
        /// The thread procedure works through the entries in order. For each one it marks the ID
        /// InProgress, downloads it synchronously through DownloadFile, then records the outcome.
        /// Each download uses no site authentication and the stored proxy credentials. A download
        /// result of 0 becomes Downloaded, 1 becomes Cancelled, and every other code becomes
        /// Failed. Errors from status updates go into a local string, so a failed update does not
        /// stop the remaining downloads.
        /// </summary>
        private static void BatchFileDownloadThread(object oInput)
        {
            if (oInput == null)
            {
                return;
            }

            // The parameter arrives as an object from Thread.Start; anything other than the
            // expected list ends the thread without doing any work.
            if (!(oInput is List<structFileDownloadInfo>))
            {
                return;
            }

            List<structFileDownloadInfo> listDownloads = (List<structFileDownloadInfo>)oInput;
            string strUpdateStatusFileDownloadError = "";
            foreach (structFileDownloadInfo oDownloadInfo in listDownloads)
            {
                strUpdateStatusFileDownloadError = "";
                UpdateBatchDownloadStatusFile(oDownloadInfo.strStatusFile, oDownloadInfo.strID, FILE_DOWNLOAD_STATUS_IN_PROGRESS, ref strUpdateStatusFileDownloadError);

                // DownloadFile is an instance method, so the static thread creates an instance for
                // each entry.
                WebUtils oDownload = new WebUtils();
                string strDownloadFileDownloadError = "";
                // The parsed timeout is passed through unchanged; DownloadFile clamps it to
                // 10..3600 seconds.
                int iRetVal = oDownload.DownloadFile(oDownloadInfo.strURL, m_strProxyUser, m_strProxyPassword, oDownloadInfo.strTargetFile, oDownloadInfo.lTimeout, 1, "", "", ref strDownloadFileDownloadError);

                string strNewStatus = "";
                if (iRetVal == 0)
                {
                    strNewStatus = FILE_DOWNLOAD_STATUS_SUCCESS;
                }
                else if (iRetVal == 1)
                {
                    strNewStatus = FILE_DOWNLOAD_STATUS_CANCELLED;
                }
                else
                {
                    strNewStatus = FILE_DOWNLOAD_STATUS_FAILED;
                }

                strUpdateStatusFileDownloadError = "";
                UpdateBatchDownloadStatusFile(oDownloadInfo.strStatusFile, oDownloadInfo.strID, strNewStatus, ref strUpdateStatusFileDownloadError);
            }
        }

        /// <summary>
        /// Parse batch file download info and return list of structFileDownloadInfo info entries.
        /// </summary>
        /// <param name="strBatchFileDownloadInfo"></param>
        /// <returns>null on error</returns>
        private List<structFileDownloadInfo> ParseBatchFileDownloadInfo(string strBatchFileDownloadInfo, ref string strError)
        {
            // Parses sectioned text into entries. Lines are split on CR and LF, with empty lines
            // dropped. A line starting with "[" other than "[General]" begins a new section and
            // adds the pending entry if it has an ID, DownloadURL and TargetFile; key=value lines
            // fill the current entry. For "[File1]", "ID=a", "DownloadURL=...",
            // "TargetFile=C:\a.zip", "[File2]", "ID=b" and so on, the "[File2]" line adds entry a,
            // and the end of input adds b. It returns null only for empty input or an exception.
            int iCurrentCharPos, iCountOfSections;
            string strCurrentLineKey = "";
            string strCurrentLineValue = "";
            structFileDownloadInfo structNewEntry;
            List<structFileDownloadInfo> listReturnFiles = new List<structFileDownloadInfo>();

            if (String.IsNullOrEmpty(strBatchFileDownloadInfo))
            {
                strError = "Download info is missing.";
                return null;
            }

            try
            {
                char[] delimiters = new char[] { '\r', '\n' };
                // RemoveEmptyEntries means CRLF, LF and CR line endings all work and blank lines
                // are ignored.
                string[] currentLineInfo = strBatchFileDownloadInfo.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);

                iCountOfSections = 0;
                structNewEntry.strID = "";
                structNewEntry.strURL = "";
                structNewEntry.strTargetFile = "";
                structNewEntry.lTimeout = -1;
                structNewEntry.strStatusFile = "";

                foreach (string strLine in currentLineInfo)
                {
                    strCurrentLineKey = "";
                    strCurrentLineValue = "";

                    // Separate section from data, skip general section
                    if (!strLine.StartsWith("[General]"))
                    {
                        // Check if we are at the beginning of next section. If so, reset new entry.
                        if (strLine.StartsWith("["))
                        {
                            // Counts every section header except [General], whether or not its
                            // entry is later accepted, so the summary can show both numbers.
                            iCountOfSections++;

                            if (structNewEntry.strID.Length == 0 || structNewEntry.strURL.Length == 0 || structNewEntry.strTargetFile.Length == 0)
                            {
                                continue;
                            }

                            listReturnFiles.Add(structNewEntry);
                            structNewEntry.strID = "";
                            structNewEntry.strURL = "";
                            structNewEntry.strTargetFile = "";
                            structNewEntry.lTimeout = -1;
                            structNewEntry.strStatusFile = "";
                        }
                        else
                        {
                            // Note: if there's no "=" key is line, value is empty.
                            // Note: if there's "=" in first position - line is ignored.
                            iCurrentCharPos = strLine.IndexOf("=");
                            if (iCurrentCharPos < 0)
                            {
                                strCurrentLineKey = strLine;
                                strCurrentLineValue = "";
                            }
                            else if (iCurrentCharPos > 0)
                            {
                                // Only the first "=" splits the line, so "TargetFile=C:\a=b.zip"
                                // keeps the value "C:\a=b.zip". Keys and values are not trimmed,
                                // so "ID = a" has the key "ID " and matches nothing.
                                strCurrentLineKey = strLine.Substring(0, iCurrentCharPos);
                                if (strLine.Length > iCurrentCharPos + 1)
                                {
                                    strCurrentLineValue = strLine.Substring(iCurrentCharPos + 1);
                                }
                            }
                        }
                    }

                    // Matches ignore case, so "downloadurl" sets strURL. A repeated key within one
                    // section overwrites the earlier value, and unknown keys are ignored. Header
                    // lines leave the key empty, which matches none of these.
                    if (String.Compare(strCurrentLineKey, FILE_DOWNLOAD_INFO_ID, true) == 0)
                    {
                        structNewEntry.strID = strCurrentLineValue;
                    }

                    if (String.Compare(strCurrentLineKey, FILE_DOWNLOAD_INFO_URL, true) == 0)
                    {
                        structNewEntry.strURL = strCurrentLineValue;
                    }

                    if (String.Compare(strCurrentLineKey, FILE_DOWNLOAD_INFO_TARGET_FILE, true) == 0)
                    {
                        structNewEntry.strTargetFile = strCurrentLineValue;
                    }

                    if (String.Compare(strCurrentLineKey, FILE_DOWNLOAD_INFO_TIMEOUT, true) == 0)
                    {
                        // Timeout text goes through the lenient converter, so a non-numeric value
                        // becomes 0, which DownloadFile later raises to 10 seconds.
                        structNewEntry.lTimeout = Helper_StringToInt32(strCurrentLineValue);
                    }
                }

                // Add last entry
                if (structNewEntry.strID.Length != 0 && structNewEntry.strURL.Length != 0 && structNewEntry.strTargetFile.Length != 0)
                {
                    listReturnFiles.Add(structNewEntry);
                }
            } // try
            catch (Exception ParseFileDownloadInfo_e)
            {
                strError = "Exception occurred while reading file download info:\r\n" + ParseFileDownloadInfo_e.ToString() + "\r\n";
                return null;
            }

            // For two headers where only the first section is complete, this gives "Found 2
            // section(s). Accepted 1 section(s).".
            strError = "Found " + iCountOfSections + " section(s). Accepted " + listReturnFiles.Count + " section(s).";
            return listReturnFiles;
        }

        /// <summary>
        /// Create the batch download status file with every download marked as queued.
        /// </summary>
        /// <param name="strFile"></param>
        /// <param name="listFilesInfo"></param>
        /// <param name="svRetErrMsg"></param>
        /// <returns>false on error</returns>
        private static bool CreateBatchDownloadStatusFile(string strFile, List<structFileDownloadInfo> listFilesInfo, ref string svRetErrMsg)
        {
            // Any previous status file is deleted first, so stale IDs cannot remain. The new file
            // holds one "ID=Queued" line per entry: IDs a and b give "a=Queued\r\nb=Queued\r\n".
            // If writing fails, the partly written file is closed and deleted, and false is
            // returned.
            TextWriter tOutFileWriter = null;

            if (String.IsNullOrEmpty(strFile))
            {
                svRetErrMsg = "Status file is not specified.";
                return false;
            }

            if (listFilesInfo == null)
            {
                svRetErrMsg = "Download info is null.";
                return false;
            }

            if (listFilesInfo.Count == 0)
            {
                svRetErrMsg = "Download info is missing.";
                return false;
            }

            string strDeleteFileError = "";
            // Delete existing info file.
            if (File.Exists(strFile))
            {
                if (!Helper_DeleteFile(strFile, ref strDeleteFileError))
                {
                    svRetErrMsg = "Could not delete existing file: " + strDeleteFileError;
                    return false;
                }
            }

            string strInfoFileContents = "";
            StringBuilder sbBuilder = new StringBuilder();
            foreach (structFileDownloadInfo fdFileInfo in listFilesInfo)
            {
                if (!String.IsNullOrEmpty(fdFileInfo.strID))
                {
                    // Entries without an ID get no line, so UpdateBatchDownloadStatusFile would
                    // report such an ID as not found.
                    sbBuilder.AppendFormat("{0}={1}\r\n", fdFileInfo.strID, FILE_DOWNLOAD_STATUS_QUEUED);
                }
            }
            strInfoFileContents = sbBuilder.ToString();

            // Create info file and write contents
            try
            {
                // A StreamWriter on a path writes UTF-8 without a byte-order mark. So the first
                // line starts directly with its ID, and the prefix match in
                // UpdateBatchDownloadStatusFile works on that line too.
                tOutFileWriter = new StreamWriter(strFile);
            }
            catch (Exception CreateStatusFile_e)
            {
                svRetErrMsg = "Could not create status file: " + CreateStatusFile_e.ToString();
                return false;
            }

            try
            {
                tOutFileWriter.Write(strInfoFileContents);
            }
            catch (Exception WriteInfoFile_e)
            {
                svRetErrMsg = "Could not write to status file: " + WriteInfoFile_e.ToString();
                tOutFileWriter.Close();

                Helper_DeleteFile(strFile, ref strDeleteFileError);
                return false;
            }

            tOutFileWriter.Close();

            svRetErrMsg = "Status file successfully created.";
            return true;
        }

        /// <summary>
        /// Rewrites one entry's line in the status file. It reads the whole file under the read
        /// retry loop and replaces each line starting with "&lt;ID&gt;=" by
        /// "&lt;ID&gt;=&lt;status&gt;". It then truncates the file and rewrites it. For contents
        /// "a=Queued\r\nb=Queued\r\n", ID b and status InProgress, the result is
        /// "a=Queued\r\nb=InProgress\r\n". The "=" in the prefix keeps ID "a" from matching a line
        /// for "ab". It returns false, without writing, when the ID is not present.
        /// </summary>
        private static bool UpdateBatchDownloadStatusFile(string strFile, string strDownloadID, string strStatus, ref string strErrorMsg)
        {
            if (String.IsNullOrEmpty(strFile))
            {
                strErrorMsg = "Status file is not specified.";
                return false;
            }

            if (!File.Exists(strFile))
            {
                strErrorMsg = "Status file '" + strFile + "' was not found.";
                return false;
            }

            if (String.IsNullOrEmpty(strDownloadID))
            {
                strErrorMsg = "Download ID is not specified.";
                return false;
            }

            // An empty status is written as Unknown, so a line never ends up as a bare "ID=".
            if (String.IsNullOrEmpty(strStatus))
            {
                strStatus = "Unknown";
            }

            string strStatusFileInitialContents = "";
            if (Helper_ReadBatchDownloadStatusFile(strFile, ref strStatusFileInitialContents, ref strErrorMsg) != 0)
            {
                return false;
            }

            // Blank lines are dropped and each kept line is rewritten with CRLF, so the file's
            // line endings are normalised on every update.
            string[] currentLineInfo = strStatusFileInitialContents.Split(new char[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            string strFinalizedStatusFileContents = "";
            string strFinalizedStatusFileCurrentLine = "";
            bool bFoundDownloadID = false;
            foreach (string strLine in currentLineInfo)
            {
                if (strLine.StartsWith(strDownloadID + "="))
                {
                    strFinalizedStatusFileCurrentLine = strDownloadID + "=" + strStatus;
                    bFoundDownloadID = true;
                }
                else
                {
                    strFinalizedStatusFileCurrentLine = strLine;
                }

                strFinalizedStatusFileContents = strFinalizedStatusFileContents + strFinalizedStatusFileCurrentLine + "\r\n";
            }

            if (!bFoundDownloadID)
            {
                strErrorMsg = "Download ID '" + strDownloadID + "' was not found.";
                return false;
            }

            // The retry budget is 5000 ms in 100 ms steps, which is 50 attempts. Opening with
            // FileShare.None fails while another reader or writer has the file open, and each
            // failure sleeps and tries again. Only the last error is kept for the timeout message.
            int iTimeoutCounter = 5000; // 5 seconds
            int iSleepTime = 100;
            TextWriter twOutStatusFileWriter = null;
            while (iTimeoutCounter > 0)
            {
                try
                {
                    // Truncate empties the existing file as it is opened and requires the file to
                    // exist; the new content is then written in one call.
                    twOutStatusFileWriter = new StreamWriter(new FileStream(strFile, FileMode.Truncate, FileAccess.Write, FileShare.None));
                }
                catch (Exception CreateStatus_e)
                {
                    strErrorMsg = CreateStatus_e.ToString();
                    goto WaitForStatusFile;
                }

                // No exception - we're done
                break;

                WaitForStatusFile:

                System.Threading.Thread.Sleep(iSleepTime);
                iTimeoutCounter = iTimeoutCounter - iSleepTime;
            }

            // After a successful open the loop breaks with the counter still above zero, so only
            // exhausted retries reach this branch.
            if (iTimeoutCounter <= 0)
            {
                strErrorMsg = "Write error - waiting for status file to get unlocked timed out. Last error: " + strErrorMsg;
                return false;
            }

            try
            {
                twOutStatusFileWriter.Write(strFinalizedStatusFileContents);
            }
            catch (Exception WriteStatus_e)
            {
                strErrorMsg = "Could not update the status file: " + WriteStatus_e.ToString();
                return false;
            }
            finally
            {
                // The writer is closed whether or not the write succeeded, releasing the exclusive
                // share for the next reader.
                twOutStatusFileWriter.Close();
            }

            return true;
        }

        /// <summary>
        /// Reads the whole status file, using the same exclusive-open retry as the writer: up to 50
        /// attempts, 100 ms apart. Return codes: 1 for no file name, 2 for a missing file, 3 when
        /// the file is still locked after the retries, 4 for a read failure. On 0 the text is in
        /// strContents.
        /// </summary>
        private static int Helper_ReadBatchDownloadStatusFile(string strFile, ref string strContents, ref string strErrorMsg)
        {
            if (String.IsNullOrEmpty(strFile))
            {
                strErrorMsg = "Status file is not specified.";
                return 1;
            }

            if (!File.Exists(strFile))
            {
                strErrorMsg = "Status file '" + strFile + "' was not found.";
                return 2;
            }

            int iTimeoutCounter = 5000; // 5 seconds
            int iSleepTime = 100;
            TextReader trInputStatusReader = null;
            while (iTimeoutCounter > 0)
            {
                try
                {
                    trInputStatusReader = new StreamReader(new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.None));
                    // Peek forces a first read from the file inside the retry loop, so a failure
                    // at that point is retried as well.
                    trInputStatusReader.Peek(); // initialize
                }
                catch (Exception CreateStatusReader_e)
                {
                    strErrorMsg = CreateStatusReader_e.ToString();
                    goto WaitForStatusFile;
                }

                // No exception - we're done
                break;

                WaitForStatusFile:

                System.Threading.Thread.Sleep(iSleepTime);
                iTimeoutCounter = iTimeoutCounter - iSleepTime;
            }

            if (iTimeoutCounter <= 0)
            {
                strErrorMsg = "Read error - waiting for status file to get unlocked timed out. Last error: " + strErrorMsg;
                return 3;
            }

            const int ERROR_SUCCESS = 0;
            const int ERROR_READ_FAILURE = 4;
            int iRetVal = ERROR_SUCCESS;
            try
            {
                strContents = trInputStatusReader.ReadToEnd();
            }
            catch (Exception ReadStatus_e)
            {
                strErrorMsg = "Could not read the status file: " + ReadStatus_e.ToString();
                iRetVal = ERROR_READ_FAILURE;
            }
            finally
            {
                // Closing in finally releases the exclusive share, so
                // UpdateBatchDownloadStatusFile can reopen the file for writing straight after.
                trInputStatusReader.Close();
            }

            return iRetVal;
        }

        public int ReadBatchDownloadStatusFile(string strFile, ref string strContents, ref string strErrorMsg)
        {
            // Entry point for polling the status file. The path is NUL-truncated first, and the
            // return codes and text are those of Helper_ReadBatchDownloadStatusFile.
            return Helper_ReadBatchDownloadStatusFile(Helper_FixInstallShieldString(strFile), ref strContents, ref strErrorMsg);
        }

        #endregion // Batch file download
    }
}
