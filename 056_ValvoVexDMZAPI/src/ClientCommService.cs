using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Net;
using System.IO;
using System.Security.Cryptography.X509Certificates;

namespace ValvoVex.DMZ.API
{
	/// <summary>
	/// This class handles the network communcations with the ValvoVex DMZ API server.
	/// The <see cref="DoTransactionRequest"/> method sends POST requests to the MACHINE aspx page on the 
	/// server, and the <see cref="DoFileUploadFromStream"/> and <see cref="DoFileDownloadToHandle"/> and 
	/// <see cref="DoFileDownloadToStream"/> methods communicate with the ISAPI DLL on the server.
	/// </summary>
	internal class ClientCommService : IClientCommService
	{
		private const string CLASSNAME = "ClientCommService";
		private const int CHUNKSIZE = 49152;

		private int m_port = 443;
		private string m_scriptpath = "/";
		private bool m_secure = true;

		// Access properties
		private string m_agentname;
		public string AgentName
		{
			get { return m_agentname; }
			set { m_agentname = value; }
		}

		private string m_agentversion;
		public string AgentVersion
		{
			get { return m_agentversion; }
			set { m_agentversion = value; }
		}

		private string m_host;
		public string Host
		{
			get { return m_host;  }
			set
			{
				m_host = value;
				if(m_host == "")
					throw new ArgumentException("Invalid host");
			}
		}

		public int Port
		{
			get { return m_port; }
			set
			{
				m_port = value;
				if(m_port <= 0  || m_port > 65536)
					throw new ArgumentException("Invalid port");
			}
		}

		public string ScriptPath
		{
			get { return m_scriptpath; }
			set
			{
				m_scriptpath = value;
				if(!m_scriptpath.StartsWith("/"))
					m_scriptpath = "/" + m_scriptpath;
				if(!m_scriptpath.EndsWith("/"))
					m_scriptpath += "/";
			}
		}

		public bool Secure
		{
			get { return m_secure;  }
			set
			{
				m_secure = value;
				if(m_secure && m_port.Equals(80))
					m_port = 443;
				else if(!m_secure && m_port.Equals(443))
					m_port = 80;
			}
		}

		private bool m_ignorecertprobs;
		public bool IgnoreCertProbs // any kind of cert problem (not just revocation)
		{
			get { return m_ignorecertprobs; }
			set
			{
				m_ignorecertprobs = value;

				// See http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpref/html/frlrfsystemnetservicepointmanagerclassservercertificatevalidationcallbacktopic.asp
				// Also see http://msdn2.microsoft.com/en-US/library/system.net.servicepointmanager.servercertificatevalidationcallback.aspx
				ServicePointManager.ServerCertificateValidationCallback = 
					m_ignorecertprobs ? 
					new System.Net.Security.RemoteCertificateValidationCallback(delegate { return true; }) : 
					null;
			}
		}

		private string m_username;
		public string Username
		{
			get { return m_username; }
			set
			{
				m_username = value;
			}
		}

		private string m_password;
		public string Password
		{
			get { return m_password; }
			set
			{
				m_password = value;
			}
		}

		/// <summary>
		/// Specifies the proxy server to use. A blank value
		/// means no proxy.
		/// </summary>
		private string m_proxyhost;
		public string ProxyHost
		{
			get { return m_proxyhost; }
			set { m_proxyhost = value; }
		}

		/// <summary>
		/// Specifies the port number to use for the proxy server.
		/// </summary>
		private int m_proxyport;
		public int ProxyPort
		{
			get { return m_proxyport; }
			set
			{
				m_proxyport = value;
				if(m_proxyport <= 0  || m_proxyport > 65536)
					throw new ArgumentException("Invalid proxy port");
			}
		}

		/// <summary>
		/// Specifies the proxy authentication username to use for the proxy
		/// server. A blank value means anonymous authentication is used for the proxy server.
		/// </summary>
		private string m_proxyusername;
		public string ProxyUsername
		{
			get { return m_proxyusername; }
			set { m_proxyusername = value; }
		}

