using System;
using System.Collections.Generic;
using System.Text;
using System.DirectoryServices.Protocols;
using System.DirectoryServices;
using System.Net;
using System.Runtime.InteropServices;

namespace ValvoVex.Net.Ldap
{
    /// <summary>
    /// Data integrating with an LDAP directory
    /// </summary>
    public class LdapClient
    {
        #region Constants

        private const string USERNAME_MACRO = "[USERNAME]";

        private const int DEFAULT_LDAP_PORT = 389;
        private const int DEFAULT_LDAPS_PORT = 636;

        #endregion

        #region Member Variables

        private string m_host;
        private int m_port = DEFAULT_LDAP_PORT;
        private string m_directory;
        private string m_logindn;
        private string m_errormessage;
        private bool m_useSSL;
        private List<string> m_errormessages;
        private List<string> m_diagmessages;
        private int m_maxattempts = 5;

        #endregion

        #region Construction

        /// <summary>
        /// Connection to an LDAP server
        /// </summary>
        /// <param name="path">Server path</param>
        /// <param name="loginDn">DN to use for login attempts</param>
        public LdapClient(string path, string loginDn)
        {
            m_errormessages = new List<string>();
            m_diagmessages = new List<string>();
            string host = path;
            if (path.ToLower().StartsWith("ldaps://") || path.ToLower().StartsWith("ldap://"))
            {
                if (path.ToLower().StartsWith("ldaps://"))
                {
                    this.m_useSSL = true;
                    this.m_port = DEFAULT_LDAPS_PORT;
                }
                host = path.Substring(path.IndexOf("://") + 3);
            }
            this.m_host = host;
            this.m_directory = string.Empty;
            if (this.m_host.Contains("/"))
            {
                // The part from the first slash on is kept as the directory, so "host:636/dc=x"
                // leaves "host:636" for the port parse below.
                this.m_directory = this.m_host.Substring(this.m_host.IndexOf('/'));
                this.m_host = this.m_host.Substring(0, this.m_host.IndexOf('/'));
            }
            if (this.m_host.Contains(":"))
            {
                string port = this.m_host.Substring(this.m_host.IndexOf(":") + 1);
                this.m_host = this.m_host.Substring(0, this.m_host.IndexOf(":"));
                // TryParse writes 0 into m_port when it fails, so the default named in the message
                // is 0, not 389 or 636.
                if (!Int32.TryParse(port, out this.m_port))
                {
                    this.addDiagMessage("Invalid port '" + port + "'; using default " + this.m_port.ToString());
                }
            }
            this.m_logindn = loginDn;
            this.addDiagMessage("host = " + this.m_host);
            this.addDiagMessage("port = " + this.m_port.ToString());
            this.addDiagMessage("usessl = " + this.m_useSSL.ToString());
            this.addDiagMessage("loginDN = " + this.m_logindn);
        }

        #endregion

		#region Public Search Methods

		/// <summary>
		/// Escapes possible injection vulnerabilities when building search filters that contain
		/// user-provided input.  NOTE: This is a direct port of MICDisplayString::LdapisavEncode()
		/// from the Archive 08, which means that only \2a \28 \29 \5c \2f and \00 are escaped; characters
        /// not in the set [*, (, ), \, NUL, /] are NOT to be escaped; that is a violation of RFC 2254.  It
        /// was decided that other instances of LDAP escaping as done in JSP files should not be used to
        /// encode filters.
		/// </summary>
		/// <remarks>EscapeLdapSearchFilter(@"*foo*bar)e\f*,g()m*") == @"\2afoo\2abar\29e\5cf\2a,g\28\29m\2a"</remarks>
        /// <param name="searchFilter">Literal search filter to be escaped</param>
        /// <returns>Escaped search filter</returns>
        public static string EscapeLdapSearchFilter(string searchFilter)
        {
            StringBuilder retSearchFilter = new StringBuilder();
            for (int i = 0; i < searchFilter.Length; i++)
            {
                char cchar = searchFilter[i];
                switch (cchar)
                {
                    case '\\':
                        retSearchFilter.Append("\\5c");
                        break;
                    case '*':
                        retSearchFilter.Append("\\2a");
                        break;
                    case '(':
                        retSearchFilter.Append("\\28");
                        break;
                    case ')':
                        retSearchFilter.Append("\\29");
                        break;
                    case '\0':
                        retSearchFilter.Append("\\00");
                        break;
                    case '/':
                        retSearchFilter.Append("\\2f");
                        break;
                    default:
                        retSearchFilter.Append(cchar);
                        break;
                }
            }
            return retSearchFilter.ToString();
        }
		#endregion

