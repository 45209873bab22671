/*
 * Runs the database steps of a Windows setup routine as methods that take plain strings and
 * integers and report back through ref parameters and integer status codes. Input strings are cut
 * at their first NUL character before use. An OLE DB connection string is built when a provider is
 * named, and an ODBC one otherwise. The class keeps no fields, so each call opens the connections
 * it needs and shares nothing with other calls. Higher-level operations reuse the execute and
 * query methods: login checks, login grants and sysadmin assignment first turn English names of
 * well-known Windows accounts into the names the local system reports. An XLIFF importer loads
 * translated strings into translation tables, two SQLite readers read from SQLite files, and the
 * strErrorMsg parameters carry progress and log text as well as errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Xml;
using System.IO;
using System.Globalization;
using System.Data.SQLite;

namespace Priveren.InstallUtilsNoUI
{
    /// <summary>
    /// Stateless: there are no fields, so an instance can be reused for any number of calls in any
    /// order. Every public method reports its outcome as an int code plus a strErrorMsg text, and
    /// each method gives the codes its own meaning; 0 is not always success and 1 is not always
    /// failure.
    /// </summary>
    public class SQLUtils
    {
        /* Filter string passed from Installshield 12 into a script function */
        private string Helper_FixInstallShieldString(string strInstallShieldString)
        {
            // Filter Null Values
            if (strInstallShieldString == null)
            {
                // A null input becomes "" so that every caller can test the result with
                // IsNullOrEmpty and never has to check for null itself.
                return "";
            }

            // Filter Empty strings
            if (String.IsNullOrEmpty(strInstallShieldString))
            {
                return "";
            }

            // InstallShield passes lpWideCharStr to us which is in utf16
            // It has all the other crap (\x00) removed from it.
            if (strInstallShieldString[0] == 0) { return ""; }

            // A leading NUL was already handled above, so this loop copies characters up to the
            // first NUL and drops anything after it, for example "abc\0xyz" gives "abc".
            // strTrimmedString is only a second name for the input.
            StringBuilder fixedString = new StringBuilder();
            string strTrimmedString = strInstallShieldString;

            int i = 0;
            for (i = 0; i < strTrimmedString.Length; i++)
            {
                char c = strTrimmedString[i];

                if (c == 0)
                {
                    break;
                }
                else
                {
                    fixedString.AppendFormat("{0}", c);
                }
            }
            // The result never contains a NUL character and is never longer than the input.
            return fixedString.ToString();
        }

        /* Attempt to determine language code based on language id */
        private string Helper_GetLanguageCode(int iLanguageID)
        {
            // Maps a fixed set of numeric language IDs to culture-style codes. The checks are
            // separate ifs with no else, so the last matching line wins; no ID appears twice, but
            // two different IDs both give "es-es". Any ID not listed returns "", which the XLIFF
            // importer reads as "no code known" and then falls back to the file's own target
            // language.
            string strLanCode = "";
            if (iLanguageID == 0x0409) strLanCode = "en-us";
            if (iLanguageID == 0x1009) strLanCode = "en-ca";
            if (iLanguageID == 0x0809) strLanCode = "en-gb";
            if (iLanguageID == 0x0804) strLanCode = "zh-cn";
            if (iLanguageID == 0x0404) strLanCode = "zh-tw";
            if (iLanguageID == 0x040c) strLanCode = "fr-fr";
            if (iLanguageID == 0x0c0c) strLanCode = "fr-ca";
            if (iLanguageID == 0x0407) strLanCode = "de-DE";
            if (iLanguageID == 0x0c07) strLanCode = "de-at";
            if (iLanguageID == 0x0807) strLanCode = "de-ch";
            if (iLanguageID == 0x0410) strLanCode = "it-it";
            if (iLanguageID == 0x0810) strLanCode = "it-ch";
            if (iLanguageID == 0x0411) strLanCode = "ja";
            if (iLanguageID == 0x0415) strLanCode = "pl";
            if (iLanguageID == 0x0816) strLanCode = "pt-pt";
            if (iLanguageID == 0x0416) strLanCode = "pt-br";
            if (iLanguageID == 0x0419) strLanCode = "ru";
            if (iLanguageID == 0x0c0a) strLanCode = "es-es";
            if (iLanguageID == 0x0040a) strLanCode = "es-es";
            if (iLanguageID == 0x0080a) strLanCode = "es-mx";

            // Returns "" for any ID not in the list above.
            return strLanCode;
        }

        /* Determine language description (e.g. 'English (US)') based on language code */
        private string Helper_GetLanguageDesc(string strLanguageCode)
        {
            // An empty code skips the culture scan and gives an empty description.
            if (String.IsNullOrEmpty(strLanguageCode))
            {
                return "";
            }

            // Fetches all cultures on every call and scans them in order. The names are compared
            // ignoring case, so "en-us" matches the culture named "en-US", and the first match
            // returns its English display name.
            CultureInfo[] infos = CultureInfo.GetCultures(CultureTypes.AllCultures);
            foreach (CultureInfo info in infos)
            {
                if (String.Compare(info.Name, strLanguageCode, true /* ignore case*/ ) == 0)
                {
                    return info.EnglishName;
                }
            }
            // When no culture has this name, the code itself is returned, so the caller always has
            // some text for a description column; "xx-yy" stays "xx-yy".
            return strLanguageCode;
        }

        /* Construct connection string */
        private string Helper_ConstructConnectionString(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDatabase, string strLogin, string strPassword, ref string strErr)
        {
            // Builds a connection string in two tries: first through the ADO.NET builder class,
            // then by plain concatenation if the builder threw. A non-empty provider selects OLE
            // DB; otherwise ODBC is used. strErr is reset here and gets the text of each
            // exception, each ending in CRLF. The result is "" only when both tries failed.
            string strCnxStr = "";
            strErr = "";

            // use OLE DB
            if (!String.IsNullOrEmpty(strOLEDBProvider))
            {
                /* we'll try to construct the connection string using OleDbConnectionStringBuilder class
                 * or by simply concatenating strings (as a backup plan) */

                // first attempt: constructing the connection string using OleDbConnectionStringBuilder class
                try
                {
                    // The builder applies the library's own quoting to every value, which the
                    // concatenated fallback below does only for passwords.
                    OleDbConnectionStringBuilder oleDBConnectionStringBuilder = new OleDbConnectionStringBuilder();
                    if (String.Compare(strOLEDBProvider, "<default>", true /* ignore case*/) == 0)
                    {
                        // "<default>", in any case, is replaced with the SQLOLEDB provider; any
                        // other provider name is used as given.
                        oleDBConnectionStringBuilder.Provider = "SQLOLEDB";
                    }
                    else
                    {
                        oleDBConnectionStringBuilder.Provider = strOLEDBProvider;
                    }
                    // The server is added as given; an empty database name falls back to the
                    // master catalog.
                    oleDBConnectionStringBuilder.Add("Server", strSQLServer);
                    if (String.IsNullOrEmpty(strDatabase))
                    {
                        oleDBConnectionStringBuilder.Add("Initial Catalog", "master");
                    }
                    else
                    {
                        oleDBConnectionStringBuilder.Add("Initial Catalog", strDatabase);
                    }
                    if (String.IsNullOrEmpty(strLogin))
                    {
                        // An empty login switches to Windows integrated security, and the password
                        // is then not written into the string at all.
                        oleDBConnectionStringBuilder.Add("Integrated Security", "SSPI");
                    }
                    else
                    {
                        oleDBConnectionStringBuilder.Add("User ID", strLogin);
                        oleDBConnectionStringBuilder.Add("Password", strPassword);
                    }

                    strCnxStr = oleDBConnectionStringBuilder.ConnectionString;

                    // Both the builder form and the concatenated form end with ';'.
                    if (!strCnxStr.EndsWith(";"))
                    {
                        // this is a bug in the connection string builder, was fixed by MS in .net 4.0
                        strCnxStr = strCnxStr + ";";
                    }
                }
                catch (Exception e)
                {
                    // invalidate the connection string and silently retry with second approach
                    strCnxStr = "";
                    // Exception text is kept in strErr so the caller can log it even if the
                    // fallback below succeeds.
                    strErr = strErr + e.ToString() + "\r\n";
                }

                // second attempt: concatenating the connection string
                if (String.IsNullOrEmpty(strCnxStr))
                {
                    // The builder string is never empty once a ';' has been added, so this
                    // fallback runs only after the builder threw.
                    try
                    {
                        StringBuilder strCnxStrbldr = new StringBuilder();
                        if (String.Compare(strOLEDBProvider, "<default>", true /* ignore case*/) == 0)
                        {
                            strCnxStrbldr.Append("Provider=SQLOLEDB;");
                        }
                        else
                        {
                            // In this fallback the provider, server, database and login are pasted
                            // in exactly as given; only the password gets quoting.
                            strCnxStrbldr.Append("Provider=" + strOLEDBProvider + ";");
                        }
                        strCnxStrbldr.Append("Server=" + strSQLServer + ";");
                        if (String.IsNullOrEmpty(strDatabase))
                        {
                            strCnxStrbldr.Append("Initial Catalog=master;");
                        }
                        else
                        {
                            strCnxStrbldr.Append("Initial Catalog=" + strDatabase + ";");
                        }
                        if (String.IsNullOrEmpty(strLogin))
                        {
                            strCnxStrbldr.Append("Integrated Security=SSPI;");
                        }
                        else
                        {
                            strCnxStrbldr.Append("User ID=" + strLogin + ";");
                            // A password without ';' is written as is, so pa"ss gives
                            // Password=pa"ss;. With a ';' it is wrapped in double quotes and inner
                            // double quotes are doubled, so a;b"c gives Password="a;b""c";.
                            if (!strPassword.Contains(";"))
                            {
                                // no escaping needed, just use the password as is
                                strCnxStrbldr.Append("Password=" + strPassword + ";");
                            }
                            else
                            {
                                // escape the password value
                                string strEscapedPassword = strPassword.Replace("\"", "\"\"");
                                strCnxStrbldr.Append("Password=\"" + strEscapedPassword + "\";");
                            }
                        }

                        strCnxStr = strCnxStrbldr.ToString();
                    }
                    catch (Exception e)
                    {
                        // invalidate the connection string and log error, nothing else to do
                        strCnxStr = "";
                        strErr = strErr + e.ToString() + "\r\n";
                    }
                }

                // The OLE DB branch returns here, so the ODBC code below runs only when no
                // provider was given.
                return strCnxStr;
            }
            else // assume ODBC connection
            {
                /* we'll try to construct the connection string using OdbcConnectionStringBuilder class
                 * or by simply concatenating strings (as a backup plan) */

                // first attempt: constructing the connection string using OdbcConnectionStringBuilder class
                try
                {
                    OdbcConnectionStringBuilder odbcConnectionStringBuilder = new OdbcConnectionStringBuilder();
                    // An empty driver name or "<default>", in any case, selects the "SQL Server"
                    // ODBC driver.
                    if (String.IsNullOrEmpty(strODBCDriver) || (String.Compare(strODBCDriver, "<default>", true /* ignore case*/) == 0))
                    {
                        odbcConnectionStringBuilder.Driver = "SQL Server";
                    }
                    else
                    {
                        odbcConnectionStringBuilder.Driver = strODBCDriver;
                    }
                    odbcConnectionStringBuilder.Add("Server", strSQLServer);
                    if (String.IsNullOrEmpty(strDatabase))
                    {
                        odbcConnectionStringBuilder.Add("Database", "master");
                    }
                    else
                    {
                        odbcConnectionStringBuilder.Add("Database", strDatabase);
                    }
                    if (String.IsNullOrEmpty(strLogin))
                    {
                        // trusted_connection=Yes uses Windows authentication; with a login it is
                        // set to No and Uid/Pwd carry the credentials.
                        odbcConnectionStringBuilder.Add("trusted_connection", "Yes");
                    }
                    else
                    {
                        odbcConnectionStringBuilder.Add("trusted_connection", "No");
                        odbcConnectionStringBuilder.Add("Uid", strLogin);
                        odbcConnectionStringBuilder.Add("Pwd", strPassword);
                    }

                    strCnxStr = odbcConnectionStringBuilder.ConnectionString;

                    if (!strCnxStr.EndsWith(";"))
                    {
                        // this is a bug in the connection string builder, was fixed by MS in .net 4.0
                        strCnxStr = strCnxStr + ";";
                    }
                }
                catch (Exception e)
                {
                    // invalidate the connection string and silently retry with second approach
                    strCnxStr = "";
                    strErr = strErr + e.ToString() + "\r\n";
                }

                // second attempt: concatenating the connection string
                if (String.IsNullOrEmpty(strCnxStr))
                {
                    try
                    {
                        StringBuilder strCnxStrbldr = new StringBuilder();
                        // This comparison also ignores case, so the fallback picks the same driver
                        // as the builder attempt.
                        if (String.IsNullOrEmpty(strODBCDriver) || (String.Compare(strODBCDriver, "<default>", true) == 0))
                        {
                            strCnxStrbldr.Append("Driver=SQL Server;");
                        }
                        else
                        {
                            strCnxStrbldr.Append("Driver=" + strODBCDriver + ";");
                        }
                        strCnxStrbldr.Append("Server=" + strSQLServer + ";");
                        if (String.IsNullOrEmpty(strDatabase))
                        {
                            strCnxStrbldr.Append("Database=master;");
                        }
                        else
                        {
                            strCnxStrbldr.Append("Database=" + strDatabase + ";");
                        }
                        if (String.IsNullOrEmpty(strLogin))
                        {
                            strCnxStrbldr.Append("trusted_connection=yes;");
                        }
                        else
                        {
                            strCnxStrbldr.Append("trusted_connection=no;");
                            strCnxStrbldr.Append("Uid=" + strLogin + ";");
                            // ODBC quotes values in braces, so a password with ';' is wrapped in {
                            // } and every '}' inside is doubled: a;b}c gives Pwd={a;b}}c};.
                            if (!strPassword.Contains(";"))
                            {
                                // no escaping needed, just use the password as is
                                strCnxStrbldr.Append("Pwd=" + strPassword + ";");
                            }
                            else
                            {
                                // escape the password value
                                string strEscapedPassword = strPassword.Replace("}", "}}");
                                strCnxStrbldr.Append("Pwd={" + strEscapedPassword + "};");
                            }
                        }

                        strCnxStr = strCnxStrbldr.ToString();
                    }
                    catch (Exception e)
                    {
                        // invalidate the connection string and log error, nothing else to do
                        strCnxStr = "";
                        strErr = strErr + e.ToString() + "\r\n";
                    }
                }
            }

            // This is "" when both ODBC tries failed, and strErr then holds two exception texts.
            return strCnxStr;
        }

        /* get local domain SID string. Get it from registry if the caller does not know. */
        private string Helper_GetLocalDomainSID(ref string strError)
        {
            // Finds the machine's domain SID prefix by looking through user profile keys in the
            // registry. It returns the prefix when one is found, "" when none is found or an
            // exception occurs, and null when the key cannot be opened; callers test with
            // IsNullOrEmpty, so null and "" both mean failure.
            string strDomainSID = "";

            try
            {
                string strRegKeyName = "SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\ProfileList";
                // Opens the ProfileList key under HKEY_LOCAL_MACHINE read-only; nothing is written
                // to the registry.
                Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strRegKeyName, false);
                if (regKey == null)
                {
                    strError = "Failed to open registry key '" + strRegKeyName + "'.";
                    return null;
                }

                foreach (string strSubKeyName in regKey.GetSubKeyNames())
                {
                    // The first subkey, in registry enumeration order, whose name has this prefix
                    // and this suffix is taken, and the loop stops there.
                    if (strSubKeyName.StartsWith("S-1-5-21-") && strSubKeyName.EndsWith("-500"))
                    {
                        // Drops the last dash-separated part: "S-1-5-21-11-22-33-500" gives
                        // "S-1-5-21-11-22-33".
                        strDomainSID = strSubKeyName.Substring(0, strSubKeyName.LastIndexOf('-'));
                        break;
                    }
                }

                if (String.IsNullOrEmpty(strDomainSID))
                {
                    strError = "Did not find local domain SID string.";
                }
            }
            catch (Exception e)
            {
                strError = "Failed to get local domain SID string: " + e.ToString();
                strDomainSID = "";
            }

            if (!String.IsNullOrEmpty(strDomainSID))
            {
                // On success strError is overwritten with an informational line, so the ref
                // parameter is a log line, not only an error.
                strError = "Local domain SID: '" + strDomainSID + "'";
            }

            return strDomainSID;
        }

        /* get localized name of a well-known Windows local account (like "Administator") */
        private string Helper_GetLocalizedWindowsAccountName(string strWinAccount, string strDomainSID, ref string strErrorMsg)
        {
            // do nothing for empty strings
            if (String.IsNullOrEmpty(strWinAccount))
            {
                // An empty account returns at once and leaves strErrorMsg exactly as the caller
                // passed it, because the reset comes below.
                return "";
            }

            string strLocalizedAccount = "";
            string strSIDError = "";
            strErrorMsg = "";

            try
            {
                // determine domain and actual account name
                string strDomain = "";
                string strAccount = "";

                // Splits on backslashes: "Guest" gives one part (account only), ".\Guest" gives
                // two parts (domain and account), and "a\b\c" gives three parts, which is rejected
                // and returns the input unchanged.
                string[] astrAcctNames = strWinAccount.Split('\\');
                if (astrAcctNames.Length == 1)
                {
                    strAccount = strWinAccount;
                }
                else if (astrAcctNames.Length == 2)
                {
                    strDomain = astrAcctNames[0];
                    strAccount = astrAcctNames[1];
                }
                else
                {
                    strErrorMsg = "Incorrect account name format.";
                    return strWinAccount;
                }

                // make sure we only localize the local accounts
                if (!String.IsNullOrEmpty(strDomain) &&
                    String.Compare(strDomain, ".", true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, "(local)", true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, "localhost", true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, "127.0.0.1", true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, System.Environment.MachineName, true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, "::1", true /*ignore case*/) != 0 &&
                    String.Compare(strDomain, "BUILTIN", true /*ignore case*/) != 0)
                {
                    // Only names with no domain or with one of the local aliases above go on to be
                    // localized; for example "CORP\Administrator" is returned exactly as given,
                    // with this message.
                    strErrorMsg = "Not a local account.";
                    return strWinAccount;
                }

                // get local domain sid
                string strCurLocalDomainSID = "";
                // With no SID from the caller, the prefix is read from the registry; a SID the
                // caller passes is used without any check and only logged.
                if (String.IsNullOrEmpty(strDomainSID))
                {
                    strCurLocalDomainSID = Helper_GetLocalDomainSID(ref strSIDError);
                }
                else
                {
                    // domain SID was passed, use it
                    strCurLocalDomainSID = strDomainSID;
                    strSIDError = "Domain SID: '" + strCurLocalDomainSID + "'";
                }

                System.Security.Principal.SecurityIdentifier domainSID = null;
                try
                {
                    // A null, empty or malformed SID string makes this constructor throw; the
                    // catch logs it and leaves domainSID null, and processing goes on rather than
                    // returning.
                    domainSID = new System.Security.Principal.SecurityIdentifier(strCurLocalDomainSID);
                }
                catch (Exception e)
                {
                    if (!String.IsNullOrEmpty(strSIDError))
                    {
                        strSIDError = strSIDError + "\r\n";
                    }
                    strSIDError = strSIDError + "Failed to initialize domain SID object: " + e.ToString();
                    domainSID = null;
                }

                // The SID log lines are added before the account lookup so they appear in the
                // output whatever happens next.
                strErrorMsg = strErrorMsg + strSIDError;

                // get well-known account SID
                System.Security.Principal.SecurityIdentifier accountSID = null;
                try
                {
                    /* binary values for WellKnownSidType come from mscorlib.dll.
                     * See http://msdn.microsoft.com/en-us/library/system.security.principal.wellknownsidtype.aspx
                     * 
                     * If the first account (ever created on the machine) is renamed, then it will show up in .NET 
                     * too) */

                    accountSID = null;
                    // Only the account part is matched, ignoring case and against exact names,
                    // some with two spellings, so "Users" and "BUILTIN\Users" resolve the same
                    // way. The names are all different, so at most one branch assigns accountSID.
                    if (String.Compare(strAccount, "Administrator", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountAdministratorSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Certificate Administrators", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Certificate Admins", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountCertAdminsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Domain Administrators", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Domain Admins", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountDomainAdminsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Domain Guests", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountDomainGuestsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Domain Users", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountDomainUsersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Enterprise Administrators", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Enterprise Admins", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountEnterpriseAdminsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Guest", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountGuestSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Kerberos", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountKrbtgtSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Policy Administrators", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Policy Admins", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountPolicyAdminsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "RAS and IAS", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountRasAndIasServersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Schema Administrators", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Schema Admins", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AccountSchemaAdminsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Anonymous", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.AnonymousSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Account Operators", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinAccountOperatorsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Administrators", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinAdministratorsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Authorization Access", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinAuthorizationAccessSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Backup Operators", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinBackupOperatorsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Guests", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinGuestsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Power Users", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinPowerUsersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Print Operators", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinPrintOperatorsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Remote Desktop Users", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinRemoteDesktopUsersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Replicator", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinReplicatorSid, domainSID);
                    }
                    if (String.Compare(strAccount, "System Operators", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinSystemOperatorsSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Users", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Creator Owner", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.CreatorOwnerSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Enterprise Controllers", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.EnterpriseControllersSid, domainSID);
                    }
                    if (String.Compare(strAccount, "LocalService", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Local Service", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.LocalServiceSid, domainSID);
                    }
                    if (String.Compare(strAccount, "LocalSystem", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Local System", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.LocalSystemSid, domainSID);
                    }
                    if (String.Compare(strAccount, "NetworkService", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Network Service", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.NetworkServiceSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Proxy", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.ProxySid, domainSID);
                    }
                    if (String.Compare(strAccount, "Service", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.ServiceSid, domainSID);
                    }
                    if (String.Compare(strAccount, "TerminalServer", true /*ignore case*/) == 0 ||
                        String.Compare(strAccount, "Terminal Server", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.TerminalServerSid, domainSID);
                    }
                    if (String.Compare(strAccount, "Everyone", true /*ignore case*/) == 0)
                    {
                        accountSID = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, domainSID);
                    }

                    // A name that is not in the list above is returned unchanged, with a note in
                    // the log.
                    if (accountSID == null)
                    {
                        if (!String.IsNullOrEmpty(strErrorMsg))
                        {
                            strErrorMsg = strErrorMsg + "\r\n";
                        }
                        strErrorMsg = strErrorMsg + "'" + strAccount + "' is not a well-known account.";
                        return strWinAccount;
                    }
                }
                catch (Exception e)
                {
                    if (!String.IsNullOrEmpty(strErrorMsg))
                    {
                        strErrorMsg = strErrorMsg + "\r\n";
                    }
                    // Any exception while building the SID, for example from a domain SID that
                    // could not be set up, returns the input name unchanged.
                    strErrorMsg = strErrorMsg + "Failed to determine account SID: " + e.ToString();
                    return strWinAccount;
                }

                if (!String.IsNullOrEmpty(strErrorMsg))
                {
                    strErrorMsg = strErrorMsg + "\r\n";
                }
                // The SID string is logged before translation, so a failed translation still shows
                // which SID was tried.
                strErrorMsg = strErrorMsg + "'" + strAccount + "' SID: '" + accountSID.ToString() + "'";

                // translate to localized name
                try
                {
                    // Asks Windows for the account name of the SID; this is the name the system
                    // itself reports, such as a translated administrator name on a non-English
                    // install. Any failure returns the input unchanged.
                    strLocalizedAccount = ((System.Security.Principal.NTAccount)(accountSID.Translate(typeof(System.Security.Principal.NTAccount)))).ToString();
                }
                catch (Exception e)
                {
                    if (!String.IsNullOrEmpty(strErrorMsg))
                    {
                        strErrorMsg = strErrorMsg + "\r\n";
                    }
                    strErrorMsg = strErrorMsg + "Failed to get localized name from SID: " + e.ToString();
                    return strWinAccount;
                }

                if (!String.IsNullOrEmpty(strErrorMsg))
                {
                    strErrorMsg = strErrorMsg + "\r\n";
                }
                strErrorMsg = strErrorMsg + "Localized name: '" + strLocalizedAccount + "'";
            }
            catch (Exception e)
            {
                if (!String.IsNullOrEmpty(strErrorMsg))
                {
                    strErrorMsg = strErrorMsg + "\r\n";
                }
                strErrorMsg = strErrorMsg + "Failed to determine localized account name: " + e.ToString();
                return strWinAccount;
            }

            // An empty translation also falls back to the caller's name, so the method never
            // returns "" for a non-empty input.
            if (String.IsNullOrEmpty(strLocalizedAccount))
            {
                // we failed to determine localized name, so give them the account that was passed in
                return strWinAccount;
            }

            return strLocalizedAccount;
        }


        /*********************/
        /*  PUBLIC METHODS   */
        /*********************/

        /* construct connection string */
        public int ConstructConnectionString(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDatabase, string strLogin, string strPassword, ref string strCnxStr, ref string strErrorMsg)
        {
            // Cleans every argument and hands them to the builder helper. The helper resets
            // strErrorMsg, so any earlier text in it is lost; on failure strCnxStr is "" and the
            // helper's exception text is left in strErrorMsg.
            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDatabase = Helper_FixInstallShieldString(strDatabase);
            string strFixedLogin = Helper_FixInstallShieldString(strLogin);
            string strFixedPassword = Helper_FixInstallShieldString(strPassword);

            strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDatabase, strFixedLogin, strFixedPassword, ref strErrorMsg);
            if (String.IsNullOrEmpty(strCnxStr))
            {
                // 1 means no connection string could be built; 0 means strCnxStr is ready to use.
                return 1;
            }
            return 0;
        }

        /* execute SQL command */
        public int SQLExecuteNonQuery(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDB, string strCnxUser, string strCnxPassword, string strCommand, int iCmdTimeout, /* out */ ref int iNumberOfRowsAffected, ref string strErrorMsg)
        {
            // Runs one statement that returns no result set. It returns 0 on success, 1 if no
            // connection string could be built, 2 if the OLE DB path threw and 3 if the ODBC path
            // threw. On failure iNumberOfRowsAffected keeps the caller's value.
            int iRetVal;

            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDB = Helper_FixInstallShieldString(strDB);
            string strFixedCnxUser = Helper_FixInstallShieldString(strCnxUser);
            string strFixedCnxPassword = Helper_FixInstallShieldString(strCnxPassword);
            string strFixedCommand = Helper_FixInstallShieldString(strCommand);

            // With neither a provider nor a driver, the ODBC "SQL Server" driver is named here, so
            // the branch below takes the ODBC path.
            if (String.IsNullOrEmpty(strFixedOLEDBProvider) && String.IsNullOrEmpty(strFixedODBCDriver))
            {
                strFixedODBCDriver = "SQL Server";
            }

            string strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDB, strFixedCnxUser, strFixedCnxPassword, ref strErrorMsg);
            if (String.IsNullOrEmpty(strCnxStr))
            {
                // The helper's exception text gets this prefix so the caller can see which step
                // failed.
                strErrorMsg = "Failed to construct database connnection string: " + strErrorMsg;
                return 1;
            }

            if (!String.IsNullOrEmpty(strFixedOLEDBProvider))
            {
                // use OLE DB
                try
                {
                    // A new connection and command are made for each call; iCmdTimeout sets the
                    // command timeout in seconds.
                    OleDbConnection oleDBConn = new OleDbConnection(strCnxStr);
                    OleDbCommand oleDBCmd = new OleDbCommand(strFixedCommand, oleDBConn);
                    oleDBCmd.CommandTimeout = iCmdTimeout;
                    oleDBConn.Open();
                    iRetVal = oleDBCmd.ExecuteNonQuery();
                    // This is the count ADO.NET reports, which is -1 for statements that do not
                    // report a row count, such as DDL.
                    iNumberOfRowsAffected = iRetVal;
                    oleDBConn.Close();
                }
                catch (Exception e)
                {
                    // The message replaces any helper text rather than adding to it.
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return 2;
                }

                // On success strErrorMsg holds this success line, not an error.
                strErrorMsg = "Sql command successfully executed. Number of rows affected: " + iNumberOfRowsAffected;
                return 0;  // success
            }
            else // assume ODBC connection
            {

                try
                {
                    OdbcConnection odbcConn = new OdbcConnection(strCnxStr);
                    OdbcCommand odbcCmd = new OdbcCommand(strFixedCommand, odbcConn);
                    odbcCmd.CommandTimeout = iCmdTimeout;
                    odbcConn.Open();
                    iRetVal = odbcCmd.ExecuteNonQuery();
                    iNumberOfRowsAffected = iRetVal;
                    odbcConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    // The separate code 3 tells the caller that the failure happened on the ODBC
                    // path.
                    return 3;
                }

                strErrorMsg = "Sql command successfully executed. Number of rows affected: " + iNumberOfRowsAffected;
                return 0;  // success
            }
        }


        /* execute SQL command that substitutes a replacement token with a localized Windows account */
        public int SQLExecuteNonQueryWithLocalizedAccName(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDB, string strCnxUser, string strCnxPassword, string strCommand, string strWindowsAccountReplToken, string strWindowsAccount, int iCmdTimeout, /* out */ ref int iNumberOfRowsAffected, ref string strErrorMsg)
        {
            // Only the command, token and account are cleaned here; the connection arguments go on
            // raw to SQLExecuteNonQuery, which cleans them itself.
            string strFixedCommand = Helper_FixInstallShieldString(strCommand);
            string strFixedWindowsAccountReplToken = Helper_FixInstallShieldString(strWindowsAccountReplToken);
            string strFixedWindowsAccount = Helper_FixInstallShieldString(strWindowsAccount);
            strErrorMsg = "";

            // check input data
            if (String.IsNullOrEmpty(strFixedCommand))
            {
                strErrorMsg = "SQL command is not specified.";
                // These input checks return 1, the same value SQLExecuteNonQuery uses when no
                // connection string could be built.
                return 1;
            }
            if (String.IsNullOrEmpty(strFixedWindowsAccountReplToken))
            {
                strErrorMsg = "Replacement token is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strFixedWindowsAccount))
            {
                strErrorMsg = "Windows account is not specified.";
                return 1;
            }

            // determine well-known account name
            string strError2 = "";
            // Passing "" as the domain SID makes the helper read the local domain SID from the
            // registry.
            string strLocalizedAccountName = Helper_GetLocalizedWindowsAccountName(strFixedWindowsAccount, "", ref strError2);
            // The localization log is kept and a line break added, so the final strErrorMsg reads
            // as several log lines.
            strErrorMsg = strErrorMsg + strError2 + "\r\n";

            // if the account does not contain domain name, add local machine name
            string[] astrLocalizedAccountNameCmpts = strLocalizedAccountName.Split('\\');
            // A name with no backslash, such as an untranslated "Administrator", becomes
            // MachineName plus "\" plus the name. If MachineName throws, the empty catch leaves
            // the name without a domain.
            if (astrLocalizedAccountNameCmpts.Length == 1)
            {
                // add local machine name
                try
                {
                    strLocalizedAccountName = System.Environment.MachineName + "\\" + strLocalizedAccountName;
                }
                catch
                {
                }
            }

            // substitute account name
            string strSqlCommandToExecute = strFixedCommand.Replace(strFixedWindowsAccountReplToken, strLocalizedAccountName);
            // Every exact, case-sensitive occurrence of the token in the command was replaced with
            // the account name as is, and the final command is logged before it runs.
            strErrorMsg = strErrorMsg + "Executing: " + strSqlCommandToExecute + "\r\n";

            // execute command
            string strError3 = "";
            // The return code from SQLExecuteNonQuery is passed through unchanged, and its message
            // is added after the log lines above.
            int iSqlExecRes = SQLExecuteNonQuery(strOLEDBProvider, strODBCDriver, strSQLServer, strDB, strCnxUser, strCnxPassword, strSqlCommandToExecute, iCmdTimeout, ref iNumberOfRowsAffected, ref strError3);
            strErrorMsg = strErrorMsg + strError3;
            return iSqlExecRes;
        }

        /* execute SQL command and get result (return all data values separated by 'strRowSeparator' characters) */
        public int SQLQueryGetTwoFieldData(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDB, string strCnxUser, string strCnxPassword, string strCommand, int iCmdTimeout, string strRowSeparator, string strFieldSeparator, ref string strData, ref string strErrorMsg)
        {
            // Reads a two-column result into one string, joining the columns with the field
            // separator and the rows with the row separator. It returns -1 on failure, 0 when the
            // query ran but returned no columns or no rows, and 1 when data was read.
            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDB = Helper_FixInstallShieldString(strDB);
            string strFixedCnxUser = Helper_FixInstallShieldString(strCnxUser);
            string strFixedCnxPassword = Helper_FixInstallShieldString(strCnxPassword);
            string strFixedCommand = Helper_FixInstallShieldString(strCommand);
            string strFixedRowSeparator = Helper_FixInstallShieldString(strRowSeparator);
            string strFixedFieldSeparator = Helper_FixInstallShieldString(strFieldSeparator);

            // Both outputs are cleared first, so on any failure strData is "".
            strData = "";
            strErrorMsg = "";

            if (String.IsNullOrEmpty(strFixedSQLServer))
            {
                strErrorMsg = "SQL Server was not specified.";
                // Unlike SQLExecuteNonQuery, failures here return -1, because 0 and 1 report
                // whether data came back.
                return -1;  // failed
            }

            if (String.IsNullOrEmpty(strFixedCommand))
            {
                strErrorMsg = "SQL command was not specified.";
                return -1;  // failed
            }

            if (String.IsNullOrEmpty(strFixedOLEDBProvider) && String.IsNullOrEmpty(strFixedODBCDriver))
            {
                strFixedODBCDriver = "SQL Server";
            }

            // Default separators: CRLF between rows and '|' between the two fields.
            if (String.IsNullOrEmpty(strFixedRowSeparator))
            {
                strFixedRowSeparator = "\r\n";
            }

            if (String.IsNullOrEmpty(strFixedFieldSeparator))
            {
                strFixedFieldSeparator = "|";
            }

            // The helper resets strErrorMsg; the inputs were already checked above, so this is the
            // first text it can hold.
            string strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDB, strFixedCnxUser, strFixedCnxPassword, ref strErrorMsg);
            if (String.IsNullOrEmpty(strCnxStr))
            {
                strErrorMsg = "Failed to construct database connnection string: " + strErrorMsg;
                return -1;  // failed
            }


            if (!String.IsNullOrEmpty(strFixedOLEDBProvider))
            {
                // use OLE DB
                try
                {
                    OleDbConnection oleDBConn = new OleDbConnection(strCnxStr);
                    OleDbCommand oleDBCmd = new OleDbCommand(strFixedCommand, oleDBConn);
                    oleDBCmd.CommandTimeout = iCmdTimeout;
                    oleDBConn.Open();

                    OleDbDataReader oleDBReader = oleDBCmd.ExecuteReader();
                    // A field count of 0 means the statement produced no result set at all, which
                    // is reported as an empty read, not as an error.
                    if (oleDBReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    // This warning stays in strErrorMsg only if the result turns out to have no
                    // rows; the success path below clears strErrorMsg.
                    if (oleDBReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    // HasRows is checked before Read so an empty result returns 0 without starting
                    // the loop.
                    if (!oleDBReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    StringBuilder strRetVal = new StringBuilder();
                    while (oleDBReader.Read())
                    {
                        string strField1 = "";
                        // Columns 0 and 1 are both read, so a single-column result throws on index
                        // 1 and ends in the -1 failure path.
                        object objData1 = oleDBReader.GetValue(0);

                        if (objData1 != null)
                        {
                            strField1 = objData1.ToString();
                        }
                        // A SQL NULL comes back as DBNull, whose ToString is "", so both NULL and
                        // an empty string show as "NULL": a row (7, NULL) gives "7|NULL".
                        if (strField1.Length == 0)
                        {
                            strField1 = "NULL";
                        }

                        string strField2 = "";
                        object objData2 = oleDBReader.GetValue(1);
                        if (objData2 != null)
                        {
                            strField2 = objData2.ToString();
                        }
                        if (strField2.Length == 0)
                        {
                            strField2 = "NULL";
                        }

                        // The separator goes only between rows, so rows (a,b) and (c,d) give
                        // "a|b\r\nc|d" with the defaults.
                        if (strRetVal.Length > 0)
                        {
                            strRetVal.Append(strFixedRowSeparator);
                        }

                        strRetVal.AppendFormat("{0}{1}{2}", strField1, strFixedFieldSeparator, strField2);
                    }

                    // The reader and connection are closed only after the whole result has been
                    // copied into strData.
                    strData = strRetVal.ToString();
                    oleDBReader.Close();
                    oleDBConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                // Success clears any warning set above, so strErrorMsg is "" whenever 1 is
                // returned.
                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output
            }
            else // assume ODBC connection
            {
                try
                {
                    // The ODBC path mirrors the OLE DB path above step for step: the same checks,
                    // the same "NULL" text and the same return codes.
                    OdbcConnection odbcConn = new OdbcConnection(strCnxStr);
                    OdbcCommand odbcCmd = new OdbcCommand(strFixedCommand, odbcConn);
                    odbcCmd.CommandTimeout = iCmdTimeout;
                    odbcConn.Open();

                    OdbcDataReader odbcReader = odbcCmd.ExecuteReader();
                    if (odbcReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (odbcReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    if (!odbcReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    StringBuilder strRetVal = new StringBuilder();
                    while (odbcReader.Read())
                    {
                        string strField1 = "";
                        object objData1 = odbcReader.GetValue(0);

                        if (objData1 != null)
                        {
                            strField1 = objData1.ToString();
                        }
                        if (strField1.Length == 0)
                        {
                            strField1 = "NULL";
                        }

                        string strField2 = "";
                        object objData2 = odbcReader.GetValue(1);
                        if (objData2 != null)
                        {
                            strField2 = objData2.ToString();
                        }
                        if (strField2.Length == 0)
                        {
                            strField2 = "NULL";
                        }

                        if (strRetVal.Length > 0)
                        {
                            strRetVal.Append(strFixedRowSeparator);
                        }

                        strRetVal.AppendFormat("{0}{1}{2}", strField1, strFixedFieldSeparator, strField2);
                    }

                    strData = strRetVal.ToString();
                    odbcReader.Close();
                    odbcConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output
            }
        }


        /* execute SQL command and get result (return all data values separated by 'RowSeparator' characters) */
        public int SQLQueryGetOneFieldData(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDB, string strCnxUser, string strCnxPassword, string strCommand, int iCmdTimeout, string strRowSeparator, ref string strData, ref string strErrorMsg)
        {
            // Reads the first column of every row into one string joined by the row separator. It
            // returns -1 on failure, 0 when nothing came back and 1 when data was read; the login
            // methods use it with a '|' separator and then split on '|'.
            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDB = Helper_FixInstallShieldString(strDB);
            string strFixedCnxUser = Helper_FixInstallShieldString(strCnxUser);
            string strFixedCnxPassword = Helper_FixInstallShieldString(strCnxPassword);
            string strFixedCommand = Helper_FixInstallShieldString(strCommand);
            string strFixedRowSeparator = Helper_FixInstallShieldString(strRowSeparator);

            // Outputs are cleared before any check, so every early return leaves strData empty.
            strData = "";
            strErrorMsg = "";

            if (String.IsNullOrEmpty(strFixedSQLServer))
            {
                strErrorMsg = "SQL Server was not specified.";
                return -1;  // failed
            }

            if (String.IsNullOrEmpty(strFixedCommand))
            {
                strErrorMsg = "SQL command was not specified.";
                return -1;  // failed
            }

            if (String.IsNullOrEmpty(strFixedOLEDBProvider) && String.IsNullOrEmpty(strFixedODBCDriver))
            {
                strFixedODBCDriver = "SQL Server";
            }

            // The default row separator is CRLF; there is no field separator because only column 0
            // is read.
            if (String.IsNullOrEmpty(strFixedRowSeparator))
            {
                strFixedRowSeparator = "\r\n";
            }

            string strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDB, strFixedCnxUser, strFixedCnxPassword, ref strErrorMsg);
            if (String.IsNullOrEmpty(strCnxStr))
            {
                strErrorMsg = "Failed to construct database connnection string: " + strErrorMsg;
                return -1;  // failed
            }

            if (!String.IsNullOrEmpty(strFixedOLEDBProvider))
            {
                // use OLE DB
                try
                {
                    OleDbConnection oleDBConn = new OleDbConnection(strCnxStr);
                    OleDbCommand oleDBCmd = new OleDbCommand(strFixedCommand, oleDBConn);
                    oleDBCmd.CommandTimeout = iCmdTimeout;
                    oleDBConn.Open();

                    OleDbDataReader oleDBReader = oleDBCmd.ExecuteReader();
                    // The no-columns and no-rows checks return 0, exactly as in the two-field
                    // reader.
                    if (oleDBReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (oleDBReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    if (!oleDBReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    StringBuilder strRetVal = new StringBuilder();
                    while (oleDBReader.Read())
                    {
                        // "<null>" is used only if GetValue returns a null reference; a SQL NULL
                        // arrives as DBNull, whose text is "", so rows "a", NULL, "b" with "|"
                        // give "a||b".
                        string strData1 = "<null>";
                        object objData1 = oleDBReader.GetValue(0);

                        if (objData1 != null)
                        {
                            strData1 = objData1.ToString();
                        }

                        // The separator is added only once something is in the builder.
                        if (strRetVal.Length > 0)
                        {
                            strRetVal.Append(strFixedRowSeparator);
                        }
                        strRetVal.Append(strData1);
                    }

                    strData = strRetVal.ToString();
                    oleDBReader.Close();
                    oleDBConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output
            }
            else // assume ODBC connection
            {
                try
                {
                    OdbcConnection odbcConn = new OdbcConnection(strCnxStr);
                    OdbcCommand odbcCmd = new OdbcCommand(strFixedCommand, odbcConn);
                    odbcCmd.CommandTimeout = iCmdTimeout;
                    odbcConn.Open();

                    OdbcDataReader odbcReader = odbcCmd.ExecuteReader();
                    if (odbcReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (odbcReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    if (!odbcReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    StringBuilder strRetVal = new StringBuilder();
                    while (odbcReader.Read())
                    {
                        // The ODBC path treats each value the same way as the OLE DB path.
                        string strData1 = "<null>";
                        object objData1 = odbcReader.GetValue(0);

                        if (objData1 != null)
                        {
                            strData1 = objData1.ToString();
                        }

                        if (strRetVal.Length > 0)
                        {
                            strRetVal.Append(strFixedRowSeparator);
                        }
                        strRetVal.Append(strData1);
                    }

                    strData = strRetVal.ToString();
                    odbcReader.Close();
                    odbcConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output
            }
        }

        /* execute SQL command and get result (return the value from first field located in the first row of the result set) */
        public int SQLQueryGetOneDatum(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDB, string strCnxUser, string strCnxPassword, string strCommand, int iCmdTimeout, /* out */ ref string strDatum, ref string strErrorMsg)
        {
            // Returns the first column of the first row in strDatum: 1 when a value was read, 0
            // when there were no columns or no rows, -1 on failure. Unlike its siblings it does
            // not check the server or command first, so an empty command fails only when it runs.
            // strDatum is written only when a row is read.
            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDB = Helper_FixInstallShieldString(strDB);
            string strFixedCnxUser = Helper_FixInstallShieldString(strCnxUser);
            string strFixedCnxPassword = Helper_FixInstallShieldString(strCnxPassword);
            string strFixedCommand = Helper_FixInstallShieldString(strCommand);

            if (String.IsNullOrEmpty(strFixedOLEDBProvider) && String.IsNullOrEmpty(strFixedODBCDriver))
            {
                strFixedODBCDriver = "SQL Server";
            }

            string strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDB, strFixedCnxUser, strFixedCnxPassword, ref strErrorMsg);
            if (String.IsNullOrEmpty(strCnxStr))
            {
                strErrorMsg = "Failed to construct database connnection string: " + strErrorMsg;
                return -1; // failed
            }

            if (!String.IsNullOrEmpty(strFixedOLEDBProvider))
            {
                // use OLE DB
                try
                {
                    OleDbConnection oleDBConn = new OleDbConnection(strCnxStr);
                    OleDbCommand oleDBCmd = new OleDbCommand(strFixedCommand, oleDBConn);
                    oleDBCmd.CommandTimeout = iCmdTimeout;
                    oleDBConn.Open();

                    OleDbDataReader oleDBReader = oleDBCmd.ExecuteReader();
                    if (oleDBReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (oleDBReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    if (!oleDBReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        oleDBReader.Close();
                        oleDBConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    // HasRows was already true, so a false Read here is reported as a failure
                    // rather than as an empty result.
                    if (!oleDBReader.Read())
                    {
                        strErrorMsg = "Could not read from the result set.";
                        return -1;  // failed
                    }

                    // Rows after the first and columns after the first are ignored; a SQL NULL
                    // comes back as DBNull and gives "".
                    object objDatum = oleDBReader.GetValue(0);
                    if (objDatum == null)
                    {
                        strDatum = "<null>";
                    }
                    else
                    {
                        strDatum = objDatum.ToString();
                    }

                    oleDBReader.Close();
                    oleDBConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output

            }
            else // assume ODBC connection
            {
                try
                {
                    // The ODBC path uses the same checks and return codes as the OLE DB path.
                    OdbcConnection odbcConn = new OdbcConnection(strCnxStr);
                    OdbcCommand odbcCmd = new OdbcCommand(strFixedCommand, odbcConn);
                    odbcCmd.CommandTimeout = iCmdTimeout;
                    odbcConn.Open();

                    OdbcDataReader odbcReader = odbcCmd.ExecuteReader();
                    if (odbcReader.FieldCount <= 0)
                    {
                        strErrorMsg = "SQL Server did not return any data (field count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (odbcReader.FieldCount > 1)
                    {
                        strErrorMsg = "Warning: sql query produced multiple-field result set.";
                    }

                    if (!odbcReader.HasRows)
                    {
                        strErrorMsg = "SQL Server did not return any data (row count is 0).";
                        odbcReader.Close();
                        odbcConn.Close();
                        return 0; // read was successfull but result set is empty
                    }

                    if (!odbcReader.Read())
                    {
                        strErrorMsg = "Could not read from the result set.";
                        return -1;  // failed
                    }

                    object objDatum = odbcReader.GetValue(0);
                    if (objDatum == null)
                    {
                        strDatum = "<null>";
                    }
                    else
                    {
                        strDatum = objDatum.ToString();
                    }

                    odbcReader.Close();
                    odbcConn.Close();
                }
                catch (Exception e)
                {
                    strErrorMsg = "Exception occurred: " + e.ToString();
                    return -1;  // failed
                }

                strErrorMsg = "";
                return 1;  // read was successfull and there is some data in the output

            }
        }

        /* check if the SQL login already exists */
        public int SQLServerLoginExists(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strCnxUser, string strCnxPassword, string strLogin, long lLoginType, /* out */ ref string strErrorMsg)
        {
            // Reports whether a server login exists: 1 if it does, 0 if it does not, -1 if no
            // login name was given or an exception occurred. An empty name returns before
            // strErrorMsg is reset, so it holds only the error.
            string strFixedLogin = Helper_FixInstallShieldString(strLogin);
            if (String.IsNullOrEmpty(strFixedLogin))
            {
                strErrorMsg = "Login name was not specified.";
                return -1;  // failed
            }

            // Any type other than 2 (Windows) is treated as 1 (SQL login).
            if (lLoginType != 2)
            {
                // if it's not 2, then default to SQL login/password (type=1)
                lLoginType = 1;
            }

            strErrorMsg = "";
            try
            {
                // if this is a Windows login, find localized name of the well-known accounts (eg. if this 
                // is a French version of Windows, convert "Administrator" to "Administrateur")
                if (lLoginType == 2)
                {
                    string strError2 = "";
                    // For Windows logins the well-known name is translated first, since the server
                    // stores the translated name.
                    string strLocalizedLogin = Helper_GetLocalizedWindowsAccountName(strFixedLogin, "", ref strError2);
                    strErrorMsg = strErrorMsg + strError2 + "\r\n";

                    // if the account does not contain domain name, add local machine name
                    string[] astrLocalizedLoginCmpts = strLocalizedLogin.Split('\\');
                    // The server lists Windows logins as domain\name, so a bare name gets the
                    // machine name in front: "Administrator" becomes MachineName plus
                    // "\Administrator".
                    if (astrLocalizedLoginCmpts.Length == 1)
                    {
                        try
                        {
                            strLocalizedLogin = System.Environment.MachineName + "\\" + strLocalizedLogin;
                        }
                        catch
                        {
                        }
                    }
                    // use localized name for comparison
                    strFixedLogin = strLocalizedLogin;
                }

                // Type 'S' selects SQL logins; 'U' or 'G' selects Windows users and groups.
                string strCommand = "SELECT name FROM sys.server_principals";
                if (lLoginType == 1)
                    strCommand += " WHERE type = 'S'";
                else if (lLoginType == 2)
                    strCommand += " WHERE type = 'U' OR type = 'G'";

                string strData = "";
                string strError = "";

                // Raw arguments are passed; the callee cleans them. The query always runs against
                // master with a 15 second timeout, and rows are joined with the same '|' that the
                // Split below uses.
                int iRes = SQLQueryGetOneFieldData(strOLEDBProvider, strODBCDriver, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 15, "|", ref strData, ref strError);

                // Any other result, whether an error or no rows, falls through to the "does not
                // exist" answer below; the callee's strError text is not kept.
                if (iRes == 1)
                {
                    // The list of logins is logged only while it is under 1024 characters; the
                    // check below runs either way.
                    if (strData.Length < 1024) // we don't want to flood the log file
                    {
                        if (lLoginType == 1)
                            strErrorMsg = strErrorMsg + "Existing logins (type: SQL): '" + strData + "'\r\n";
                        else if (lLoginType == 2)
                            strErrorMsg = strErrorMsg + "Existing logins (type: Windows): '" + strData + "'\r\n";
                        else
                            strErrorMsg = strErrorMsg + "Existing logins (type: all): '" + strData + "'\r\n";
                    }

                    string[] astrExitingLogins = strData.Split('|');
                    foreach (string strExistingLogin in astrExitingLogins)
                    {
                        // Exact match ignoring case, so "host\administrator" equals
                        // "HOST\Administrator".
                        if (String.Compare(strExistingLogin, strFixedLogin, true /*ignore case*/) == 0)
                        {
                            strErrorMsg = strErrorMsg + "Login '" + strFixedLogin + "' exists.";
                            return 1;  // the login exists
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // An exception returns -1 and keeps the log lines gathered so far.
                strErrorMsg = strErrorMsg + "Exception occurred: " + e.ToString();
                return -1;  // failed
            }

            strErrorMsg = strErrorMsg + "Login '" + strFixedLogin + "' does not exist.";

            return 0;  // the login doesn't exist
        }

        /* grant SQL login to the Windows account */
        public int SQLServerLoginGrant(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strCnxUser, string strCnxPassword, string strWindowsAccount, string strDomainSID, ref string strErrorMsg)
        {
            // Creates a Windows login on the server unless one already exists. It returns 0 on
            // success or when the login already exists, 1 when no account is given, and otherwise
            // the last SQLExecuteNonQuery code (1, 2 or 3).
            string strFixedWindowsAccount = Helper_FixInstallShieldString(strWindowsAccount);
            string strFixedDomainSID = Helper_FixInstallShieldString(strDomainSID);

            if (String.IsNullOrEmpty(strFixedWindowsAccount))
            {
                strErrorMsg = "Windows account is not specified.";
                return 1;  // failed
            }

            strErrorMsg = "";

            // if domain name is not specified, and this is a localized version of Windows, convert 
            // "Administrator" to "administrateur" (all other domains will be kept as is).
            string strError2 = "";
            // A domain SID from the caller, if any, is used instead of the registry lookup.
            string strLocalizedAccountName = Helper_GetLocalizedWindowsAccountName(strFixedWindowsAccount, strFixedDomainSID, ref strError2);
            strErrorMsg = strErrorMsg + strError2 + "\r\n";

            // if the account does not contain domain name, add local machine name
            string[] astrLocalizedAccountNameCmpts = strLocalizedAccountName.Split('\\');
            if (astrLocalizedAccountNameCmpts.Length == 1)
            {
                // add local machine name
                try
                {
                    // Same rule as elsewhere: a name with no backslash is given the machine name
                    // as its domain.
                    strLocalizedAccountName = System.Environment.MachineName + "\\" + strLocalizedAccountName;
                }
                catch
                {
                }
            }

            // check if the login is already granted
            string strCommand = "SELECT name FROM sys.server_principals WHERE type = 'U' OR type = 'G'";
            string strData = "";
            string strError = "";

            // If this check fails or returns no rows, the method goes on to CREATE LOGIN anyway;
            // the check only avoids creating a login that already exists.
            int iRes = SQLQueryGetOneFieldData(strOLEDBProvider, strODBCDriver, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 15, "|", ref strData, ref strError);
            if (iRes == 1)
            {
                string[] astrExitingLogins = strData.Split('|');
                foreach (string strExistingLogin in astrExitingLogins)
                {
                    if (String.Compare(strExistingLogin, strLocalizedAccountName, true /*ignore case*/) == 0)
                    {
                        strErrorMsg = strErrorMsg + "Login '" + strLocalizedAccountName + "' is already granted.";
                        return 0;  // success
                    }
                }
            }

            // grant the login
            strCommand = "CREATE LOGIN [" + strLocalizedAccountName.Replace("]", "]]") + "] FROM WINDOWS";
            // Inside the brackets ']' is doubled, so HOST\a]b becomes [HOST\a]]b]. The command is
            // logged before it runs.
            strErrorMsg = strErrorMsg + "SQL command: " + strCommand + "\r\n";
            int iNumberOfRows = -1;
            strError = "";

            // Runs against master with a 30 second timeout.
            int iRetVal = SQLExecuteNonQuery(strOLEDBProvider, strODBCDriver, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 30, /* out */ ref iNumberOfRows, ref strError);
            if (iRetVal == 0)
            {
                // success
                strErrorMsg = strErrorMsg + "Successfully granted SQL Server login for Windows account '" + strLocalizedAccountName + "'.";
                return 0;
            }

            strErrorMsg = strErrorMsg + "Failed to grant SQL Server login for Windows account '" + strLocalizedAccountName + "'.\r\n" + strError;

            // The retry test uses the caller's raw provider and driver strings. If either was
            // given, the command runs once more with both empty, which makes SQLExecuteNonQuery
            // use the ODBC "SQL Server" driver. If both were already empty, there is no retry.
            if (!String.IsNullOrEmpty(strOLEDBProvider) || !String.IsNullOrEmpty(strODBCDriver))
            {
                // user provided OLEDB provider or ODBC driver was not valid? try using default driver
                strErrorMsg = strErrorMsg + "\r\nTrying again with default driver...\r\n";
                iNumberOfRows = -1;
                strError = "";
                iRetVal = SQLExecuteNonQuery("" /*bad OLEDB provider*/, "" /*bad ODBCDriver*/, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 30, /* out */ ref iNumberOfRows, ref strError);
                if (iRetVal == 0)
                {
                    // success
                    strErrorMsg = strErrorMsg + "Successfully granted SQL Server login for Windows account '" + strLocalizedAccountName + "'.";
                    return 0;
                }

                // nope, still not working
                strErrorMsg = strErrorMsg + "Failed to grant SQL Server login for Windows account '" + strLocalizedAccountName + "'. " + strError;
            }

            // This is the code from the last attempt, which is the retry when one was made.
            return iRetVal;
        }

        /* Add sysadmin role to the login */
        public int SQLAddSysAdminRole(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strCnxUser, string strCnxPassword, string strWindowsAccount, string strDomainSID, ref string strErrorMsg)
        {
            // Adds the account to the sysadmin server role. It follows the same flow and return
            // codes as SQLServerLoginGrant, but there is no check for existing membership, so the
            // command runs on every call.
            string strFixedWindowsAccount = Helper_FixInstallShieldString(strWindowsAccount);
            string strFixedDomainSID = Helper_FixInstallShieldString(strDomainSID);

            if (String.IsNullOrEmpty(strFixedWindowsAccount))
            {
                strErrorMsg = "Windows account is not specified.";
                return 1;  // failed
            }

            strErrorMsg = "";

            // if domain name is not specified, and this is a localized version of Windows, convert 
            // "Administrator" to "administrateur" (all other domains will be kept as is).
            string strError2 = "";
            string strLocalizedAccountName = Helper_GetLocalizedWindowsAccountName(strFixedWindowsAccount, strFixedDomainSID, ref strError2);
            strErrorMsg = strErrorMsg + strError2 + "\r\n";

            // if the account does not contain domain name, add local machine name
            string[] astrLocalizedAccountNameCmpts = strLocalizedAccountName.Split('\\');
            if (astrLocalizedAccountNameCmpts.Length == 1)
            {
                // add local machine name
                try
                {
                    strLocalizedAccountName = System.Environment.MachineName + "\\" + strLocalizedAccountName;
                }
                catch
                {
                }
            }

            // add the sysadmin role
            string strCommand = "exec sp_addsrvrolemember N'" + strLocalizedAccountName.Replace("'", "''") + "', 'sysadmin'";
            // Inside the N'...' literal single quotes are doubled, so HOST\a'b becomes
            // N'HOST\a''b'.
            strErrorMsg = strErrorMsg + "SQL command: " + strCommand + "\r\n";
            int iNumberOfRows = -1;
            string strError = "";

            int iRetVal = SQLExecuteNonQuery(strOLEDBProvider, strODBCDriver, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 30, /* out */ ref iNumberOfRows, ref strError);
            if (iRetVal == 0)
            {
                // success
                strErrorMsg = strErrorMsg + "Successfully added SQL Server sysadmin role for Windows account '" + strLocalizedAccountName + "'.";
                return 0;
            }

            strErrorMsg = strErrorMsg + "Failed to add SQL Server sysadmin role for Windows account '" + strLocalizedAccountName + "'.\r\n" + strError;

            // Same retry with the default ODBC driver as in the login grant.
            if (!String.IsNullOrEmpty(strOLEDBProvider) || !String.IsNullOrEmpty(strODBCDriver))
            {
                // user provided OLEDB provider or ODBC driver was not valid? try using default driver
                strErrorMsg = strErrorMsg + "\r\nTrying again with default driver...\r\n";
                iNumberOfRows = -1;
                strError = "";
                iRetVal = SQLExecuteNonQuery("" /*bad OLEDB provider*/, "" /*bad ODBCDriver*/, strSQLServer, "master", strCnxUser, strCnxPassword, strCommand, 30, /* out */ ref iNumberOfRows, ref strError);
                if (iRetVal == 0)
                {
                    // success
                    strErrorMsg = strErrorMsg + "Successfully added SQL Server sysadmin role for Windows account '" + strLocalizedAccountName + "'.";
                    return 0;
                }

                // nope, still not working
                strErrorMsg = strErrorMsg + "Failed to add SQL Server sysadmin role for Windows account '" + strLocalizedAccountName + "'. " + strError;
            }

            // This is the code from the last attempt, which is the retry when one was made.
            return iRetVal;
        }

        /* import string data from Xliff file to the database */
        public int SQLImportDataFromXliff(string strOLEDBProvider, string strODBCDriver, string strSQLServer, string strDatabase, string strCnxUser, string strCnxPassword, int iLanguageID, string strXliffFile, /* out */ ref int iGroupsLoaded, /* out */ ref int iGroupsSkipped, /* out */ ref int iStringsLoaded, /* out */ ref int iStringsSkipped, ref string strErrorMsg)
        {
            // Loads translated strings from an XLIFF file into the Translation tables for one
            // language. It returns 0 on success; 1 for a missing input; 2 for read or encoding
            // errors; 3 for XML parse errors; 4 for language problems; 5 or 6 when the language
            // insert or the old-row delete fails; 7 or 8 for connection failures; 9 when no groups
            // are found; and 10 for an exception during loading.
            bool bUsingOleDb = false;      // whether we are using OleDb connection (we are using ODBC otherwise)
            bool bNewLanguage = false;

            // The cleaned copies are used for the checks and for the main connection; the language
            // query, insert and delete below pass the raw arguments, which their callees clean
            // again.
            string strFixedOLEDBProvider = Helper_FixInstallShieldString(strOLEDBProvider);
            string strFixedODBCDriver = Helper_FixInstallShieldString(strODBCDriver);
            string strFixedSQLServer = Helper_FixInstallShieldString(strSQLServer);
            string strFixedDatabase = Helper_FixInstallShieldString(strDatabase);
            string strFixedCnxUser = Helper_FixInstallShieldString(strCnxUser);
            string strFixedCnxPassword = Helper_FixInstallShieldString(strCnxPassword);
            string strFixedXliffFile = Helper_FixInstallShieldString(strXliffFile);

            string strData = "";
            string strSQL = "";

            if (String.IsNullOrEmpty(strFixedSQLServer))
            {
                strErrorMsg = "Cannot import from Xliff file: the SQL Server name is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedDatabase))
            {
                strErrorMsg = "Cannot import from Xliff file: the database name is not specified.";
                return 1;
            }

            // Language ID 0 is rejected, since it is used as a key in every table written below.
            if (iLanguageID == 0)
            {
                strErrorMsg = "Cannot import from Xliff file: language ID is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strFixedXliffFile))
            {
                strErrorMsg = "Cannot import from Xliff file: xliff file to import from is not specified.";
                return 1;
            }

            // Open Xliff file
            string strXml = "";
            string strXmlRaw = "";
            try
            {
                // Read all data from xliff file and convert it to Unicode (UTF-16 / UCS-2), since we
                // need to call load XML on strings that are encoded in Unicode
                StreamReader oRdr = new StreamReader(strFixedXliffFile, true /*detect encoding*/);
                // Passing true to StreamReader makes it detect the encoding from a byte order
                // mark; a file without one is read as UTF-8.
                strXmlRaw = oRdr.ReadToEnd();

                // Determine encoding.
                // It is possible though that the encoding specified by the file creator does not match the input file format.
                if (oRdr.CurrentEncoding.EncodingName == Encoding.UTF8.EncodingName)
                {
                    /* Microsoft.net parser always believes strXmlRaw is properly encoded, and XML files generated by 
                     * Xliff2Xml.exe have this faulty header, so we dynamically replace it with 'UTF-16'. */

                    // Convert UTF8-encoded string to Unicode
                    byte[] pUtf8String = Encoding.UTF8.GetBytes(strXmlRaw);
                    // The text is converted to UTF-16 bytes and back into a string. Only the exact
                    // text encoding="UTF-8" is then rewritten, so a lowercase "utf-8" or a
                    // single-quoted value stays as it was.
                    byte[] pUnicodeRes = Encoding.Convert(Encoding.UTF8, Encoding.Unicode, pUtf8String);
                    strXml = Encoding.Unicode.GetString(pUnicodeRes);

                    // change encoding header
                    strXml = strXml.Replace("encoding=\"UTF-8\"", "encoding = \"UTF-16\"");
                }
                else if (oRdr.CurrentEncoding.EncodingName == Encoding.Unicode.EncodingName)
                {
                    // this file is already encoded in UTF-16 (Unicode)
                    strXml = strXmlRaw;
                }
                else
                {
                    // Any other detected encoding, such as big-endian UTF-16 or UTF-32, returns 2.
                    strErrorMsg = "The specified Xliff file is not in UTF-8 or UTF-16 format.";
                    oRdr.Close();
                    return 2;
                }

                oRdr.Close();
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while reading the Xliff file: " + e.ToString();
                return 2;
            }

            // Parse what we have so far
            XmlDocument oXmlDoc;
            XmlNamespaceManager oXmlNamespaceManager;
            try
            {
                // Load xliff file
                oXmlDoc = new XmlDocument();
                // With no resolver set, external DTDs and entities are not fetched while the
                // document loads.
                oXmlDoc.XmlResolver = null;
                oXmlDoc.LoadXml(strXml);

                // Setup namespace manager, since we have a namespace prefix defined
                oXmlNamespaceManager = new XmlNamespaceManager(oXmlDoc.NameTable);
                // Every XPath below uses this prefix, so the elements must be in this exact XLIFF
                // 1.1 namespace; a file in any other namespace finds no file node and returns 4.
                oXmlNamespaceManager.AddNamespace("xliffns", "urn:oasis:names:tc:xliff:document:1.1");
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while parsing XML: " + e.ToString();
                return 3;
            }


            // Verify language
            try
            {
                // The first file element anywhere in the document gives the target language.
                XmlNode fileNode = oXmlDoc.SelectSingleNode("descendant::xliffns:file", oXmlNamespaceManager);
                if (fileNode == null)
                {
                    strErrorMsg = "The specified Xliff file does not specify target language code (did not find <file> node).";
                    return 4;
                }

                if (fileNode.Attributes["target-language"] == null)
                {
                    strErrorMsg = "The <file> node does not specify target language code. Cannot verify target language.";
                    return 4;
                }

                // strXml is reused to hold the language code; a two-letter code is doubled, so
                // "de" becomes "de-de", and longer codes stay as they are.
                strXml = fileNode.Attributes["target-language"].Value;
                if(strXml.Length == 2)
                {
                    strXml = strXml + "-" + strXml;
                }
            }
            catch (Exception e)
            {
                strErrorMsg = "Exception occurred while attempting to verify target language: " + e.ToString();
                return 4;
            }

            bNewLanguage = false;
            // The language ID is an int, so it is inserted into the SQL as a plain number.
            strSQL = "SELECT sLanguageCode FROM TranslationLanguage WHERE nTranslationLanguageID = " + iLanguageID;
            strData = "";

            // Any result other than 1, including a query error, marks the language as new. Only
            // new languages are checked against the file; for a registered language strData just
            // holds the stored code.
            if (1 != SQLQueryGetOneDatum(strOLEDBProvider, strODBCDriver, strSQLServer, strDatabase, strCnxUser, strCnxPassword, strSQL, 30, /* out */ ref strData, ref strErrorMsg))
            {
                // the specified language is not registered in sql tables yet
                bNewLanguage = true;
                // try to determine language code to the best of our abilities
                strData = Helper_GetLanguageCode(iLanguageID);
                // When no built-in code exists for the ID, the file's target language becomes the
                // code stored for the new language.
                if (strData.Length == 0)
                {
                    // we'll try to validate target language against xliff file, but there is no language code for this language
                    strData = strXml;
                }
                else
                {
                    // we know the language code of language ID specified, see if it matches the xliff file target language
                    int iComp;
                    // A two-letter known code such as "ja" is compared with the first two
                    // characters of the file code, so "ja-ja" matches. Otherwise the whole codes
                    // are compared ignoring case: a known "fr-ca" against a file "fr" (now
                    // "fr-fr") does not match and returns 4.
                    if (strData.Length == 2)
                    {
                        iComp = String.Compare(strXml, 0, strData, 0, 2, true /*ignore case*/);
                    }
                    else if (strXml.Length == 2)
                    {
                        // one language code is two letters, the other is 2-2 (eg en vs en-EN)
                        strXml = strXml + "-" + strXml;
                        iComp = String.Compare(strXml, strData, true /*ignore case*/);
                    }
                    else
                    {
                        iComp = String.Compare(strXml, strData, true /*ignore case*/);
                    }

                    if (iComp != 0)
                    {
                        strErrorMsg = "The target language code specified in the Xliff file ('" + strXml + "') does not match the language code for language ID " + iLanguageID + " ('" + strData + "').";
                        return 4;
                    }
                }
            }

            // The description is looked up from the code; it is only written for a new language.
            strSQL = Helper_GetLanguageDesc(strData);
            if (bNewLanguage)
            {
                strSQL = strSQL.Replace("'", "''");
                // Quotes are doubled in both the code and the description before they go into the
                // SQL literals.
                strData = "INSERT INTO TranslationLanguage(nTranslationLanguageID, sLanguageCode, sLanguage) VALUES(" + iLanguageID + ", '" + strData.Replace("'", "''") + "', '" + strSQL + "')";

                int iRow = 0;
                strErrorMsg = "";
                // strErrorMsg is reset first, then filled by the insert; a failure returns 5 with
                // that text.
                if (0 != SQLExecuteNonQuery(strOLEDBProvider, strODBCDriver, strSQLServer, strDatabase, strCnxUser, strCnxPassword, strData, 60, /* out */ ref iRow, ref strErrorMsg))
                {
                    strErrorMsg = "Failed to add new language to TranslationLanguage table: " + strErrorMsg;
                    return 5;
                }
            }

            // All existing strings for this language are deleted before any new ones are loaded.
            // This runs as its own statement, so if loading fails later the removed rows stay
            // gone; the failure message reports iDeletedRows.
            strData = "DELETE FROM Translation WHERE nTranslationLanguageID = " + iLanguageID;

            int iDeletedRows = 0;
            strErrorMsg = "";
            if (0 != SQLExecuteNonQuery(strOLEDBProvider, strODBCDriver, strSQLServer, strDatabase, strCnxUser, strCnxPassword, strData, 60, /* out */ ref iDeletedRows, ref strErrorMsg))
            {
                strErrorMsg = "Failed to delete existing string data: " + strErrorMsg;
                return 6;
            }

            strErrorMsg = "";

            // iStringsIdAdded counts inserted TranslationGroup rows (new page names), not strings.
            int iGroupLoaded = 0;
            int iGroupSkipped = 0;
            int iStringsIdAdded = 0;
            int iStringsLoadedCounter = 0;
            int iStringsSkippedCounter = 0;

            // Only the OLE DB trio or the ODBC trio is set, as bUsingOleDb selects; the other
            // stays null.
            OdbcConnection oODBCConn = null;
            OdbcCommand oODBCCmd = null;
            OdbcDataReader oODBCDataReader = null;

            OleDbConnection oOleDBConn = null;
            OleDbCommand oOleDBCmd = null;
            OleDbDataReader oOleDBDataReader = null;

            try
            {
                /* Connect to database */

                // first, determine connection string
                string strCnxStr = Helper_ConstructConnectionString(strFixedOLEDBProvider, strFixedODBCDriver, strFixedSQLServer, strFixedDatabase, strFixedCnxUser, strFixedCnxPassword, ref strErrorMsg);
                // Uses the cleaned arguments; a failure returns 7 before anything is opened.
                if (String.IsNullOrEmpty(strCnxStr))
                {
                    strErrorMsg = "Failed to construct database connnection string: " + strErrorMsg;
                    return 7;
                }

                // connect to database and create command
                if (!String.IsNullOrEmpty(strFixedOLEDBProvider))
                {
                    // use OLE DB
                    bUsingOleDb = true;
                    try
                    {
                        // One connection and one command serve the whole load; CommandText is
                        // changed for each statement, with a 60 second timeout.
                        oOleDBConn = new OleDbConnection(strCnxStr);
                        oOleDBConn.Open();
                        oOleDBCmd = new OleDbCommand();
                        oOleDBCmd.Connection = oOleDBConn;
                        oOleDBCmd.CommandTimeout = 60;
                    }
                    catch (Exception e)
                    {
                        strErrorMsg = "Failed to connect to database: " + e.ToString();
                        return 8;
                    }
                }
                else // assume ODBC connection
                {
                    try
                    {
                        oODBCConn = new OdbcConnection(strCnxStr);
                        oODBCConn.Open();
                        oODBCCmd = new OdbcCommand();
                        oODBCCmd.Connection = oODBCConn;
                        oODBCCmd.CommandTimeout = 60;
                    }
                    catch (Exception e)
                    {
                        strErrorMsg = "Failed to connect to database: " + e.ToString();
                        return 8;
                    }
                }

                // Get groups (ie pages)
                XmlNodeList oXmlGroupNodes = null;

                try
                {
                    // The body must be a direct child of the file element.
                    XmlNode nodeBody = oXmlDoc.SelectSingleNode("descendant::xliffns:file/xliffns:body", oXmlNamespaceManager);
                    if (nodeBody == null)
                    {
                        strErrorMsg = "Xml parsing error: the <body> node was not found.";
                        if (bUsingOleDb)
                        {
                            oOleDBConn.Close();
                        }
                        else
                        {
                            oODBCConn.Close();
                        }
                        return 9;
                    }

                    // Only group elements directly under the body are processed; both null and an
                    // empty list return 9.
                    oXmlGroupNodes = nodeBody.SelectNodes("xliffns:group", oXmlNamespaceManager);
                    if (oXmlGroupNodes == null)
                    {
                        strErrorMsg = "Xml parsing error: <group> nodes were not found.";
                        if (bUsingOleDb)
                        {
                            oOleDBConn.Close();
                        }
                        else
                        {
                            oODBCConn.Close();
                        }
                        return 9;
                    }

                    if (oXmlGroupNodes.Count == 0)
                    {
                        strErrorMsg = "Xml parsing error: <group> nodes were not found.";
                        if (bUsingOleDb)
                        {
                            oOleDBConn.Close();
                        }
                        else
                        {
                            oODBCConn.Close();
                        }
                        return 9;
                    }

                }
                catch (Exception e)
                {
                    strErrorMsg = "Failed to get group nodes from source XML: " + e.ToString();
                    if (bUsingOleDb)
                    {
                        oOleDBConn.Close();
                    }
                    else
                    {
                        oODBCConn.Close();
                    }
                    return 9;
                }

                // Each group is one page; its id attribute is the page name stored in
                // TranslationGroup.
                foreach (XmlNode oXmlGroupNode in oXmlGroupNodes)
                {
                    // Page name
                    if (oXmlGroupNode.Attributes["id"] == null)
                    {
                        strErrorMsg = strErrorMsg + "Skipping a group - ID attribute was not found.\r\n";
                        iGroupSkipped++;
                        continue;
                    }

                    String strPage = oXmlGroupNode.Attributes["id"].Value;
                    // Quotes in the page name are doubled because it is pasted into SQL literals.
                    strPage = strPage.Replace("'", "''");

                    bool isFound = false;
                    int iPageId = 0;
                    // Find page ID
                    try
                    {
                        /* this forces the select to be performed in non-streaming mode (which increases memory usage). 
                         *  Sooner or later the code will get broken if we left it as is. See 
                         *  http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbdatareader.aspx for details 
                         */

                        strSQL = "SELECT nTranslationGroupID FROM TranslationGroup WHERE sPageName = '" + strPage + "'";
                        // The reader stays open after HasRows so the ID can be read further down.
                        // It must be closed before another statement runs on the same command and
                        // connection, which is why the not-found path closes it first.
                        if (bUsingOleDb)
                        {
                            oOleDBCmd.CommandText = strSQL;
                            oOleDBDataReader = oOleDBCmd.ExecuteReader();
                            isFound = oOleDBDataReader.HasRows;
                        }
                        else
                        {
                            oODBCCmd.CommandText = strSQL;
                            oODBCDataReader = oODBCCmd.ExecuteReader();
                            isFound = oODBCDataReader.HasRows;
                        }
                    }
                    catch
                    {
                        // A failed lookup skips the group without adding to iGroupSkipped.
                        strErrorMsg = strErrorMsg + "Skipping a group - failed to get group ID from database.\r\n";
                        continue;
                    }

                    if (!isFound)
                    {
                        // close result set we've opened before
                        if (bUsingOleDb)
                        {
                            oOleDBDataReader.Close();
                        }
                        else
                        {
                            oODBCDataReader.Close();
                        }

                        // add new group ID
                        try
                        {
                            // Only the page name is inserted, so the group ID comes from the
                            // database and has to be selected again below.
                            strSQL = "INSERT INTO TranslationGroup(sPageName) VALUES('" + strPage + "')";
                            if (bUsingOleDb)
                            {
                                oOleDBCmd.CommandText = strSQL;
                                strData = oOleDBCmd.ExecuteNonQuery().ToString();
                            }
                            else
                            {
                                oODBCCmd.CommandText = strSQL;
                                strData = oODBCCmd.ExecuteNonQuery().ToString();
                            }

                            // The affected-row count of each successful group insert is added to
                            // iStringsIdAdded.
                            if (Convert.ToInt32(strData) > 0)
                            {
                                iStringsIdAdded += Convert.ToInt32(strData);
                            }
                        }
                        catch
                        {
                            strErrorMsg = strErrorMsg + "Skipping a group - failed to add group ID.\r\n";
                            continue;
                        }

                        // see if new ID added correctly
                        try
                        {
                            // Re-reads the group so the new ID can be fetched through the same
                            // read step that existing groups use.
                            strSQL = "SELECT nTranslationGroupID FROM TranslationGroup WHERE sPageName = '" + strPage + "'";
                            if (bUsingOleDb)
                            {
                                oOleDBCmd.CommandText = strSQL;
                                oOleDBDataReader = oOleDBCmd.ExecuteReader();
                                isFound = oOleDBDataReader.HasRows;
                            }
                            else
                            {
                                oODBCCmd.CommandText = strSQL;
                                oODBCDataReader = oODBCCmd.ExecuteReader();
                                isFound = oODBCDataReader.HasRows;
                            }
                        }
                        catch
                        {
                            strErrorMsg = strErrorMsg + "Skipping a group - failed to get group ID.\r\n";

                            // close result set we've opened before
                            if (bUsingOleDb)
                            {
                                oOleDBDataReader.Close();
                            }
                            else
                            {
                                oODBCDataReader.Close();
                            }

                            continue;
                        }

                        if (!isFound)
                        {
                            strErrorMsg = strErrorMsg + "Skipping a group - failed to add group ID.\r\n";

                            // close result set we've opened before
                            if (bUsingOleDb)
                            {
                                oOleDBDataReader.Close();
                            }
                            else
                            {
                                oODBCDataReader.Close();
                            }

                            iGroupSkipped++;
                            continue;
                        }
                    }

                    // read data into memory (see http://msdn.microsoft.com/en-us/library/system.data.oledb.oledbdatareader.aspx 
                    // for details) 
                    try
                    {
                        // Read moves to the first row, and the ID column must be an int; any other
                        // type throws and the group is skipped.
                        if (bUsingOleDb)
                        {
                            oOleDBDataReader.Read();
                            iPageId = oOleDBDataReader.GetInt32(0);
                            oOleDBDataReader.Close();
                        }
                        else
                        {
                            oODBCDataReader.Read();
                            iPageId = oODBCDataReader.GetInt32(0);
                            oODBCDataReader.Close();
                        }
                    }
                    catch
                    {
                        strErrorMsg = strErrorMsg + "Skipping a group - failed to convert group ID to a number.\r\n";

                        // close result set we've opened before
                        if (bUsingOleDb)
                        {
                            oOleDBDataReader.Close();
                        }
                        else
                        {
                            oODBCDataReader.Close();
                        }

                        continue;
                    }

                    // Only trans-unit elements directly under the group are loaded.
                    XmlNodeList oXmlUnitNodes = oXmlGroupNode.SelectNodes("xliffns:trans-unit", oXmlNamespaceManager);
                    if (oXmlUnitNodes == null)
                    {
                        strErrorMsg = strErrorMsg + "Skipping a group - 'trans-unit' node was not found.\r\n";
                        iGroupSkipped++;
                        continue;
                    }
                    if (oXmlUnitNodes.Count == 0)
                    {
                        strErrorMsg = strErrorMsg + "Skipping a group - 'trans-unit' node was not found.\r\n";
                        iGroupSkipped++;
                        continue;
                    }

                    // Loop over strings
                    foreach (XmlNode oXmlUnitNode in oXmlUnitNodes)
                    {
                        // Attribute to identify string (ie Cntrl-ID)
                        string strAttr = "";
                        try
                        {
                            // The id attribute names the control that the string belongs to.
                            if (oXmlUnitNode.Attributes["id"] == null)
                            {
                                strErrorMsg = strErrorMsg + "Skipping a string - translation unit ID was not found.\r\n";
                                iStringsSkippedCounter++;
                                continue;
                            }
                            strAttr = oXmlUnitNode.Attributes["id"].Value;
                        }
                        catch
                        {
                            strErrorMsg = strErrorMsg + "Skipping a string - failed to get translation unit ID.\r\n";
                            iStringsSkippedCounter++;
                            continue;
                        }

                        // Actual string to translate
                        string strTrans = "";
                        try
                        {
                            XmlNode nodeTarget = oXmlUnitNode.SelectSingleNode("xliffns:target", oXmlNamespaceManager);
                            if (nodeTarget == null)
                            {
                                strErrorMsg = strErrorMsg + "Skipping a string - 'target' node not found.\r\n";
                                iStringsSkippedCounter++;
                                continue;
                            }
                            // InnerText joins all text inside target and drops inline markup:
                            // <target>a<g>b</g></target> gives "ab".
                            strTrans = nodeTarget.InnerText;
                        }
                        catch
                        {
                            strErrorMsg = strErrorMsg + "Skipping a string - failed to get 'target' node.\r\n";
                            iStringsSkippedCounter++;
                            continue;
                        }

                        // Convert apostophe (') to double apostrophe ('') to make it importable into SQL Server
                        strAttr = strAttr.Replace("'", "''");
                        // "l'eau" becomes "l''eau", so it can sit inside the N'...' literal below.
                        strTrans = strTrans.Replace("'", "''");

                        // Insert string
                        try
                        {
                            // The N prefix keeps the text as Unicode; the row ties language, page
                            // ID and control name together.
                            strSQL = "INSERT INTO Translation(nTranslationLanguageID, nTranslationGroupID, sControlName, sTranslatedText) VALUES(" + iLanguageID + ", " + iPageId + ", N'" + strAttr + "', N'" + strTrans + "')";
                            if (bUsingOleDb)
                            {
                                oOleDBCmd.CommandText = strSQL;
                                strData = oOleDBCmd.ExecuteNonQuery().ToString();
                            }
                            else
                            {
                                oODBCCmd.CommandText = strSQL;
                                strData = oODBCCmd.ExecuteNonQuery().ToString();
                            }

                            // A count of 0 counts the string as skipped; any other count adds to
                            // the loaded total.
                            if (Convert.ToInt32(strData) == 0)
                            {
                                iStringsSkippedCounter++;
                            }
                            else
                            {
                                iStringsLoadedCounter += Convert.ToInt32(strData);
                            }
                        }
                        catch
                        {
                            // A failed insert is counted as skipped and the loop goes on with the
                            // next string; the exception text is not logged.
                            strErrorMsg = strErrorMsg + "Exception occurred while loading a string into database:\r\n";
                            iStringsSkippedCounter++;
                        }
                    }

                    // A group counts as loaded once its units were processed, even if every string
                    // in it was skipped.
                    iGroupLoaded++;
                }

                // The reader is closed only if it is still open, because the read step above
                // usually closed it already.
                if (bUsingOleDb)
                {
                    if (oOleDBDataReader != null && !oOleDBDataReader.IsClosed)
                    {
                        oOleDBDataReader.Close();
                    }
                    oOleDBConn.Close();
                }
                else
                {
                    if (oODBCDataReader != null && !oODBCDataReader.IsClosed)
                    {
                        oODBCDataReader.Close();
                    }
                    oODBCConn.Close();
                }
            }
            catch (Exception e)
            {
                // The message reports how many old rows were deleted and how many new ones were
                // loaded, since that work is not undone.
                strErrorMsg = strErrorMsg + "Exception occurred while loading strings into database.\r\n" +
                    iDeletedRows + " existing strings were deleted and " + iStringsLoadedCounter + " new strings were loaded before the exception occurred.\r\n" +
                    "Exception details:\r\n" + e.ToString();

                // try to close connections
                if (bUsingOleDb)
                {
                    if (oOleDBDataReader != null && !oOleDBDataReader.IsClosed)
                    {
                        oOleDBDataReader.Close();
                    }

                    // The connection is closed only if it was created and is not already closed.
                    if (oOleDBConn != null && oOleDBConn.State != System.Data.ConnectionState.Closed)
                    {
                        oOleDBConn.Close();
                    }
                }
                else
                {
                    if (oODBCDataReader != null && !oODBCDataReader.IsClosed)
                    {
                        oODBCDataReader.Close();
                    }

                    if (oODBCConn != null && oODBCConn.State != System.Data.ConnectionState.Closed)
                    {
                        oODBCConn.Close();
                    }
                }

                return 10;
            }

            // The summary is added after the per-item skip messages gathered during the loop.
            strErrorMsg = strErrorMsg + String.Format("Deleted {0} existing strings. Processed {1} groups. Skipped {2} groups. Added {3} group IDs (page names). Loaded {4} strings. Skipped {5} strings.", iDeletedRows, iGroupLoaded, iGroupSkipped, iStringsIdAdded, iStringsLoadedCounter, iStringsSkippedCounter);

            // update output data
            iGroupsLoaded = iGroupLoaded;
            // The ref counters are set only on this success path; every failure return leaves the
            // caller's values as they were.
            iGroupsSkipped = iGroupSkipped;
            iStringsLoaded = iStringsLoadedCounter;
            iStringsSkipped = iStringsSkippedCounter;

            return 0;
        }

        /* Copy iDrone names from the old SQLite database to the new SQL Server database */
        public int SQLiteMigrateDroneNames(string strSQLitePath, string strSQLCnxString, ref string strErrorMsg)
        {
            // Copies names from a SQLite table into a SQL Server table. It returns 0 on success or
            // when there is nothing to copy, 1 for a missing input, 2 when reading SQLite fails
            // and 3 when writing fails.
            string strFixedSQLitePath = Helper_FixInstallShieldString(strSQLitePath);
            string strFixedSQLCnxString = Helper_FixInstallShieldString(strSQLCnxString);

            if (String.IsNullOrEmpty(strFixedSQLitePath))
            {
                strErrorMsg = "Cannot migrate iDrone names: SQLite path is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strFixedSQLCnxString))
            {
                strErrorMsg = "Cannot migrate iDrone names: SQL Server connection string is not specified.";
                return 1;
            }

            // read the list of idrone names from SQLite
            List<string> lstDroneNames = new List<string>();

            try
            {
                // The path is placed straight into the Data Source value of the SQLite connection
                // string.
                SQLiteConnection sqliteConn = new SQLiteConnection(string.Format("Data Source={0}", strFixedSQLitePath));
                sqliteConn.Open();

                SQLiteCommand sqliteCmd = sqliteConn.CreateCommand();
                sqliteCmd.CommandText = "SELECT Drone FROM iDrones";

                SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                while (sqliteReader.Read())
                {
                    // Every name is read into memory first; any read error returns 2 before
                    // anything is written to the server.
                    lstDroneNames.Add(sqliteReader.GetString(0));
                }
                sqliteReader.Close();

                sqliteConn.Close();
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to get iDrone names from old database: " + e.ToString();
                return 2;
            }

            // An empty source table counts as success.
            if (lstDroneNames.Count == 0)
            {
                strErrorMsg = "No iDrone names were found in old database. Nothing to add to new database.";
                return 0;
            }

            // add drone names to the new database
            int iAddedDrones = 0;

            try
            {
                // The caller's connection string has the SQLOLEDB provider appended; the using
                // block disposes the connection even when an exception is thrown.
                using (OleDbConnection oleDBConn = new OleDbConnection(string.Format("{0}; Provider=SQLOLEDB;", strFixedSQLCnxString)))
                {
                    oleDBConn.Open();

                    OleDbCommand oleDBCmd = oleDBConn.CreateCommand();
                    // OLE DB binds ? placeholders by position, so the parameter names p1 and p2 do
                    // not matter; only their order does, and both carry the same name.
                    oleDBCmd.CommandText = "IF NOT EXISTS (SELECT 1 FROM iDrones WHERE Name = ?)\r\n" +
                                        "                        BEGIN\r\n" +
                                        "                           INSERT INTO iDrones (name) VALUES (?) \r\n" +
                                        "                        END";

                    foreach (string droneName in lstDroneNames)
                    {
                        // Parameters are cleared each time so that only two parameters are bound
                        // per execution.
                        oleDBCmd.Parameters.Clear();
                        oleDBCmd.Parameters.AddWithValue("p1", droneName);
                        oleDBCmd.Parameters.AddWithValue("p2", droneName);
                        // Only executions that report a positive row count are counted, so names
                        // already present add nothing; a name listed twice in SQLite is added
                        // once, because the second pass finds the first insert.
                        if (oleDBCmd.ExecuteNonQuery() > 0)
                        {
                            iAddedDrones++;
                        }
                    }

                    oleDBConn.Close();
                }
            }
            catch (Exception e)
            {
                // Names inserted before the failure stay in the new table.
                strErrorMsg = "Failed to add iDrone names to new database: " + e.ToString();
                return 3;
            }

            // The success text reports both how many names were found and how many were added.
            strErrorMsg = "Found " + lstDroneNames.Count + " iDrone name(s) in old database. Added " + iAddedDrones + " iDrone name(s) to new database.";

            return 0;
        }

        /* Execute SQL query against SQLite database and return one-field output */
        public int SQLiteGetOneFieldResultSet(string strSQLitePath, string strSQLQuery, ref string strResultSet, ref string strErrorMsg)
        {
            // Runs any query against a SQLite file and joins the first column of all rows with
            // '|'. It returns 0 on success, including when there are no rows, 1 for a missing
            // input, and 2 if the query or a read throws.
            string strFixedSQLitePath = Helper_FixInstallShieldString(strSQLitePath);
            string strFixedSQLQuery = Helper_FixInstallShieldString(strSQLQuery);

            // The result is cleared first, so every failure and the no-rows case leave "".
            strResultSet = "";

            if (String.IsNullOrEmpty(strFixedSQLitePath))
            {
                strErrorMsg = "Cannot execute SQLite query: path to SQLite database file is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strFixedSQLQuery))
            {
                strErrorMsg = "Cannot execute SQLite query: SQL query is not specified.";
                return 1;
            }

            // read all data returned by the query into memory
            List<string> lstQueryRes = new List<string>();

            try
            {
                // All rows are read into a list and the connection is closed before any output is
                // built.
                SQLiteConnection sqliteConn = new SQLiteConnection(string.Format("Data Source={0}", strFixedSQLitePath));
                sqliteConn.Open();

                SQLiteCommand sqliteCmd = sqliteConn.CreateCommand();
                sqliteCmd.CommandText = strFixedSQLQuery;

                SQLiteDataReader sqliteReader = sqliteCmd.ExecuteReader();
                while (sqliteReader.Read())
                {
                    lstQueryRes.Add(sqliteReader.GetString(0));
                }
                sqliteReader.Close();

                sqliteConn.Close();
            }
            catch (Exception e)
            {
                strErrorMsg = "Failed to execute SQL query: " + e.ToString();
                return 2;
            }

            // No rows is still success, with an empty result and this message.
            if (lstQueryRes.Count == 0)
            {
                strErrorMsg = "No data was returned by the query.";
                return 0;
            }

            // output data
            foreach (string strResult in lstQueryRes)
            {
                // Values are joined with '|' and are not escaped, so rows "a", "b", "c" give
                // "a|b|c".
                if (strResultSet.Length == 0)
                {
                    strResultSet = strResult;
                }
                else
                {
                    strResultSet = strResultSet + "|" + strResult;
                }
            }

            // On success strErrorMsg holds the row count, not an error.
            strErrorMsg = "SQL query returned " + lstQueryRes.Count + " row(s).";

            return 0;
        }
    }
}
