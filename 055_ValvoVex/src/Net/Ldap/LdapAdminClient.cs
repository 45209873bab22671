using System;
using System.Collections;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using ActiveDs;
using ValvoVex.Net.Ldap.Util;

namespace ValvoVex.Net.Ldap
{
	/// <summary>
	/// This class allows basic administration of LDAP servers.  As currently written, the LdapAdminClient class
	/// ONLY supports browsing the server and query methods.
	/// </summary>
	/// <remarks>
	/// The LdapAdminClient class uses a combination of <see cref="System.DirectoryServices.DirectoryEntry">DirectoryEntry
	/// objects</see> and the ADSI LDAP OpenDSObject interface to browse LDAP servers.
	/// </remarks>
	public class LdapAdminClient
	{
		#region Class Member Declarations
		private string _path;
		private string _loginDN;
		private string _password;
		private bool _useSSL;
		private string _userObjClass;
		private string _usernameField;
		private string _emailField;
		private string _errorMessage;
		private StringBuilder _errorMessages;
		private StringBuilder _diagMessages;
		private int _debugLevel;

		// The SIL severity values currently coded have a two-fold purpose:
		// a) They provide the ability to show only certain levels of error messages if the class
		//    is run without compiled-in debugging support
		// b) The way they are set determines how the string buffers built in _addDiagMessage() and
		//    _addErrorMessage() vary as the severity changes.
		private const int SIL_SEV_NOTHING = 0;
		private const int SIL_SEV_CATASTROPHIC_ERR = 10;
		private const int SIL_SEV_ERR_CATASTROPHIC = 10;
		private const int SIL_SEV_CONSISTENCY_ERR = 20;
		private const int SIL_SEV_ERR_CONSISTENCY = 20;
		private const int SIL_SEV_USER_ERR = 30;
		private const int SIL_SEV_ERR_USER = 30;
		private const int SIL_SEV_SUCCESS = 40;
		private const int SIL_SEV_DEBUG_SOME = 50;
		private const int SIL_SEV_DEBUG_ALL = 60;

		private DateTime startTime;
		private ArrayList _macroList;

		// Property type enumerations determined to be valid "guesses" for the LDAP schema attributes we retrieve.  They
		// are listed in the order they are attempted
		private List<ADSTYPEENUM> proptypelist;
        private Dictionary<string, ADSTYPEENUM> proptypecache;

		private string _additionalSearchClause = "";

		private bool _isAD;

		#endregion

		#region Constructors

		/// <summary>
		/// Creates a new LdapAdminClient instance.  No network connection is made at this point.
		/// </summary>
		public LdapAdminClient(string path, string loginDN, string password) : this(path, loginDN, password, SIL_SEV_DEBUG_ALL)
        {
        }

