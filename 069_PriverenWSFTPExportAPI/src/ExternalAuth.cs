#region Namespaces

using System;
using System.Collections.Generic;
using Priveren.Common.Util;
using Priveren.WSFTP.Export.WrapperAPI;

#endregion

namespace Priveren.WSFTP.Export.API
{
	#region ExternalAuth

	/// <summary>
	/// Wraps one tab-separated settings string. Field 0 names the provider, and the subclasses read
	/// the later fields by fixed position.
	/// </summary>
	public class ExternalAuth
	{
		string					m_strDBMechanism;
		List<string>			m_lstOptions;

        #region Method: GetAuthDBType
        public static ExternalAuthType GetAuthDBType(string strOptions)
        {
            // Only the first field is checked, lowercased, so matching ignores case. A string with
            // no tab is treated as a single field.
            string sAuthDB = strOptions.Split(new char[] { '\t' })[0].ToLower();

            if (sAuthDB.Contains("ftpauthad.dll"))
            {
                return ExternalAuthType.ExtAuth_AD;
            }
            else if (sAuthDB.Contains("ftpauthldap.dll"))
            {
                return ExternalAuthType.ExtAuth_LDAP;
            }
            else if (sAuthDB.Contains("ftpauthnt.dll"))
            {
                return ExternalAuthType.ExtAuth_Windows;
            }
            else if (sAuthDB.Contains("ftpauthodbc.dll"))
            {
                return ExternalAuthType.ExtAuth_ODBC;
			}
			else if (sAuthDB.Contains("ftpauthimail.dll"))
			{
				return ExternalAuthType.ExtAuth_IMail;
			}

            // Any provider name not matched above falls back to the server's own user database.
            return ExternalAuthType.ExtAuth_WS_FTP;
        }
        #endregion

        #region Method: ExternalAuth
		public ExternalAuth(string strOptions)
		{
			m_strDBMechanism = strOptions;
			m_lstOptions = new List<string>();

			// Runs once, so the list holds every field in order. Calling ProcessOptions again
			// appends a second copy after the first.
			ProcessOptions(strOptions);
		}
        #endregion

        #region Method: ProcessOptions
        public bool ProcessOptions(string strOptions)
		{
			// Empty fields between adjacent tabs are kept, so each field stays at its index.
			string[] responses = strOptions.Split(new char[] { '\t' });

			foreach (string sResponse in responses)
			{
				m_lstOptions.Add(sResponse);
			}

			return true;
		}
		#endregion

		#region Method: GetOption
		/// <summary>
		/// An index past the last field throws ArgumentOutOfRangeException instead of returning a
		/// default.
		/// </summary>
		public string GetOption(int index)
		{
			return m_lstOptions[index];
		}
		#endregion
	}

	#endregion

	#region LDAPExternalAuth

	/// <summary>
	/// LDAP field positions: 1 SSL flag, 2 to 5 hosts and ports, 6 and 7 admin credentials, 8
	/// directory flag, 9 to 12 timeout, version and paging, 13 to 18 search settings, 19 and 20
	/// mutual auth.
	/// </summary>
	public class LDAPExternalAuth : ExternalAuth
	{
        public LDAPExternalAuth(string strOptions) : base(strOptions)
        {
        }