		/// <summary>
		/// Specifies the proxy authentication password to use for the proxy
		/// server. A blank value means anonymous authentication is used for the proxy server.
		/// </summary>
		private string m_proxypassword;
		public string ProxyPassword
		{
			get { return m_proxypassword; }
			set { m_proxypassword = value; }
		}

		private ResponseContainer m_response;
		public ResponseContainer Response
		{
			get { return m_response; }
		}

		private string m_sessionid;
		public string SessionID
		{
			get { return m_sessionid; }
		}

		public event System.EventHandler<BytesTransferredEventArgs> FileUploadBytesTransferredEvent;
		public event System.EventHandler<BytesTransferredEventArgs> FileDownloadBytesTransferredEvent;

		// Send a transaction to the API server, and block until we get a proper XML response back.
		public bool DoTransactionRequest(string Transaction, RequestParams Parameters)
		{
			// Build up what we're going to send first
			string RequestString = formatRequest(Transaction, Parameters);

			try
			{
				Utils.DebugWrite(CLASSNAME + ".DoTransactionRequest", "Sending '{0}' transaction", Transaction);
				HttpWebRequest theRequestObject = getRequestObject(getMachineURL());
				theRequestObject.Method = "POST";
				byte[] RequestData;

				RequestData = outputencoding.GetBytes(RequestString);
				theRequestObject.ContentType = "text/xml; charset=" + outputencoding.WebName;
				theRequestObject.ContentLength = RequestData.Length;
				
				HttpWebResponse response = sendRequest(theRequestObject, RequestData);

				Encoding enc = Encoding.GetEncoding(response.CharacterSet);
				Decoder dec = enc.GetDecoder();
				Stream stream = response.GetResponseStream();
				byte[] buffer = new byte[4096];
				char[] chars = new char[enc.GetMaxCharCount(buffer.Length)];
				StringBuilder data = new StringBuilder();

				int read = 0;
				do
				{
					read = stream.Read(buffer, 0, buffer.Length);
					Utils.DebugWrite(CLASSNAME + ".DoTransactionRequest", "Read " + read + " bytes from response");
					int charcount = dec.GetChars(buffer, 0, read, chars, 0);
					data.Append(chars, 0, charcount);
				} while (read > 0);

				response.Close();

				m_response.ResponseString = data.ToString();

				try
				{
					m_response.ResponseDocument = new XmlDocument();
					m_response.ResponseDocument.XmlResolver = null;
					m_response.ResponseDocument.LoadXml(m_response.ResponseString);

					m_response.Payload = Utils.XML.getChildNode(m_response.ResponseDocument.DocumentElement, "Payload");
					m_response.ErrorCode = Int32.Parse(Utils.XML.getChildNodeValue(m_response.ResponseDocument.DocumentElement, "ErrorCode"));
					m_response.ErrorDescription = Utils.XML.getChildNodeValue(m_response.ResponseDocument.DocumentElement, "ErrorDescription");
				}
				catch(XmlException e)
				{
					m_response.ErrorCode = CALDEZOErrors.INTERNAL;
					m_response.ErrorDescription = "Error parsing XML response: " + e.Message;
					throw new ApplicationException("Error parsing XML response document.", e);
				}

				return m_response.ErrorCode.Equals(0);
			}
			catch(Exception e)
			{
				// Unexpected error, we'll return an error code of 100 for anything unhandled.
				m_response = new ResponseContainer();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "Error sending transaction request: " + e.Message;
			}

			return false;
		}