        /// <summary>
        /// Creates a new LdapAdminClient instance.  No network connection is made at this point.
        /// </summary>
        public LdapAdminClient(string path, string loginDN, string password, int debugLevel)
		{
			_isAD = false;

			_debugLevel = debugLevel;

            // Save path, check for ldaps://.  Set _usessl if ldaps://.
            char[] seps = { ':' };
			string[] splitprefix = path.Split(seps, 2);
			if (splitprefix.Length == 1 || !splitprefix[1].StartsWith("//"))
			{
                _path = "LDAP://" + path;
            }
			else
			{
                // The scheme is always rewritten to LDAP: because ADSI has no LDAPS provider; SSL
                // is carried by _useSSL and applied as Encryption in _bindtopath.
                _path = "LDAP:" + splitprefix[1];
                // Any scheme other than LDAPS leaves _useSSL false and is still prefixed with
                // "LDAP:".
                if ("LDAPS" == splitprefix[0].ToUpper())
				{
                    _useSSL = true;
                }
            }
            _loginDN = loginDN;
            _password = password;
            _errorMessages = new StringBuilder();
            _diagMessages = new StringBuilder();

            _macroList = null;
            // Order matters: _getproperty tries these types in this sequence and keeps the first
            // that reads without a COMException, so string types come first to catch most
            // attributes early.
            proptypelist=new List<ADSTYPEENUM>();
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_CASE_IGNORE_STRING);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_CASE_EXACT_STRING);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_DN_STRING);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_INTEGER);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_BOOLEAN);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_LARGE_INTEGER);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_OCTET_STRING);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_UTC_TIME);
            proptypelist.Add(ADSTYPEENUM.ADSTYPE_TIMESTAMP);
            // Maps an attribute name to the type that last read it, so later lookups try that type
            // first.
            proptypecache = new Dictionary<string, ADSTYPEENUM>();
            _addDiagMessage("LdapAdminClient: path=" + _path);
            _addDiagMessage("LdapAdminClient: useSSL=" + _useSSL.ToString());
            _addDiagMessage("LdapAdminClient: loginDN=" + _loginDN);
		}

		#endregion

		#region Public searching methods

		/// <summary>
		/// Tests connectivity by binding to the configured path.
		/// </summary>
        public void TestConnect()
        {
            this._bindtopath();
        }

        /// <summary>
        ///  Placeholder to allow searching for user names.  Inefficient as currently implemented.
        /// </summary>
		/// <param name="username">Username to find; cannot contain partial match characters (* or ?).
        /// </param>
        /// <returns>
        /// Hashtable containing all attributes for the user, or null if none are found.
        /// </returns>
        public Hashtable SearchForUsername(string username)
		{
			return SearchForUser(username);
		}

        /// <summary>
        ///  Searches for user name masks.
        /// </summary>
        /// <param name="usernamemask">Username mask to find; allows partial match characters (<b>*
        /// </b>, <b>-</b>, and <b>?</b>) that work as described at 
        /// http://msdn.microsoft.com/archive/default.asp?url=/archive/en-us/iissdk/html/80111e4d-951d-4962-ae09-274f26cecd71.asp .
        /// </param>
        /// <remarks>
        /// As its name implies, this function allows you to search for usernames that match your criteria.  The
        /// usual partial match characters (<b>*</b> and <b>?</b>) are supported, with the same behaviors as the primitive
        /// <a href="http://msdn.microsoft.com/archive/default.asp?url=/archive/en-us/iissdk/html/80111e4d-951d-4962-ae09-274f26cecd71.asp">LDAP_MATCH_ALL expression</a>.
        /// </remarks>
        /// <returns>
        /// A Hashtable of Sortable Hashtables containing entries matching the filter + additional filter.  The 
        /// top level entries are keyed on the username.  Each second level Hashtable is the set of attributes that were
        /// queried for the record with the key username of the top level, including a mi:dn key containing the
        /// distinguished name of the LDAP entry.
        /// Username matching is performed in LOWERCASE only, and you are responsible for normalizing the username before it is searched for.
        /// Note that the return value is NOT NULL if the list is empty; if the list is empty, the return value will be an Empty Hashtable.
        /// IT IS YOUR JOB TO CHECK THIS!  ONLY A RESULT OF NULL INDICATES AN ERROR CONDITION.
        /// </returns>
        public Hashtable SearchForUsers(string usernamemask) {
            return this.SearchForUsersInternal(usernamemask, true);
        }

        /// <summary>
        /// Serch using the specified username mask internal method
        /// </summary>
        /// <param name="usernamemask">the username mask to search on</param>
        /// <param name="bNeedsEscaping">whether or not the mask needs escaping</param>
        /// <returns>Hashtable of entries keyed by lowercase username</returns>
        private Hashtable SearchForUsersInternal(string usernamemask, bool bNeedsEscaping) {
            SearchResultCollection results = null;
            // Budget a little bit of time for getting a DirectoryEntry object
            try {
                // _bindtopath throws COMException on a failed bind rather than returning null, so
                // the null check only covers a null entry.
                DirectoryEntry entry = _bindtopath();
                if (entry == null) {
                    // NOTE: any internal function returning null should have already put messages
                    // into the diagnostic messages ArrayList.
                    return null;
                }
                DirectorySearcher ds = new DirectorySearcher(entry);
                if (_isAD) {
                    // Paging is set only in Active Directory mode; without a page size, large
                    // result sets may be cut off at the server's size limit.
                    ds.PageSize = 100;     // I chose 100 because I thought it was big enough but not too big; no timings... ...
                }
                ds.SearchScope = SearchScope.Subtree;
                // The username field must be set before searching, or the filter and
                // PropertiesToLoad use a null name.
                ds.Filter = this.BuildUserSearchFilter(usernamemask, bNeedsEscaping);
                _addDiagMessage("SearchForUsers: filter='" + ds.Filter + "'");
                ds.PropertiesToLoad.Add(_usernameField);
                startTime = DateTime.Now;
                results = ds.FindAll();
                _addDiagMessage("SearchForUsers: search completed in " + (DateTime.Now - startTime).ToString());
                entry.Close();
                if (results == null) {
                    return null;  // again, a null return indicates an unequivocal error condition.
                }
                Hashtable retval = new Hashtable();
                string keyUsername = "";
                // Each hit is read again through GetEntryByDN, so a search of N users costs N
                // further binds or reads.
                foreach (SearchResult eachentry in results) {
                    Hashtable thisentry = this.GetEntryByDN(eachentry.Path);
                    // Assumes every hit carries the username attribute with at least one value; a
                    // missing one throws here.
                    keyUsername = ((string)((object[])thisentry[_usernameField])[0]).ToLower();
                    // Keys are compared in lower case, so two entries differing only in case count
                    // as duplicates and the first one found wins.
                    if (!retval.ContainsKey(keyUsername)) {
                        retval.Add(keyUsername, thisentry);
                    } else {
                        _addErrorMessage("SearchForUsers: encountered duplicate entry for LDAP username '" + keyUsername + "'");
                    }
                }
                return retval;
            }
            finally {
                // SearchResultCollection holds unmanaged resources and is disposed even when a
                // read throws partway through.
                if (results != null) {
                    results.Dispose();
                    results = null;
                }
            }
        }

        /// <summary>
        /// Search for all users (internal non-expanded version)
        /// </summary>
        /// <returns>Hashtable containing all users in the LDAP system keyed by normalized username</returns>
        public Hashtable SearchForUsersAll() {
            // The mask "*" is passed unescaped so it works as a wildcard; escaped it would match
            // only a literal asterisk.
            return this.SearchForUsersInternal("*", false);
        }

        /// <summary>
        ///  Inefficiently finds the first user entry that matches the username mask
        /// </summary>
        /// <param name="usernamemask">Username mask to find; allows partial match characters (<b>*</b> and
        /// <b>?</b>).</param>
        /// <returns>
        /// Hashtable containing all attributes for the user, or null if none are found.
        /// </returns>
        /// <remarks>
        /// This function was written with user import in mind.  However, this call is very inefficient, as each
        /// invocation requires a full LDAP query without being cached anywhere.</remarks>
        public Hashtable SearchForUser(string usernamemask) {
            return this.SearchForUserInternal(usernamemask, true);
        }

        /// <summary>
        /// Search for the first user matching any username (the mask is not escaped)
        /// </summary>
        /// <returns>Hashtable containing all attributes of the first user found, or null if none are found</returns>
        public Hashtable SearchForUserAll() {
            return this.SearchForUserInternal("*", false);
        }

		/// <summary>
		/// Returns only the first match from FindOne; with several matches, which one comes back
		/// depends on the server's order.
		/// </summary>
		private Hashtable SearchForUserInternal(string usernamemask, bool bNeedsEscaping) {
			// Budget a little bit of time for getting a DirectoryEntry object
			DirectoryEntry entry = _bindtopath();
			if (entry == null)
			{
				// NOTE: any internal function returning null should have already put messages
				// into the diagnostic messages.
				return null;
			}
			DirectorySearcher ds = new DirectorySearcher(entry);
			if (_isAD)
			{
				ds.PageSize = 100;     // I chose 100 because I thought it was big enough but not too big; no timings... ...
			}
			ds.SearchScope = SearchScope.Subtree;
			ds.Filter = this.BuildUserSearchFilter(usernamemask, bNeedsEscaping);
			_addDiagMessage("SearchForUser: filter='" + ds.Filter + "'");
			ds.PropertiesToLoad.Add(_usernameField);
			startTime = DateTime.Now;
			SearchResult result = ds.FindOne();
			_addDiagMessage("SearchForUser: search completed in " + (DateTime.Now - startTime).ToString());
			entry.Close();

			// Evaluate if a search found a result, and return the result if so.
			if (result != null)
			{
				return GetEntryByDN(result.Path);
			}

			return null;
		}

		/// <summary>
		/// The e-mail mask is always escaped, so wildcards in it match literally.
		/// </summary>
		public Hashtable SearchForUserByEmail(string emailmask)
		{
			// Budget a little bit of time for getting a DirectoryEntry object
			DirectoryEntry entry = _bindtopath();
			if (entry == null)
			{
				// NOTE: any internal function returning null should have already put messages
				// into the diagnostic messages.
				return null;
			}
			DirectorySearcher ds = new DirectorySearcher(entry);
			if (_isAD)
			{
				ds.PageSize = 100;     // I chose 100 because I thought it was big enough but not too big; no timings... ...
			}
			ds.SearchScope = SearchScope.Subtree;
			ds.Filter = this.BuildEmailSearchFilter(emailmask);
			_addDiagMessage("SearchForUser: filter='" + ds.Filter + "'");
			ds.PropertiesToLoad.Add(_usernameField);
			startTime = DateTime.Now;
			SearchResult result = ds.FindOne();
			_addDiagMessage("SearchForUser: search completed in " + (DateTime.Now - startTime).ToString());
			entry.Close();

			// Evaluate if a search found a result, and return the result if so.
			if (result != null)
			{
				return GetEntryByDN(result.Path);
			}

			return null;
		}

        /// <summary>
        /// Searches for groups using the user search filter
        /// </summary>
        /// <param name="userDN">DN, matched literally</param>
        /// <returns>all groups with matching GROUP field</returns>
        public Hashtable SearchForGroups(string userDN)
        {
            SearchResultCollection results = null;
            try
            {
                // Budget a little bit of time for getting a DirectoryEntry object
                DirectoryEntry entry = _bindtopath();
                if (entry == null)
                {
                    // NOTE: any internal function returning null should have already put messages
                    // into the diagnostic messages.
                    return null;
                }
                DirectorySearcher ds = new DirectorySearcher(entry);
                if (_isAD)
                {
                    ds.PageSize = 100;     // I chose 100 because I thought it was big enough but not too big; no timings... ...
                }
                ds.SearchScope = SearchScope.Subtree;
                // Builds the filter with the user filter, the value escaped (RFC 4515) so it is
                // matched literally.
                ds.Filter = this.BuildUserSearchFilter(userDN, true);
                _addDiagMessage("SearchForGroups: filter='" + ds.Filter + "'");
                ds.PropertiesToLoad.Add(_usernameField);
                startTime = DateTime.Now;
                results = ds.FindAll();
                _addDiagMessage("SearchForGroups: search completed in " + (DateTime.Now - startTime).ToString());
                entry.Close();
                if (results == null)
                {
                    return null;  // again, a null return indicates an unequivocal error condition.
                }
                Hashtable retval = new Hashtable();
                foreach (SearchResult eachentry in results)
                {
                    Hashtable thisentry = this.GetEntryByDN(eachentry.Path);
                    // The check uses the full search path while entries are keyed by the "mi:dn"
                    // value, which GetEntryByDN reduces to the DN without host, so the two keys
                    // differ in form.
                    if (!retval.Contains(eachentry.Path))
                    {
                        retval.Add(thisentry["mi:dn"], thisentry);
                    }
                    else
                    {
                        _addErrorMessage("SearchForGroups: encountered duplicate entry for LDAP group DN '" + eachentry.Path + "'");
                    }
                }
                return retval;
            }
            finally {
                if (results != null) {
                    results.Dispose();
                    results = null;
                }
            }
        }

		public Hashtable GetEntryByDN(string dn)
		{
			// Input Sanitation
			Hashtable retval = null;
			// Commas followed by spaces are collapsed before the host is prefixed, so "cn=a, dc=b"
			// is queried as "host/cn=a,dc=b".
			dn = _makefulldn(_normalizedn(dn));
			_addDiagMessage("GetEntryByDN: querying DN " + dn);
			// Without a macro list, every property of the entry is read; with one, only the listed
			// attributes are fetched, which avoids enumerating all properties.
			if (null == _macroList)
			{
				_addDiagMessage("GetEntryByDN: macroList is null");
				DirectoryEntry entry = _bindtopath(dn);
				if (entry == null)
				{
					_errorMessage = "Could not locate entry with path='" + dn + "'";
					_addErrorMessage("GetEntryByDN: " + _errorMessage);
				}
				else
				{
					retval = new Hashtable();
					_addDiagMessage("GetEntryByDN: Adding mi:dn property, value='" + this._normalizedn(entry.Path) + "'");
					retval.Add("mi:dn", _normalizedn(entry.Path));
					try
					{
						foreach (string propertyname in entry.Properties.PropertyNames)
						{
							// A null from _getproperty means an out-of-memory read; that attribute
							// is left out of the result.
							object[] propertyvalues = _getproperty(propertyname, (IADsPropertyList)entry.NativeObject);
							if (propertyvalues != null)
							{
								_addDiagMessage("GetEntryByDN: Adding property '" + propertyname + "' to info hash");
								// Attribute names are stored in lower case, matching the
								// lower-cased field names used as lookup keys elsewhere.
								retval.Add(propertyname.ToLower(), propertyvalues);
							}
						}
					}
					catch (Exception ex)
                    {
						// Note: I was getting an out-of-memory error on this one, thanks to a problem with the AD settings on the LDAP server...
						_errorMessage = "Error accessing PropertyNames collection for LDAP entry '" + dn + "': " + ex.ToString() + ":" + ex.Message;
						_addErrorMessage("GetEntryByDN: " + _errorMessage);
                    }
					entry.Close();
				}
			}
			else
			{
				_addDiagMessage("GetEntryByDN: macroList='" + this._arraylistContents(ref _macroList) + "'");
				int ldapflags = 0;
				if (_useSSL)
				{
					// ADS_USE_SSL mirrors the Encryption flag used by _bindtopath so both access
					// paths use the same transport.
					ldapflags += (int)ADS_AUTHENTICATION_ENUM.ADS_USE_SSL;
				}

				IADs propspropertylist = (IADs)ADSObjectFactory.GetLdapOpenDSObjectInstance().OpenDSObject(dn, 
					_loginDN, _password, ldapflags);
				// GetInfoEx loads only the listed attributes into the property cache before they
				// are read below.
				propspropertylist.GetInfoEx(this._macroList.ToArray(), 0);
				IADsPropertyList proplist = (IADsPropertyList)propspropertylist;
				retval = new Hashtable();

				_addDiagMessage("GetEntryByDN: Adding mi:dn property, value='" + this._normalizedn(propspropertylist.ADsPath) + "'");
				retval.Add("mi:dn", _normalizedn(propspropertylist.ADsPath));
				foreach (string thisprop in _macroList)
				{
					// The cost for get property is actually in enumerating the list of different data types we can call LDAP with.  However,
					// we cannot use do a "Properties.PropertyNames" collection type enumeration of these properties without massive memory blowups
					// =(
					object[] propertyvalues = _getproperty(thisprop, proplist);
					if (propertyvalues != null)
					{
						retval.Add(thisprop.ToLower(), propertyvalues);
					}
				}
			}

			// Postprocessing
			if (null != retval)
			{
                // "mi:dn" holds the full ADs path until here, and is then cut down to the DN after
                // the last unescaped slash.
                string fulldn = (string)retval["mi:dn"];
                retval["mi:dn"] = this._getPathFromDN(fulldn);
			}
			return retval;
		}

        /// <summary>
        /// Provide a version of String.LastIndexOf that skips escaped characters
        /// </summary>
        /// <param name="searchstring">The string to search within</param>
        /// <param name="value">The substring to search for</param>
        /// <returns>Index of first character in the last unescaped match, or -1 if no match.</returns>
        private int _lastIndexOfUnescaped(string searchstring, string value) {
            // Null or empty input gives -1, which _getPathFromDN returns unchanged and
            // _getHostFromDN turns into an empty host.
            if ((null == searchstring) || (string.Empty == searchstring)) {
                return -1;
            }
            int foundidx = searchstring.Length;
            // Mod March 29 2005: allow LastIndexOf searches on files that are just the hostname of
            // the LDAP server without any other path components
            while (true) {
                // LastIndexOf starts at foundidx and searches backward; on a string of length L
                // the first call starts at L.
                foundidx = searchstring.LastIndexOf(value, foundidx);
                // A match at index 0 has no preceding character to test, so the loop stops and
                // returns 0.
                if (foundidx <= 0) {
                    break;
                }
                // A slash preceded by a backslash is part of a DN value, not a separator, so the
                // search steps back past it.
                if ("\\" != searchstring.Substring(foundidx-1, 1)) {
                    return foundidx;
                }
                // Not lastindex; try again using foundidx-1 as the starting point.
                foundidx--;
            }
            // foundidx is 0 for a match at the start, or -1 on no match.
            return foundidx;
        }

		private string _getPathFromDN(string dn)
		{
			int delimLoc = _lastIndexOfUnescaped(dn, "/");
			if (delimLoc < 0) {
				return dn;
			}
			// Postscript to the above mod of 03-29-05: DN's that were just host were being
			// mangled at this point.  HOSTNAME is 8 chars long, as per the LdapList.LDAP_HOST
			// constant ("LDAP://").  This constant is not accessible from this class because
			// we did not make it public (so we could support making it different in the UI
			// while having the underlying APIs not be dependent on that implementation).  However,
			// since the original delimloc test required a delimloc GREATER than 7, I'm just going
			// to make that same assumption here: If the delimloc is anything but "greater than 7",
			// we return the empty string to indicate there was no DN at all (because if the delim
			// is at offset 7, there can be no path, only a hostname.
			if (delimLoc > 7) {
				return dn.Substring(delimLoc+1);
			}
			else {
				return string.Empty;
			}
		}

		private string _getHostFromDN(string dn)
		{
			int delimLoc = _lastIndexOfUnescaped(dn, "/");
			if (delimLoc >= 0) {
				if (delimLoc > 7)
				{
					return dn.Substring(0, delimLoc);
				}
				else
				{
					return dn;
				}
			}
			else
			{
				return string.Empty;
			}
		}

		/// <summary>
		/// A helper function, this function builds the username filter clause
		/// based on objectclass, username, and additionalsearchclause field values.
		/// </summary>
		private string BuildUserSearchFilter(string usernamemask, bool bNeedsEscaping)
		{
			string objectclassclause = "";
			string usernameclause = "";
			string retval = "";

			// A configured class that already contains "objectclass=" is used as a full clause;
			// otherwise "objectClass=" is prefixed. The check relies on UserObjClass being stored
			// in lower case.
			if (_userObjClass.ToLower().IndexOf("objectclass=") >= 0)
			{
				objectclassclause = _userObjClass;
			}
			else
			{
				objectclassclause = "objectClass=" + _userObjClass;
			}
            // The mask is escaped only when asked; unescaped callers pass "*".
            string retrievalmask = bNeedsEscaping ? LdapClient.EscapeLdapSearchFilter(usernamemask) : usernamemask;
            usernameclause = _usernameField + "=" + retrievalmask;
			retval = "(&(" + objectclassclause + ")(" + usernameclause + "))";
			// The extra clause is ANDed around the base filter; it must be a bare clause without
			// outer parentheses, for example "mail=*".
			if (!_additionalSearchClause.Equals(string.Empty))
			{
				retval = "(&" + retval + "(" + _additionalSearchClause + "))";
			}
			return retval;
		}

		// copy of previous function but works in email mask.
		private string BuildEmailSearchFilter(string emailmask)
		{
			string objectclassclause = "";
			string emailclause = "";
			string retval = "";
			if (_userObjClass.ToLower().IndexOf("objectclass=") >= 0)
			{
				objectclassclause = _userObjClass;
			}
			else
			{
				objectclassclause = "objectClass=" + _userObjClass;
			}
			string retrievalmask = LdapClient.EscapeLdapSearchFilter(emailmask);
			emailclause = _emailField + "=" + retrievalmask;
			retval = "(&(" + objectclassclause + ")(" + emailclause + "))";
			if (!_additionalSearchClause.Equals(string.Empty))
			{
				retval = "(&" + retval + "(" + _additionalSearchClause + "))";
			}
			return retval;
		}

        /// <summary>
        /// A private utility method for binding to the directory from the internal variables
        /// </summary>
        private DirectoryEntry _bindtopath()
        {
            // Binds to the configured search base.
            return _bindtopath(_path);
        }

        /// <summary>
        /// A private utility method for binding to the directory with a specified path
        /// </summary>
        /// <param name="path">The bind path to authenticate on</param>
        /// <returns>ADS DirectoryEntry representing the bound path</returns>
        private DirectoryEntry _bindtopath(string path)
        {
            _addDiagMessage("_bindtopath: path=" + path);
            DirectoryEntry entry = null;
            try
            {
                startTime = DateTime.Now;

                entry = new DirectoryEntry(path, _loginDN, _password);
                // Setting None first clears any default flags, so Encryption is the only flag
                // added when SSL is on.
                entry.AuthenticationType = AuthenticationTypes.None;
                if (_useSSL)
                {
                    entry.AuthenticationType |= AuthenticationTypes.Encryption;
                }

                // Force bind (will happen when needed anyway, but this gives us a place to catch 
                // the exception).
                string name = entry.Name;

                _addDiagMessage("_bindtopath: connected to server in " + (DateTime.Now - startTime).ToString());
                return entry;
            }
            catch (COMException ex)
            {
                _errorMessage = "Caught COMException: " + ex.Message;
                _addErrorMessage("_bindtopath: " + _errorMessage);
                // The failure is logged and then thrown on, so callers never get null from a
                // failed bind.
                throw ex;
            }
        }

        /// <summary>
        /// A helper function to retrieve properties from Active Directory
        /// </summary>
        /// <param name="propertyname">Name of an AD property to query</param>
        /// <param name="proplist">IADsPropertyList to query</param>
        private object[] _getproperty(string propertyname, IADsPropertyList proplist)
        {
            ArrayList getvalues = new ArrayList();
            // A copy is made so the cached type can be put first without changing the shared order
            // list.
            List<ADSTYPEENUM> properties = new List<ADSTYPEENUM>(proptypelist);
            // Grab the data type from the type cache, and mark it as the type to start with
            // for that attribute.
            if (proptypecache.ContainsKey(propertyname)) {
                _addDiagMessage("_getproperty: found cached type for property '" + propertyname + "': " + proptypecache[propertyname].ToString());
                // The cached type is tried first and also stays at its normal place in the list,
                // so it may be tried twice.
                properties.Insert(0, proptypecache[propertyname]);
            }
            foreach (ADSTYPEENUM eachproptype in properties)
            {
                try
                {
                    IADsPropertyEntry getvalue = (IADsPropertyEntry)proplist.GetPropertyItem(propertyname, (int)eachproptype);
                    // This line is very useful if a type is encountered that is not supported:
                    // with the line executed at this point, you will see why (what the broken type
                    // is), and that we correctly identified the type as not being supported
                    _addDiagMessage("_getproperty: Property " + propertyname + " might be type " + eachproptype.ToString());
                    object[] getvalues2 = (object[])getvalue.Values;
                    for (int j = 0; j < getvalues2.Length; j++)
                    {
                        IADsPropertyValue PropEntry = (IADsPropertyValue)(getvalues2[j]);
                        // The type chosen decides which accessor runs; a type that does not match
                        // the attribute throws a COMException and the next type is tried.
                        switch (eachproptype)
                        {
                            case ADSTYPEENUM.ADSTYPE_CASE_IGNORE_STRING:
                                getvalues.Add(PropEntry.CaseIgnoreString);
                                break;
                            case ADSTYPEENUM.ADSTYPE_CASE_EXACT_STRING:
                                getvalues.Add(PropEntry.CaseExactString);
                                break;

                            // Forward slashes in DN values are escaped and whitespace after commas is normalized.
                            case ADSTYPEENUM.ADSTYPE_DN_STRING:
                                // Slashes are escaped so a DN value containing "/" is not split as
                                // a path separator when reused in an ADs path.
                                getvalues.Add(this._normalizedn(this._escapedn(PropEntry.DNString)));
                                break;

                            case ADSTYPEENUM.ADSTYPE_INTEGER:
                                getvalues.Add(PropEntry.Integer);
                                break;
                            case ADSTYPEENUM.ADSTYPE_BOOLEAN:
                                getvalues.Add(PropEntry.Boolean);
                                break;
                            case ADSTYPEENUM.ADSTYPE_LARGE_INTEGER:
                                getvalues.Add(PropEntry.LargeInteger);
                                break;
                            case ADSTYPEENUM.ADSTYPE_OCTET_STRING:
                                getvalues.Add(PropEntry.OctetString);
                                break;
                            case ADSTYPEENUM.ADSTYPE_UTC_TIME:
                            case ADSTYPEENUM.ADSTYPE_TIMESTAMP:
                                getvalues.Add(PropEntry.UTCTime);
                                break;

                            // Abort on types that are not handled.
                            default:
                                // This exception is not a COMException, so it is not caught by the
                                // retry loop and stops the read of this entry.
                                throw new NotImplementedException("Handling of this ADSTYPE is not implemented");
                        }
                    }
                    _addDiagMessage("_getproperty: Successfully got property as " + eachproptype.ToString());
                    // An integer value of 0 does not confirm the type, so it is not cached.
                    if ((ADSTYPEENUM.ADSTYPE_INTEGER != eachproptype) || ((0 != (int)getvalues[0])))
                    {
                        // Save the attribute / datatype for later use, if that attribute not in there
                        if (proptypecache.ContainsKey(propertyname)) {
                            proptypecache[propertyname] = eachproptype;
                        } else {
                            proptypecache.Add(propertyname, eachproptype);
                        }
                    }
                    // Stops at the first type that reads without a COMException; if every type
                    // fails, an empty array is returned, not null.
                    break;
                }
                catch (COMException) {
                    // Do nothing; we will retry with the next data type if any remain.
                    continue;
                }
                catch (OutOfMemoryException ex) {
                    _errorMessage = "Caught OutOfMemoryException for property '" + propertyname + "': " + ex.Message;
                    _addErrorMessage("_getproperty: " + _errorMessage);
                    // Null tells GetEntryByDN to leave this attribute out.
                    return null;
                }
            }
            return getvalues.ToArray();
        }

		/// <summary>
		/// Makes a full DN by prefixing the host of the configured path when the DN has none
		/// </summary>
		private string _makefulldn(string dn)
		{
			// A DN that already has a host part differs from its path part and is used as it is; a
			// bare DN gets the host of the configured path.
			if (_getPathFromDN(dn) != dn)
			{
				// Too important to be one line...
				return dn;
			}
			return _getHostFromDN(_path) + "/" + dn;
		}

		private void _addErrorMessage(string msg)
		{
			// Error messages are kept at USER_ERR (30) or above; diagnostics only at DEBUG_ALL
			// (60), the default of the three-argument constructor.
			if (_debugLevel >= SIL_SEV_USER_ERR)
			{
				_errorMessages.Append(_formattime(DateTime.Now) + ": " + msg + "\r\n");
			}
		}
		private void _addDiagMessage(string msg)
		{
			if (_debugLevel >= SIL_SEV_DEBUG_ALL)
			{
				_diagMessages.Append(_formattime(DateTime.Now) + ": " + msg + "\r\n");
			}
		}
		private string _formattime(DateTime t)
		{
			return t.ToString("  HH:mm:ss.ff");
		}

		/// <summary>
		/// Escapes non-escaped forward slash (SOL tag CCLM-1612).  This method converts / into
		/// \/ without escaping an already escaped /.
		/// </summary>
		private string _escapedn(string DN)
		{
			// The lookbehind leaves "\/" alone, so escaping twice yields the same result: "a/b\/c"
			// becomes "a\/b\/c".
			Regex escaped_pattern = new Regex(@"(?<!\\)/");
			return escaped_pattern.Replace(DN,@"\/");
		}

		// Another hack to go along with the escapedn hack above.  This was found by
		// importing users with DNs containing ", " from an LDAP server.
		private string _normalizedn(string DN)
		{
			// Only commas not preceded by a backslash are touched, so an escaped comma inside a
			// value keeps its following space.
			Regex unescaped_pattern = new Regex(@"(?<!\\),\s+");
			return unescaped_pattern.Replace(DN,",");
		}


		#endregion

		#region Public Properties

		public string UserObjClass
		{
			get { return _userObjClass; }
			set 
			{ 
				// Stored in lower case so the "objectclass=" check in the filter builders matches
				// regardless of how it was typed.
				_userObjClass = value.ToLower(); 
			}
		}
		public string UsernameField
		{
			get { return _usernameField; }
			set { _usernameField = value.ToLower(); }
		}
		public string EmailField
		{
			get { return _emailField; }
			set { _emailField = value.ToLower(); }
		}
		public string AdditionalSearchClause
		{
			get { return _additionalSearchClause; }
			// The whole clause, values included, is lower-cased; this relies on case-insensitive
			// matching by the server.
			set { _additionalSearchClause = value.ToLower(); }
		}

		public string ErrorMessages
		{
			get { return _errorMessages.ToString(); }
		}
		public string DiagnosticMessages
		{
			get { return _diagMessages.ToString(); }
		}
		public string ErrorMessage
		{
			get { return _errorMessage; }
		}

		/// <summary>
		/// Setting a non-null list makes GetEntryByDN read only these attributes; the list must
		/// hold strings only, since they are cast to string when read.
		/// </summary>
		public System.Collections.ArrayList MacroList
		{
			get { return _macroList; }
			set 
			{ 
				_macroList = value; 
				_addDiagMessage("Received MacroList: '" + this._arraylistContents(ref _macroList) + "'");
			}
		}
		public bool IsActiveDirectory
		{
			set { _isAD = value; _addDiagMessage("Enabling Active Directory mode"); }
		}

		/// <summary>
		/// Joins the entries of the list with commas
		/// </summary>
		private string _arraylistContents(ref ArrayList a)
		{
			StringBuilder sb = new StringBuilder();
			foreach (string s in a)
			{
				if (sb.Length > 0)
				{
					sb.Append(",");
				}
				sb.Append(s);
			}
			return sb.ToString();
		}
		#endregion
	}
}
