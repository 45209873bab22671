/*
 * Reads whether Windows Firewall is on for the domain, private and public profiles through a
 * late-bound COM policy object, writing 1 for enabled or 2 for disabled into each ref argument.
 * Returns 0 on success, 2 when the object cannot be created and 1 on any caught exception, with
 * error text in strErrorMsg for both failures.
 */
using System;
using Microsoft.Win32;
using System.DirectoryServices;
using System.Management;
using System.Security;
using Microsoft.Win32.TaskScheduler;
using Microsoft.SqlServer.Server;
using System.Data.Odbc;

namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        public int OSWinFirewallIsEnabled(ref long lDomainProfileEnabled, ref long lPrivateProfileEnabled, ref long lPublicProfileEnabled , ref string strErrorMsg)
        {
            try
            {
                string strErrorMessage = "";

                dynamic fwPolicy2 = Helper_CreateCOMObjInstance(cstrProgIDFirewallPolicy2, ref strErrorMessage);
                // A null instance means creation failed, so the helper's message is passed on and
                // the profile values stay untouched.
                if (fwPolicy2 == null)
                {
                    strErrorMsg = strErrorMessage;
                    return 2;
                }
                else
                {
                    // All three profiles are queried before any ref value is written, so a failing
                    // COM call leaves every caller value unchanged.
                    bool bDomainEnabled = fwPolicy2.FirewallEnabled(1);
                    bool bPrivateEnabled = fwPolicy2.FirewallEnabled(2);
                    bool bPublicEnabled = fwPolicy2.FirewallEnabled(4);

                    if (bDomainEnabled)
                    {
                        lDomainProfileEnabled = 1;
                    }
                    else
                    {
                        lDomainProfileEnabled = 2;
                    }

                    if (bPrivateEnabled)
                    {
                        lPrivateProfileEnabled = 1;
                    } 
                    else 
                    {
                        lPrivateProfileEnabled = 2;
                    }

                    if (bPublicEnabled)
                    {
                        lPublicProfileEnabled = 1;
                    }
                    else
                    {
                        lPublicProfileEnabled = 2;
                    }



                }



            }
            catch (Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 1; 
            }

            return 0;
        }

    }
}