		// Send file download request to ISAPI, and stream result to the named file.
		public bool DoFileDownloadToHandle(string FileID, FileInfo FileHandle)
		{
			BytesTransferredEventArgs fbt_ep = new BytesTransferredEventArgs();

			// First step: Prepare a download request for the ISAPI
			if(!m_ISAPICheckedCapabilities) getISAPICapabilities();
			long resumeoffset = 0;
			if(FileHandle.Exists && FileHandle.Length > 0)
				resumeoffset = FileHandle.Length;
			Uri isapiurl = getISAPIURL("download");
			HttpWebRequest theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			addDownloadHeaders(theRequestObject.Headers, FileID, resumeoffset);
			HttpWebResponse response = sendRequest(theRequestObject);

			// Third step: Create a LumpedInputStream from the ISAPI response...
			LumpedInputStream lumpedstream = new LumpedInputStream(response.GetResponseStream(), response.Headers);

			// Fourth step: Read the actual file data
			byte[] buffer = null;
			int read = 0;

			// Fifth step: First, read to dummy to hash the already-seen bytes (if any)
			if(resumeoffset > 0)
			{
				FileStream infile = FileHandle.OpenRead();
				long hashed = 0;
				buffer = new byte[CHUNKSIZE];
				do 
				{
					if((resumeoffset - hashed) < CHUNKSIZE)
						buffer = new byte[resumeoffset - hashed];
					read = infile.Read(buffer, 0, buffer.Length);
					if(read > 0)
					{
						lumpedstream.Read_HashOnly(buffer, 0, read);
						hashed += read;
						fbt_ep.BytesTransferred += read;
						OnFileDownloadBytesTransferred(fbt_ep);
					}
				} while(resumeoffset > hashed && !(fbt_ep.Cancel));
				infile.Close();		// closed, writing will happen next
			}

			// See if we need to bail (this is synchronous, so resets by caller
			// shouldn't happen, but we'll do this check anyway for possible future
			// compatibility).
			if(fbt_ep.Cancel)
			{
				Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToHandle", "Received cancel flag from caller; transfer aborted");
				response.Close();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "File download was cancelled";
				return false;
			}

			// Sixth step: Now resume downloading
			buffer = new byte[CHUNKSIZE];
			FileStream outfile = FileHandle.Open(FileMode.Append, FileAccess.Write);
			do
			{
				read = lumpedstream.Read(buffer);
				if(read > 0)
				{
					outfile.Write(buffer, 0, read);
					fbt_ep.BytesTransferred += read;
					OnFileDownloadBytesTransferred(fbt_ep);
				}
			} while(read > 0 && !(fbt_ep.Cancel));
			outfile.Close();

			// See if we need to bail (this is synchronous, so resets by caller
			// shouldn't happen, but we'll do this check anyway for future compatibility).
			if(fbt_ep.Cancel)
			{
				Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToHandle", "Received cancel flag from caller; transfer aborted");
				response.Close();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "File download was cancelled";
				return false;
			}

			try
			{
				lumpedstream.Finish();
				response.Close();
				m_response.ErrorCode = CALDEZOErrors.NONE;
				m_response.ErrorDescription = string.Empty;
			}
			catch(Exception e)
			{
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "Error downloading file: " + e.Message;
				Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToHandle", "Caught exception finishing lump stream: " + e.Message);

				FileHandle.Delete();  // file corrupt
			}

			// Fifth step: Send download report back to server
			string NotificationID = Utils.Web.getHeader(response.Headers, "X-siLock-NotificationID");
			isapiurl = getISAPIURL("end_downld");
			theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			addGeneralHeaders(theRequestObject.Headers);
			theRequestObject.Headers.Add("X-siLock-NotificationID", NotificationID);
			theRequestObject.Headers.Add("X-siLock-HashOK", m_response.ErrorCode.Equals(0) ? "1" : "0");
			Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToHandle", "Returning '{0}' as download report for notification ID '{1}'.", 
				m_response.ErrorCode.Equals(0) ? "1" : "0",
				NotificationID);
			ResponseContainer downloadresult = m_response;

			response = sendRequest(theRequestObject);
			response.Close();
			m_response = downloadresult;

			return m_response.ErrorCode.Equals(0);
		}

