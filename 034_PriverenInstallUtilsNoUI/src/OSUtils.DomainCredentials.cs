namespace Priveren.InstallUtilsNoUI
{
using System;
using System.DirectoryServices.AccountManagement;
using System.DirectoryServices.Protocols;

public partial class OSUtils
{
    /// <summary>
    /// lErrNum stays -1 whenever an answer (1 or 0) is reached. On error it is 1 for missing input,
    /// 2 when no context object is obtained, 3 when the server is down, 4 for other context errors,
    /// 5 for other validation errors, or the LdapException's own ErrorCode.
    /// </summary>
    public int OSAccountValidateDomainCredentials(string strLdapServer, string strUserDomain, string strUserName, string strPassword, ref long lErrNum, ref string strErrorMsg)
    {
        bool bIsValidPassword = false;

        string strLocalLdapServer = Helper_FixInstallShieldString(strLdapServer);
        string strLocalUserDomain = Helper_FixInstallShieldString(strUserDomain);
        string strLocalUserName = Helper_FixInstallShieldString(strUserName);
        string strLocalPassword = Helper_FixInstallShieldString(strPassword);

        lErrNum = -1L;

        // The checks run in the order domain, user name, password, so only the first missing value
        // is reported, and all three use lErrNum 1.
        if (string.IsNullOrEmpty(strLocalUserDomain))
        {
            strErrorMsg = "Account domain is not specified.";
            lErrNum = 1L;
            return -1;
        }
        else if (string.IsNullOrEmpty(strLocalUserName))
        {
            strErrorMsg = "Username is not specified.";
            lErrNum = 1L;
            return -1;
        }
        else if (string.IsNullOrEmpty(strLocalPassword))
        {
            strErrorMsg = "Password is not specified.";
            lErrNum = 1L;
            return -1;
        }
        // An empty server name makes the domain act as the host; for example, server empty and
        // domain CORP gives a context opened against CORP.
        if (string.IsNullOrEmpty(strLocalLdapServer))
        {
            strLocalLdapServer = strLocalUserDomain;
        }

        PrincipalContext oPrincipalContext = null;

        try
        {
            oPrincipalContext = new PrincipalContext(ContextType.Domain, strLocalLdapServer);
            if (oPrincipalContext == null)
            {
                strErrorMsg = "Failed to create principal context object.";
                lErrNum = 2L;
                return -1;
            }
        }
        catch (PrincipalServerDownException exception)
        {
            // An unreachable server is reported with code 3 and the full exception text, before
            // any credentials are sent.
            strErrorMsg = "Server Down exception:  " + exception.ToString();
            lErrNum = 3L;
            return -1;
        }
        catch (LdapException exception)
        {
            strErrorMsg = "LDAP exception:  " + exception.ToString();
            // Here lErrNum carries the directory's own error code instead of one of the fixed
            // codes.
            lErrNum = exception.ErrorCode;
            return -1;
        }
        catch (Exception exception)
        {
            strErrorMsg = exception.ToString();
            lErrNum = 4L;
            return -1;
        }

        try
        {
            bIsValidPassword = oPrincipalContext.ValidateCredentials(strLocalUserDomain + "\\" + strLocalUserName, strLocalPassword, ContextOptions.Negotiate | ContextOptions.Signing | ContextOptions.Sealing);
        }
        catch (LdapException exception)
        {
            strErrorMsg = "LDAP exception:  " + exception.ToString();
            lErrNum = exception.ErrorCode;

            return -1;
        }
        catch (Exception exception)
        {
            strErrorMsg = exception.ToString();
            lErrNum = 5L;

            return -1;
        }

        // lErrNum is left at -1 for both outcomes, so only the return value and message separate
        // valid from invalid.
        if (bIsValidPassword)
        {
            strErrorMsg = "The credentials are valid.";
            return 1;
        }
        else
        {
            strErrorMsg = "The credentials are not valid.";
            return 0;
        }
    }

    /// <summary>
    /// Takes the same inputs and uses the same checks and codes as
    /// OSAccountValidateDomainCredentials; only the validation step differs.
    /// </summary>
    public int OSAccountValidateDomainCredentialsSSL(string strLdapServer, string strUserDomain, string strUserName, string strPassword, ref long lErrNum, ref string strErrorMsg)
    {
        bool bIsValidPassword = false;

        string strLocalLdapServer = Helper_FixInstallShieldString(strLdapServer);
        string strLocalUserDomain = Helper_FixInstallShieldString(strUserDomain);
        string strLocalUserName = Helper_FixInstallShieldString(strUserName);
        string strLocalPassword = Helper_FixInstallShieldString(strPassword);

        lErrNum = -1L;

        if (string.IsNullOrEmpty(strLocalUserDomain))
        {
            strErrorMsg = "Account domain is not specified.";
            lErrNum = 1L;
            return -1;
        }
        else if (string.IsNullOrEmpty(strLocalUserName))
        {
            strErrorMsg = "Username is not specified.";
            lErrNum = 1L;
            return -1;
        }
        else if (string.IsNullOrEmpty(strLocalPassword))
        {
            strErrorMsg = "Password is not specified.";
            lErrNum = 1L;
            return -1;
        }
        if (string.IsNullOrEmpty(strLocalLdapServer))
        {
            strLocalLdapServer = strLocalUserDomain;
        }

        PrincipalContext oPrincipalContext = null;

        try
        {
            oPrincipalContext = new PrincipalContext(ContextType.Domain, strLocalLdapServer);
            if (oPrincipalContext == null)
            {
                strErrorMsg = "Failed to create principal context object.";
                lErrNum = 2L;
                return -1;
            }
        }
        catch (PrincipalServerDownException exception)
        {
            strErrorMsg = "Server Down exception:  " + exception.ToString();
            lErrNum = 3L;
            return -1;
        }
        catch (LdapException exception)
        {
            strErrorMsg = "LDAP exception:  " + exception.ToString();
            lErrNum = exception.ErrorCode;
            return -1;
        }
        catch (Exception exception)
        {
            strErrorMsg = exception.ToString();
            lErrNum = 4L;
            return -1;
        }

        // The first attempt uses the same negotiated, signed and sealed bind as the non-SSL
        // method.
        ContextOptions options = ContextOptions.Negotiate | ContextOptions.Signing | ContextOptions.Sealing;

        // The loop runs at most twice: a DirectoryOperationException on the negotiated bind
        // switches to SSL options for one more pass, and any completed call breaks out.
        do
        {

            try
            {
                bIsValidPassword = oPrincipalContext.ValidateCredentials(strLocalUserDomain + "\\" + strLocalUserName, strLocalPassword, options);
            }
            catch (DirectoryOperationException exception)
            {
                // If the attempt that failed was already the SSL bind, code 5 is returned, which
                // also ends the loop.
                if (((ContextOptions)options).HasFlag(ContextOptions.SecureSocketLayer))
                {
                    strErrorMsg = exception.ToString();
                    lErrNum = 5L;

                    return -1;
                }
                else
                {
                    // This retries with a simple bind over SSL; because SecureSocketLayer is now
                    // set, a second DirectoryOperationException takes the branch above instead of
                    // looping again.
                    options = ContextOptions.SimpleBind | ContextOptions.SecureSocketLayer;
                    continue;
                }
            }
            catch (LdapException exception)
            {
                strErrorMsg = "LDAP exception:  " + exception.ToString();
                lErrNum = exception.ErrorCode;

                return -1;
            }
            catch (Exception exception)
            {
                strErrorMsg = exception.ToString();
                lErrNum = 5L;

                return -1;
            }

            // Execution reaches this point only after ValidateCredentials returned without
            // throwing, whether its result was true or false.
            break;
        }
        while (true);

        if (bIsValidPassword)
        {
            strErrorMsg = "The credentials are valid.";
            return 1;
        }
        else
        {
            strErrorMsg = "The credentials are not valid.";
            return 0;
        }
    }

    /// <summary>
    /// Returns 1 when Environment.UserInteractive is false, as for a Windows service, and 0
    /// otherwise, giving the caller an integer instead of a bool.
    /// </summary>
    public int IsNonUserInteractive()
    {
        if (!Environment.UserInteractive)
        {
            return 1;
        }

        return 0;
    }
}
}