		public bool UseSSL
		{
			get
			{
                if (GetOption(1) == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
			}
		}

		public string PrimaryHost
		{
			get
			{
                return GetOption(2);
			}
		}

		public int PrimaryHostPort
		{
			get
			{
                // Convert.ToInt32 throws FormatException on non-numeric text. An empty field also
                // fails here.
                return Convert.ToInt32(GetOption(3));
			}
		}

		public string SecondaryHost
		{
			get
			{
                return GetOption(4);
			}
		}

		public int SecondaryHostPort
		{
			get
			{
                return Convert.ToInt32(GetOption(5));
			}
		}

		public string AdminUserName
		{
			get
			{
                return GetOption(6);
			}
		}

		public string AdminPassword
		{
			get
			{
                // The newest version is checked first, so a 7.0 or later server uses the 7.0
                // scheme. Below 6.0 no password is returned.
                if (WSFTPVersionAssistant.IsAtLeastVer70)
                {
                    return CryptoUtils.DecryptString(GetOption(7), CryptoType.Type_WSFTP70);
                }

                if (WSFTPVersionAssistant.IsAtLeastVer60)
                {
                    return CryptoUtils.DecryptString(GetOption(7), CryptoType.Type_WSFTP65);
                }

                return "";
			}
		}

		public bool IsActiveDirectory
		{
			get
			{
                // A stored "0" means Active Directory. Any other value, including empty, returns
                // false.
                return (GetOption(8) == "0") ? true : false;
			}
		}

		public int Timeout
		{
			get
			{
                return Convert.ToInt32(GetOption(9));
			}
		}

		public int LDAPVersion
		{
			get
			{
                return Convert.ToInt32(GetOption(10));
			}
		}

		public bool UseServerSidePaging
		{
			get
			{
                if (GetOption(11) == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
			}
		}

		public int PageSize
		{
			get
			{
                return Convert.ToInt32(GetOption(12));
			}
		}

		public string BaseDN
		{
			get
			{
                return GetOption(13);
			}
		}

		public bool SearchSubTree
		{
			get
			{
                if (GetOption(14) == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
			}
		}

		public string UserFilter
		{
			get
			{
                return GetOption(15);
			}
		}

		public string LoginAttribute
		{
			get
			{
                return GetOption(16);
			}
		}

		public string FullNameAttribute
		{
			get
			{
                return GetOption(17);
			}
		}

		public string MailAttribute
		{
			get
			{
                return GetOption(18);
			}
		}

		public bool UseMutualAuth
		{
			get
			{
                if ( GetOption( 19 ) == "1" )
                {
                    return true;
                }
                else
                {
                    return false;
                }
			}
		}

		public int MutualAuthCertID
		{
			get
			{
                return Convert.ToInt32(GetOption(20));
			}
		}

	}

	#endregion

	#region ADExternalAuth

	/// <summary>
	/// AD field positions: 1 base DN, 2 pipe-separated groups, 3 subtree flag, 4 NT permissions.
	/// </summary>
	public class ADExternalAuth : ExternalAuth
	{
        public ADExternalAuth(string strOptions) : base(strOptions)
        {
        }
		
        public string BaseDN
		{
			get
			{
				return GetOption(1);
			}
		}

		public string UserFilter
		{
			get
			{
                // Server stores AD groups separated by pipes
				string strFilter = GetOption(2);
                System.Text.StringBuilder sbBuilder = new System.Text.StringBuilder();

                if (!string.IsNullOrEmpty(strFilter))
                {
                    // Split always yields at least one element, so the else branch below is not
                    // reached from here. "a||b" yields an empty group between the pipes.
                    Array aGroups = strFilter.Split('|');
                    if (aGroups.GetLength(0) > 0)
                    {
                        bool bFirst = true;
                        foreach (string group in aGroups)
                        {
                            if (bFirst)
                            {
                                // The first group opens an OR wrapper. For "A|B" the result is
                                // (|(&...(memberOf=A))(&...(memberOf=B))).
                                sbBuilder.AppendFormat("(|(&(objectClass=user)(objectCategory=person)(memberOf={0}))", group);
                                bFirst = false;
                            }
                            else
                            {
                                sbBuilder.AppendFormat("(&(objectClass=user)(objectCategory=person)(memberOf={0}))", group);
                            }
                        }
                        if (sbBuilder.Length > 0)
                        {
                            // Closes the OR opened by the first group.
                            sbBuilder.Append(")");
                        }
                    }
                    else
                    {
                        sbBuilder.Append("(&(objectClass=user)(objectCategory=person))");
                    }
                }
                else
                {
                    sbBuilder.Append("(&(objectClass=user)(objectCategory=person))");
                }
                return sbBuilder.ToString();
			}
		}

		public bool SearchSubTrees
		{
			get
			{
                if (GetOption(3) == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
			}
		}

		public bool UseNTFilePermissions
		{
			get
			{
                // Accepts only "True" or "False", in any case. "1" or "0" throws FormatException.
                return Convert.ToBoolean(GetOption(4));
			}
		}
	}
	#endregion
}