		// Send file download request to ISAPI, and stream result to the named file.
		public bool DoFileDownloadToStream(string FileID, Stream OutputStream)
		{
			BytesTransferredEventArgs fbt_ep = new BytesTransferredEventArgs();

			// First step: Prepare a download request for the ISAPI
			if(!m_ISAPICheckedCapabilities) getISAPICapabilities();
			Uri isapiurl = getISAPIURL("download");
			HttpWebRequest theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			addDownloadHeaders(theRequestObject.Headers, FileID, 0);
			HttpWebResponse response = sendRequest(theRequestObject);

			// Second step: Create a LumpedInputStream from the ISAPI response...
			LumpedInputStream lumpedstream = new LumpedInputStream(response.GetResponseStream(), response.Headers);

			// Fifth step: Read the actual file data
			byte[] buffer = new byte[CHUNKSIZE];
			int read = 0;
			do
			{
				read = lumpedstream.Read(buffer);
				if(read > 0)
				{
					OutputStream.Write(buffer, 0, read);
					fbt_ep.BytesTransferred += read;
					OnFileDownloadBytesTransferred(fbt_ep);
				}
			} while(read > 0 && !(fbt_ep.Cancel));

			// See if we need to bail (this is synchronous, so resets by caller
			// shouldn't happen, but we'll do this check anyway for future compatibility).
			if(fbt_ep.Cancel)
			{
				Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToStream", "Received cancel flag from caller; transfer aborted");
				response.Close();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "File download was cancelled";
				return false;
			}

			try
			{
				lumpedstream.Finish();
				m_response.ErrorCode = CALDEZOErrors.NONE;
				m_response.ErrorDescription = "";
			}
			catch(Exception e)
			{
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "Error downloading file: " + e.Message;
				Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToStream", "Caught exception finishing lump stream: " + e.Message);
			}
			response.Close();

			// Third step: Send download report back to server
			string NotificationID = Utils.Web.getHeader(response.Headers, "X-siLock-NotificationID");
			isapiurl = getISAPIURL("end_downld");
			theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			addGeneralHeaders(theRequestObject.Headers);
			theRequestObject.Headers.Add("X-siLock-NotificationID", NotificationID);
			theRequestObject.Headers.Add("X-siLock-HashOK", m_response.ErrorCode.Equals(0) ? "1" : "0");
			Utils.DebugWrite(CLASSNAME + ".DoFileDownloadToStream", "Returning '{0}' as download report for notification ID '{1}'.", 
				m_response.ErrorCode.Equals(0) ? "1" : "0",
				NotificationID);
			ResponseContainer downloadresult = m_response;

			response = sendRequest(theRequestObject);
			response.Close();
			m_response = downloadresult;

			return m_response.ErrorCode.Equals(0);
		}