		#region Authentication

		/// <summary>
        /// Authenticates a user and password combination
        /// </summary>
        /// <param name="username">Externally mapped username</param>
        /// <param name="password">Password</param>
        /// <param name="denied">Out: invalid credentials indicator</param>
        /// <returns>Authentication success indicator</returns>
		public bool IsAuthenticated(string username, string password, out bool denied)
        {
            this.m_errormessage = String.Empty;
            denied = false;

            // Input validation
            if (string.Empty == username)
            {
                this.m_errormessage = "Username cannot be blank.";
                this.addErrorMessage(this.m_errormessage);
                return false;
            }
            if (string.Empty == password)
            {
                this.m_errormessage = "Password cannot be blank.";
                this.addErrorMessage(this.m_errormessage);
                return false;
            }
            if (String.IsNullOrEmpty(this.m_logindn))
            {
                this.m_errormessage = "Distinguished Name cannot be blank.";
                this.addErrorMessage(this.m_errormessage);
                return false;
            }

            // Use DN parameter to construct user DN; in a DN template the username is written as an attribute value
            string part = this.m_logindn.Replace(LdapClient.USERNAME_MACRO,
                this.m_logindn.Contains("=") ? LdapClient.EscapeDnAttributeValue(username) : username);

            // Attempt authentication
            this.addDiagMessage("Attempting to authenticate user " + part);
			int attemptnum = 0;
			while(true)
			{
				attemptnum++;
				try
				{
					using (LdapConnection connection = new LdapConnection(String.Format("{0}:{1}", this.m_host, this.m_port)))
					{
						connection.AuthType = AuthType.Basic;
						// AutoBind is off so the bind happens only at the explicit Bind call,
						// which is the credential check.
						connection.AutoBind = false;
						connection.Credential = new NetworkCredential(part, password);
						connection.SessionOptions.ProtocolVersion = 3;
						connection.SessionOptions.SecureSocketLayer = this.m_useSSL;
						connection.Timeout = new TimeSpan(0, 0, 30);
						connection.Bind();
						this.addDiagMessage("Authenticated user.");
						return true;
					}
				}
				catch (LdapException ex)
				{
					// LDAP result code 49 means invalid credentials; it is final and never
					// retried, so a wrong password is not tried again.
					if (ex.ErrorCode == 49)
					{
						this.m_errormessage = ex.Message;
						this.addErrorMessage("LDAP exception indicates invalid credentials: " + this.m_errormessage);
						denied = true;
						return false;
					}
					else
					{
						this.m_errormessage = String.Format("Error on attempt {0}: {1}", attemptnum, ex.Message);
						// Other LDAP errors are retried immediately with no delay, up to
						// MaxAttempts times; then the last error is wrapped and thrown.
						if (attemptnum >= this.m_maxattempts)
						{
							throw new Exception("Error authenticating user.", ex);
						}
					}
				}
				catch (COMException ex)
				{
					// This COM error code is treated as a bad user name or password and, like code
					// 49, is not retried.
					if (-2147023570 == ex.ErrorCode)
					{
						this.m_errormessage = ex.Message;
						this.addErrorMessage("Bad User/Password COM Exception: " + this.m_errormessage);
						denied = true;
						return false;
					}
					this.m_errormessage = "Error on attempt " + attemptnum.ToString() + " " + ex.Message;
					this.addErrorMessage(this.m_errormessage);
					if (attemptnum >= this.m_maxattempts)
					{
						throw new Exception("Error authenticating user.", ex);
					}
				}
				catch (Exception ex)
				{
					this.m_errormessage = "Error on attempt " + attemptnum.ToString() + " " + ex.Message;
					this.addErrorMessage(this.m_errormessage);
					if (attemptnum >= this.m_maxattempts)
					{
						throw new Exception("Error authenticating user.", ex);
					}
				}
			}
        }

