/*
 * Removes an application's authorized-program exception from the current Windows Firewall profile
 * through the HNetCfg.FwMgr COM object, reached with late-bound dynamic calls. The manager, its
 * LocalPolicy and its CurrentProfile are fetched in turn, and each missing link stops the method
 * with its own code. The profile's AuthorizedApplications collection is scanned before and after
 * the removal. Progress and failures are added to a text log returned through the ref string,
 * while the numeric result tells the caller which step ended the run.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.Net.NetworkInformation;
using System.Management;
using System.Security.Principal;
using System.DirectoryServices;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Xml.XPath;

namespace Priveren.InstallUtilsNoUI
{
    public partial class OSUtils
    {
        /// <summary>
        /// Returns 0 when the exception was removed, was not present, or removal could not be
        /// checked afterwards. It returns 1 for an empty application, 4, 5 and 6 when the COM chain
        /// cannot be built, 7 when the pre-scan fails, 8 when Remove fails, 9 when the entry is
        /// still listed, and 2 for any other exception.
        /// </summary>
        public Int32 OSWinFirewallRemoveAppException(String strApp, ref String strErrorMsg)
        {
            Int32 iNumAuthApps = 0;
            // The emptiness check below applies to the value after Helper_FixInstallShieldString,
            // not to the raw argument.
            String strAppException = Helper_FixInstallShieldString(strApp);
            String strComErrDescrip = "";


            if (String.IsNullOrEmpty(strAppException) == true)
            {
                strErrorMsg = "Application is not specified.";
                return 1;
            }


            // Plain assignment here and at the early return above, so any text the caller passed
            // in is discarded before the log is built.
            strErrorMsg = "Removing application exception for '" + strAppException + "'...\r\n";

            try
            {
                dynamic oFirewallMgr = null;

                strComErrDescrip = "";
                try
                {
                    // Any failure, whether thrown or returned as null, ends up as code 4. The
                    // helper fills strComErrDescrip with the detail.
                    oFirewallMgr = this.Helper_CreateCOMObjInstance(OSUtils.cstrProgIDFirewallManager, ref strComErrDescrip);
                }
                catch
                {
                    oFirewallMgr = null;
                }

                if (oFirewallMgr == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to create HNetCfg.FwMgr object: " + strComErrDescrip + "\r\n";
                    return 4;
                }

                dynamic oPolicy = null;


                strComErrDescrip = "";
                try
                {
                    // Each property read is wrapped so that a COM failure becomes null and maps to
                    // one numbered return instead of the outer catch's code 2.
                    oPolicy = oFirewallMgr.LocalPolicy;
                }
                catch
                {
                    oPolicy = null;
                }

                if (oPolicy == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to create policy object: " + strComErrDescrip + "\r\n";
                    return 5;
                }

                dynamic oCurrentProfile = null;
                try
                {
                    oCurrentProfile = oPolicy.CurrentProfile;
                }
                catch
                {
                    oCurrentProfile = null;
                }

                if (oCurrentProfile == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to create current profile object: " + strComErrDescrip + "\r\n";
                    return 6;
                }

                //
                // Find if the application is in the exception list
                //
                try
                {
                    //
                    // See how many authorized apps there are
                    //
                    iNumAuthApps = 0;
                    // Counts entries only for the log line. The collection is enumerated again
                    // below for matching.
                    foreach (object oApp in oCurrentProfile.AuthorizedApplications)
                    {
                        iNumAuthApps++;
                    }

                    strErrorMsg += "Number of authorized applications in current profile (type = " + oFirewallMgr.CurrentProfileType + "): " + iNumAuthApps + "\r\n";

                    bool bFoundException = false;

                    foreach (dynamic oAuth in oCurrentProfile.AuthorizedApplications)
                    {
                        String strOneAppException = oAuth.Name;
                        String strProcessImageFileName = oAuth.ProcessImageFileName;

                        // The match ignores case and compares ProcessImageFileName, not Name. For
                        // example, "c:\app\X.EXE" matches an entry "C:\App\x.exe". The loop does
                        // not break, so every matching entry adds a log line.
                        if (String.Compare(strProcessImageFileName, strAppException, true) == 0)
                        {
                            strErrorMsg += "Found '" + strAppException + "' exception.\r\n";
                            bFoundException = true;
                        }
                    }

                    // A missing entry counts as success (0), so repeated uninstall runs do not
                    // fail.
                    if (bFoundException == false)
                    {
                        strErrorMsg = strErrorMsg + "Did not find '" + strAppException + "' in authorized applications list. No exception to remove.\r\n";
                        return 0;
                    }
                }
                catch (Exception oNETException)
                {
                    strErrorMsg = strErrorMsg + "Failed to browse authorized applications in current profile: " + oNETException.ToString() + "\r\n";
                    return 7;
                }

                try
                {
                    strErrorMsg = strErrorMsg + "Removing the exception...\r\n";
                    // Remove is keyed by the fixed-up path string itself, not by the entry object
                    // found in the scan.
                    oCurrentProfile.AuthorizedApplications.Remove(strAppException);
                }
                catch (Exception oNETException)
                {
                    strErrorMsg = strErrorMsg + "Failed to remove the application exception: " + oNETException.ToString() + "\r\n";
                    return 8;
                }

                try
                {
                    //
                    // DO the original check again
                    //
                    iNumAuthApps = 0;
                    // The count is taken again so the log shows the before/after difference. For
                    // example, 3 before and 2 after when one entry is removed.
                    foreach (object oApp in oCurrentProfile.AuthorizedApplications)
                    {
                        iNumAuthApps++;
                    }

                    strErrorMsg += "Number of authorized applications in current profile after removal: " + iNumAuthApps + "\r\n";

                    {
                        bool bFoundException = false;


                        foreach (dynamic oAuth in oCurrentProfile.AuthorizedApplications)
                        {
                            String strOneAppException = oAuth.Name;
                            String strProcessImageFileName = oAuth.ProcessImageFileName;


                            if (String.Compare(strProcessImageFileName, strAppException, true) == 0)
                            {
                                strErrorMsg += "Found '" + strAppException + "' exception.\r\n";
                                bFoundException = true;
                            }
                        }

                        // If a case-insensitive match is still listed after Remove returned
                        // without error, the removal is reported as failed with code 9.
                        if (bFoundException == true)
                        {
                            strErrorMsg = strErrorMsg + "Failed to remove the application exception. Unknown error.\r\n";
                            return 9;
                        }
                    }
                }
                catch (Exception oNETException)
                {
                    // A failure while only re-reading the list is logged but still treated as
                    // success, because Remove itself did not throw.
                    strErrorMsg = strErrorMsg + "Failed to verify application exception removal: " + oNETException.ToString() + "\r\n";
                    strErrorMsg = strErrorMsg + "Assuming success.\r\n";
                    return 0;
                }
            }
            catch (Exception oNETException)
            {
                // Catches failures outside the guarded steps, such as the CurrentProfileType read
                // used in the first log line.
                strErrorMsg = strErrorMsg + "Exception occurred: " + oNETException.ToString();
                return 2;
            }


            // Reached only when the post-removal scan found no matching entry.
            strErrorMsg = strErrorMsg + "Successfully removed '" + strAppException + "' application exception.\r\n";

            return 0;
        }
    }
}