		public string DoFileUploadFromStream(string UploadAsName, string UploadComments, string FolderID, long FileSize, Stream InputStream)
		{
			string FileID = "0";

			if(!doFileUploadCheck(UploadAsName, FolderID, FileSize))
				return FileID;

			BytesTransferredEventArgs fbt_ep = new BytesTransferredEventArgs(FileSize);

			// See if the server says we can upload any of it...
			long skip = Utils.Web.getHeader(m_response.ResponseHeaders, "X-siLock-SkipByteCount", 0);
			if(skip > 0)
				Utils.DebugWrite(CLASSNAME + ".DoFileUploadFromStream", 
					"Upload check reported skip bytes count of {0}.", skip);

			// 1) Prepare a POST request for the server that we're going to
			// stream up to it...
			Uri isapiurl = getISAPIURL("upload");
			HttpWebRequest theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "POST";
			theRequestObject.SendChunked = true;
			addUploadHeaders(theRequestObject.Headers, UploadAsName, UploadComments, FolderID, FileSize);
			theRequestObject.Headers.Add("X-siLock-XferFormat", "Lumps");
			if(skip > 0)
				theRequestObject.Headers.Add("X-siLock-SkipByteCount", skip.ToString());

			// 2) Open lumped output stream
			Stream outputstream = theRequestObject.GetRequestStream();
			LumpedOutputStream lumpstream = new LumpedOutputStream(outputstream);

			byte[] buffer = null;
			int read = 0;

			// 3a) If the server told us how much of it to skip writing, read that
			//	from the input stream via the hash so we're ready to start writing 
			//	and can offset hashing...
			if(skip > 0)
			{
				long hashed = 0;
				buffer = new byte[CHUNKSIZE];
				do 
				{
					if((skip - hashed) < CHUNKSIZE)
						buffer = new byte[skip - hashed];
					read = InputStream.Read(buffer, 0, buffer.Length);
					if(read > 0)
					{
						lumpstream.Write_HashOnly(buffer, 0, read);
						hashed += read;
						fbt_ep.BytesTransferred += read;
						OnFileUploadBytesTransferred(fbt_ep);
					}
				} while(skip > hashed && !(fbt_ep.Cancel));
			}

			// See if we need to bail (this is synchronous, so resets by caller
			// shouldn't happen, but we'll do this check anyway for possible future
			// compatibility).
			if(fbt_ep.Cancel)
			{
				Utils.DebugWrite(CLASSNAME + ".DoFileUploadFromStream", 
					"Received cancel flag from caller; transfer aborted");
				outputstream.Close();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "File upload was cancelled";
				return FileID;
			}

			// 3b) Now just read the data as usual and stream it on:
			buffer = new byte[CHUNKSIZE];
			do
			{
				read = InputStream.Read(buffer, 0, buffer.Length);
				if(read > 0)
				{
					lumpstream.Write(buffer, 0, read);
					fbt_ep.BytesTransferred += read;
					OnFileUploadBytesTransferred(fbt_ep);
				}
			} while(read > 0 && !(fbt_ep.Cancel));

			// See if we need to bail (this is synchronous, so resets by caller
			// shouldn't happen, but we'll do this check anyway for possible future
			// compatibility).
			if(fbt_ep.Cancel)
			{
				Utils.DebugWrite(CLASSNAME + ".DoFileUploadFromStream", 
					"Received cancel flag from caller; transfer aborted");
				outputstream.Close();
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = "File upload was cancelled";
				return FileID;
			}

			lumpstream.Finish();

			HttpWebResponse response = receiveResponse(theRequestObject);

			response.Close();
			m_response.ResponseHeaders = response.Headers;
			m_response.ErrorCode = (int)Utils.Web.getHeader(response.Headers, "X-siLock-ErrorCode", -1);
			m_response.ErrorDescription = Utils.Web.getHeader(response.Headers, "X-siLock-ErrorDescription");

			if(m_response.ErrorCode.Equals(0))
			{
				FileID = Utils.Web.getHeader(response.Headers, "X-siLock-FileID");
				Utils.DebugWrite(CLASSNAME + ".DoFileUploadFromStream", "Returning new ID '{0}'.", 
					FileID);
			}
			
			return FileID;
		}

		// Formatting and interpreting requests and responses
		private string formatRequest(string transaction, RequestParams prms)
		{
			StringBuilder sb = new StringBuilder();

			sb.Append("<?xml version=\"1.0\" encoding=\"" + outputencoding.WebName + "\"?>");
			Utils.XML.startXML(sb, "silockrequest");
			Utils.XML.appendXML(sb, "transaction", transaction);

			if(!string.IsNullOrEmpty(m_username))
				Utils.XML.appendXML(sb, "username", m_username);

			if(!string.IsNullOrEmpty(m_password))
				Utils.XML.appendXML(sb, "password", m_password);

			Utils.XML.appendXML(sb, "agentbrand", m_agentname);
			Utils.XML.appendXML(sb, "agentversion", m_agentversion);

			if(prms != null)
				sb.Append(prms.ToXMLString());

			Utils.XML.endXML(sb, "silockrequest");

			return sb.ToString();
		}

		private Dictionary<string, string> m_cookies = new Dictionary<string, string>();

		private HttpWebRequest getRequestObject(Uri url)
		{
			HttpWebRequest theRequestObject = (HttpWebRequest)System.Net.WebRequest.Create(url);
			theRequestObject.KeepAlive = false;
			theRequestObject.CookieContainer = new CookieContainer();
			foreach(string cookiename in m_cookies.Keys)
				theRequestObject.CookieContainer.Add(url, new Cookie(cookiename, m_cookies[cookiename]));

			Uri proxyurl = getProxyUrl();
			if(proxyurl != null)
			{
				WebProxy wp = new WebProxy(proxyurl);
				wp.Credentials = new NetworkCredential(m_proxyusername, m_proxypassword);
				theRequestObject.Proxy = wp;
			}

			theRequestObject.UserAgent = string.Format("{0} {1}", m_agentname, m_agentversion);

			return theRequestObject;
		}