        /// <summary>
        /// Escapes a value for use as an attribute value inside a distinguished name (RFC 4514).
        /// </summary>
        /// <param name="value">Literal attribute value</param>
        /// <returns>Escaped attribute value</returns>
        private static string EscapeDnAttributeValue(string value)
        {
            // Null passes through unchanged so the Replace call above receives null.
            if (value == null)
            {
                return value;
            }
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < value.Length; i++)
            {
                char c = value[i];
                switch (c)
                {
                    case ',':
                    case '+':
                    case '"':
                    case '\\':
                    case '<':
                    case '>':
                    case ';':
                    case '=':
                        sb.Append('\\').Append(c);
                        break;
                    case '\0':
                        sb.Append("\\00");
                        break;
                    case '#':
                        // A leading "#" is escaped so the value is not read as a hex-encoded
                        // value.
                        if (i == 0)
                        {
                            sb.Append('\\');
                        }
                        sb.Append(c);
                        break;
                    case ' ':
                        // Leading and trailing spaces are escaped because DN parsing would
                        // otherwise trim them; a one-character " " is escaped once.
                        if (i == 0 || i == value.Length - 1)
                        {
                            sb.Append('\\');
                        }
                        sb.Append(c);
                        break;
                    default:
                        sb.Append(c);
                        break;
                }
            }
            return sb.ToString();
        }

        #endregion

        #region Public Properties

		/// <summary>
		/// The number of attempts to make before giving up on a parituclar query.
		/// </summary>
		/// <remarks>
		/// Setting these to 1 may improve performance for functions like user import that don't return
		/// as many errors to the GUI (so blocking for 5 queries with the included LdapExceptions is difficult
		/// to justify).  By default this is 5, and is not impacted by debug level.
		/// </remarks>
		public int MaxAttempts
		{
			get { return this.m_maxattempts; }
			// No range check is made; a value of 0 or less still allows one attempt, since the
			// check runs after the first failure.
			set { this.m_maxattempts = value; }
		}
		
		/// <summary>
        /// Get the most recent LDAP error message
        /// </summary>
        public string ErrorMessage
        {
            get { return this.m_errormessage; }
        }

        #endregion

        #region Diagnostics Methods

        /// <summary>
        /// Internal addition of error message
        /// </summary>
        /// <param name="msg">The message to add</param>
        private void addErrorMessage(string msg)
        {
            this.m_errormessages.Add(String.Format("  {0}: {1}", this.formattime(DateTime.Now), msg));
        }
        /// <summary>
        /// Internal addition of diag message
        /// </summary>
        /// <param name="msg">The message to add</param>
        private void addDiagMessage(string msg)
        {
            this.m_diagmessages.Add(String.Format("  {0}: {1}", this.formattime(DateTime.Now), msg));
        }
        /// <summary>
        /// Returns the time of day formatted for the message logs.
        /// </summary>
        /// <param name="t">The timestamp to be formatted</param>
        /// <returns>Formatted representation of the time</returns>
        private string formattime(DateTime t)
        {
            return t.ToString("HH:mm:ss.ff");
        }

        /// <summary>
        /// Entire error sequence
        /// </summary>
        public string ErrorMessages
        {
            get
            {
                return String.Join(Environment.NewLine, this.m_errormessages.ToArray());
            }
        }

        /// <summary>
        /// Entire diagnostic sequence
        /// </summary>
        public string DiagnosticMessages
        {
            get
            {
                return String.Join(Environment.NewLine, this.m_diagmessages.ToArray());
            }
        }

        #endregion
    }
}