		private Uri getMachineURL()
		{
			UriBuilder ub = new UriBuilder();
			ub.Scheme = m_secure ? Uri.UriSchemeHttps : Uri.UriSchemeHttp;
			ub.Host = m_host;
			ub.Port = m_port;
			ub.Path = m_scriptpath + "machine.aspx";
			return ub.Uri;
		}

		private Uri getProxyUrl()
		{
			if(string.IsNullOrEmpty(m_proxyhost))
				return (Uri)null;

			UriBuilder ub = new UriBuilder();
			ub.Scheme = Uri.UriSchemeHttp;
			ub.Host = m_proxyhost;
			ub.Port = m_proxyport;
			return ub.Uri;
		}

		private Uri getISAPIURL(string action)
		{
			UriBuilder ub = new UriBuilder();
			ub.Scheme = m_secure ? Uri.UriSchemeHttps : Uri.UriSchemeHttp;
			ub.Host = m_host;
			ub.Port = m_port;
			ub.Path = "/ValvoVexISAPI/ValvoVexISAPI.dll";
			if(!string.IsNullOrEmpty(action))
				ub.Query = "action=" + action;
			return ub.Uri;
		}

		private HttpWebResponse sendRequest(HttpWebRequest RequestObject, byte[] RequestData)
		{
			if(RequestData.Length > 0)
			{
				Utils.DebugWrite(CLASSNAME + ".sendRequest", "Writing {0} bytes to request stream", RequestData.Length.ToString());
				Stream writestream = RequestObject.GetRequestStream();
				writestream.Write(RequestData, 0, RequestData.Length);
				writestream.Close();
			}

			return receiveResponse(RequestObject);
		}

		private HttpWebResponse sendRequest(HttpWebRequest RequestObject)
		{
			return sendRequest(RequestObject, new byte[0]);
		}

		private HttpWebResponse receiveResponse(HttpWebRequest RequestObject)
		{
			m_response = new ResponseContainer();
			HttpWebResponse response = (HttpWebResponse)RequestObject.GetResponse();
			m_response.ResponseHeaders = response.Headers;

			Utils.DebugWrite(CLASSNAME + ".receiveResponse", "Received response with code {0} and message '{1}'", response.StatusCode.ToString(),
				response.StatusDescription);

			if(response.StatusCode != HttpStatusCode.OK)
			{
				m_response.ErrorCode = CALDEZOErrors.INTERNAL;
				m_response.ErrorDescription = string.Format("Web server returned non-OK status: {0} {1}",
					response.StatusCode.ToString(),
					response.StatusDescription);
				throw new Exception(m_response.ErrorDescription);
			}

			Utils.DebugWrite(CLASSNAME + ".receiveResponse", "Found {0} cookies in response",
				  response.Cookies.Count.ToString());

			// Cookies!
			if(response.Cookies.Count > 0)
			{
				m_cookies = Utils.Web.parseCookies(response.Cookies);
				if(m_cookies.ContainsKey("ASP.NET_SessionId"))
					m_sessionid = m_cookies["ASP.NET_SessionId"];
			}

			return response;
		}

		// ISAPI goodness
		private bool m_ISAPICheckedCapabilities;
		private bool m_ISAPICanAcceptQuotedFilenames;
		private bool m_ISAPIAcceptsQEncoding;
		private Encoding outputencoding = Encoding.UTF8;

		private void getISAPICapabilities()
		{
			Utils.DebugWrite(CLASSNAME + ".getISAPICapabilities", "Capabilities check beginning...");

			Uri isapiurl = getISAPIURL("capa");
			HttpWebRequest theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			HttpWebResponse response = sendRequest(theRequestObject);
			response.Close();

			string capability = Utils.Web.getHeader(response.Headers, "X-siLock-QuotedFilenames");
			m_ISAPICanAcceptQuotedFilenames = (capability != null && capability.Equals("1"));

			capability = Utils.Web.getHeader(response.Headers, "X-siLock-AcceptsQEncoding");
			m_ISAPIAcceptsQEncoding = (!string.IsNullOrEmpty(capability) && capability.Equals("1"));

			m_ISAPICheckedCapabilities = true;
			Utils.DebugWrite(CLASSNAME + ".getISAPICapabilities", "Capabilities check complete");
		}

		private string makeFileNameForHeader(string FileName)
		{
			return m_ISAPICanAcceptQuotedFilenames ? "\"" + FileName + "\"" : FileName;
		}

		private void addUploadHeaders(WebHeaderCollection Headers, string FileName, string UploadComments, string FolderID, long FileSize)
		{
			addHeader(Headers, "X-siLock-OriginalFilename", makeFileNameForHeader(FileName));
			if(UploadComments != "")
				addHeader(Headers, "X-siLock-UploadComment", UploadComments);
			addHeader(Headers, "X-siLock-FolderID", FolderID);
			addHeader(Headers, "X-siLock-FileSize", FileSize.ToString());

			addGeneralHeaders(Headers);
		}

		private void addDownloadHeaders(WebHeaderCollection Headers, string FileID, long SkipBytes)
		{
			addHeader(Headers, "X-siLock-FileID", FileID);
			if(SkipBytes > 0)
				addHeader(Headers, "X-siLock-SkipByteCount", SkipBytes.ToString());

			addHeader(Headers, "X-siLock-CanAcceptLumps", "1");
			addHeader(Headers, "X-siLock-CanAcceptCompress", "1");
			addHeader(Headers, "X-siLock-CanCheckHash", "1");

			// General
			addGeneralHeaders(Headers);
		}

		private void addGeneralHeaders(WebHeaderCollection Headers)
		{
			addHeader(Headers, "X-siLock-AgentBrand", m_agentname);
			addHeader(Headers, "X-siLock-AgentVersion", m_agentversion);

			if(!string.IsNullOrEmpty(m_username))
				addHeader(Headers, "X-siLock-Username", m_username);

			if(!string.IsNullOrEmpty(m_password))
				addHeader(Headers, "X-siLock-Password", m_password);
		}

		private void addHeader(WebHeaderCollection Headers, string Name, string Value)
		{
			Headers.Add(Name, m_ISAPIAcceptsQEncoding ? Utils.Text.MimeEncodeString(Value) : Value);
		}

		private bool doFileUploadCheck(string FileName, string FolderID, long FileSize)
		{
			Utils.DebugWrite(CLASSNAME + ".doFileUploadCheck", "Upload check beginning...");

			if(!m_ISAPICheckedCapabilities) getISAPICapabilities();

			Uri isapiurl = getISAPIURL("upload_check");
			HttpWebRequest theRequestObject = getRequestObject(isapiurl);
			theRequestObject.Method = "GET";
			addUploadHeaders(theRequestObject.Headers, FileName, string.Empty, FolderID, FileSize);

			HttpWebResponse response = sendRequest(theRequestObject);
			response.Close();
			m_response.ErrorCode = (int)Utils.Web.getHeader(response.Headers, "X-siLock-ErrorCode", -1);
			m_response.ErrorDescription = Utils.Web.getHeader(response.Headers, "X-siLock-ErrorDescription");

			Utils.DebugWrite(CLASSNAME + ".doFileUploadCheck", "Upload check returned {0}",
				m_response.ErrorCode.Equals(0));

			return m_response.ErrorCode.Equals(0);
		}

		// Event-related functions
		private void OnFileUploadBytesTransferred(BytesTransferredEventArgs e)
		{
			if(FileUploadBytesTransferredEvent != null)
				FileUploadBytesTransferredEvent(this, e);
		}

		private void OnFileDownloadBytesTransferred(BytesTransferredEventArgs e)
		{
			if(FileDownloadBytesTransferredEvent != null)
				FileDownloadBytesTransferredEvent(this, e);
		}
	}
}
