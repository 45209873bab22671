/*
 * Starts, stops, queries, removes and configures IIS web sites and their applications through
 * Microsoft.Web.Administration, returning an integer status code plus a message through a ref
 * string. Most methods follow the same path: they pass each string argument through
 * Helper_FixInstallShieldString, check the results, turn the site ID text into a long, open a new
 * ServerManager, scan its Sites for the matching Id and then read or change that site. A change
 * reaches IIS configuration only when CommitChanges is called on the ServerManager instance that
 * made it, so each mutating method commits after its edit. No state is shared between calls, and
 * exceptions raised while working with ServerManager are caught and turned into a code and
 * message.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Web.Administration;


namespace Priveren.InstallUtilsNoUI
{

    public partial class IIS7Utils
    {

        //*******************************************************************************************************
        //  METHOD:  IIS7WebSiteRemove
        //
        //  This function removes a IIS web site.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     2 = Internal error
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7WebSiteRemove(string strWebSiteID, ref string strErrorMsg)
        {
            // bFound records whether the loop matched a site, so the code after the try block can
            // tell "removed" from "not found"; both outcomes return 0.
            bool bFound = false;
            long lWebSiteID;

            // The argument goes through Helper_FixInstallShieldString before any check, so the
            // emptiness test and the numeric conversion both see the helper's output rather than
            // the raw argument.
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot remove web site: web site ID is not specified.";
                return 1;
            }

            try
            {
                // Convert.ToInt64 throws FormatException for text such as "abc" and
                // OverflowException for values outside the long range; both land in the catch and
                // reuse code 1, the same code as a missing ID.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (Exception exc)
            {
                strErrorMsg = "Could not convert web site ID to number: " + exc.ToString();
                return 1;
            }

            try
            {
                // A new ServerManager reads the current IIS configuration; edits made through its
                // Sites collection stay in memory until CommitChanges is called on this same
                // instance.
                ServerManager iisManager = new ServerManager();

                // Sites are matched on their numeric Id, so an argument of "007" converts to 7 and
                // finds site 7.
                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;
                        // Enumeration stops right after the collection is modified, so the foreach
                        // never advances over the changed Sites collection.
                        iisManager.Sites.Remove(webSite);
                        break;
                    }
                }

                // CommitChanges runs whether or not a site was removed.
                iisManager.CommitChanges();
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            // A missing site still returns 0; only the message differs, so a caller that must know
            // whether anything was removed has to read strErrorMsg.
            if (bFound == true)
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' has been removed.";
            }
            else
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
            }

            return 0;
        }


        //*******************************************************************************************************
        //  METHOD: IIS7WebSiteSetAutoStartup
        //
        //  This function sets IIS web site auto startup.
        //
        //  INPUTS:
        //     strWebSiteID   - IIS web site ID.
        //     strAutoStartup - Auto startup. Valid values: true/false.
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     2 = Error: unknown auto startup parameter
        //     3 = Internal error
        //     4 = Error: web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7WebSiteSetAutoStartup(string strWebSiteID, string strAutoStartup, ref string strErrorMsg)
        {
            // bFound lets the code after the loop return 4 for a missing site instead of the 0
            // used by IIS7WebSiteRemove.
            bool bFound = false;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            // The auto-start value is compared below with "true" and "false" ignoring case, so
            // "TRUE" or "False" are accepted while "1", "yes" or an empty string return 2.
            string strAutoStartupFixed = Helper_FixInstallShieldString(strAutoStartup);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot set web site's auto startup: web site ID is not specified.";
                return 1;
            }

            // The checks run in a fixed order: an empty ID returns 1 first, then the auto-start
            // word is validated, and only then is the ID parsed; so an ID of "abc" with a value of
            // "maybe" returns 2, not 1.
            if ((string.Equals(strAutoStartupFixed, "true", StringComparison.OrdinalIgnoreCase) == false) &&
                (string.Equals(strAutoStartupFixed, "false", StringComparison.OrdinalIgnoreCase) == false))
            {
                strErrorMsg = "Cannot set web site's auto startup: unrecognized parameter.";
                return 2;
            }

            try
            {
                // A non-numeric ID gets the same code 1 as an empty ID.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (Exception exc)
            {
                strErrorMsg = "Could not convert web site ID to number: " + exc.ToString();
                return 1;
            }

            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;

                        // By this point the value is known to be one of the two accepted words, so
                        // anything not equal to "true" here can only be "false".
                        if (string.Equals(strAutoStartupFixed, "true", StringComparison.OrdinalIgnoreCase))
                        {
                            // ServerAutoStart is the site's serverAutoStart setting, which decides
                            // whether IIS starts the site when the service starts.
                            webSite.ServerAutoStart = true;
                        }
                        else
                        {
                            webSite.ServerAutoStart = false;
                        }

                        // The commit sits inside the match branch, so a call for a site that does
                        // not exist commits nothing.
                        iisManager.CommitChanges();
                        break;
                    }
                }

            }
            catch (Exception exc)
            {
                // Code 3 is the internal-error code in this method.
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 3; 
            }

            if (bFound == true)
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' auto startup has been set.";
            }
            else
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                // Unlike IIS7WebSiteRemove, a missing site is an error here.
                return 4;  // Web site was not found
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7WebSiteGetState
        //
        //  This function retrieves the state of the specified IIS web site.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Something went wrong
        //     1 = Web site is stopped
        //     2 = Web site is stopping
        //     3 = Web site is started
        //     4 = Web site is starting
        //     5 = Web site is in unknown state
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7WebSiteGetState(string strWebSiteID, ref string strErrorMsg)
        {
            // iReturnCode starts at 0, the "something went wrong" value, and keeps it unless one
            // of the state branches assigns another.
            bool bFound = false;
            int iReturnCode = 0;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            // Every failure in this method returns 0, because 1 to 5 are taken by the state
            // values.
            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot get web site's state: web site ID is not specified.";
                return 0;
            }

            try
            {
                // A non-numeric ID also returns 0, with the conversion exception in the message.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (Exception exc)
            {
                strErrorMsg = "Could not convert web site ID to number: " + exc.ToString();
                return 0;
            }


            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;

                        // Note: In some cases the API raises an exception when accessing the State
                        //       property, although the web site exists.

                        try
                        {
                            // Each test reads State again rather than storing it once, and the
                            // tests are independent ifs rather than else-if; if the state changes
                            // between reads the last matching test wins, e.g. Stopping at the
                            // second read then Started at the third leaves code 3. The state
                            // messages use the parsed number, so "007" is reported as 7.
                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Stopped)
                            {
                                strErrorMsg = "Web site '" + lWebSiteID + "' is stopped.";
                                iReturnCode = 1;
                            }

                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Stopping)
                            {
                                strErrorMsg = "Web site '" + lWebSiteID + "' is stopping.";
                                iReturnCode = 2;
                            }

                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Started)
                            {
                                strErrorMsg = "Web site '" + lWebSiteID + "' is started.";
                                iReturnCode = 3;
                            }

                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Starting)
                            {
                                strErrorMsg = "Web site '" + lWebSiteID + "' is starting.";
                                iReturnCode = 4;
                            }

                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Unknown)
                            {
                                strErrorMsg = "Web site '" + lWebSiteID + "' is in unknown state.";
                                iReturnCode = 5;
                            }

                        }
                        catch     // Ignore exceptions
                        {
                            // The bare catch takes any exception from reading State and reports
                            // code 5, the same as an explicit Unknown state, so the caller sees
                            // "unknown" rather than an error.
                            strErrorMsg = "Web site '" + lWebSiteID + "' is in unknown state.";
                            iReturnCode = 5;
                        }

                        // Only the first site with the ID is examined.
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 0;
            }

            // The not-found message uses the ID text as passed in, not the parsed number.
            if (bFound == false)
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                return 0;
            }

            return iReturnCode;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7WebSiteStart
        //
        //  This function starts the specified IIS web site.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     iTimeout     - Time in seconds to wait for the web site to start (min is 5 seconds).
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     2 = Internal error
        //     3 = Timed out waiting for start operation to complete
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7WebSiteStart(string strWebSiteID, int iTimeout, ref string strErrorMsg)
        {
            // iWaitTime counts the seconds slept while polling and is reported in the success
            // message.
            bool bFound = false;
            int iWaitTime = 0;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot start web site: web site ID is not specified.";
                return 1;
            }

            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (Exception exc)
            {
                strErrorMsg = "Could not convert web site ID to number: " + exc.ToString();
                return 1;
            }

            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;

                        // A stop in progress is treated as a conflict and returns 2, the
                        // internal-error code, without waiting.
                        if (webSite.State == Microsoft.Web.Administration.ObjectState.Stopping)
                        {
                            strErrorMsg = "The web site cannot be started at this time. " +
                                "A stop operation is in progress.";
                            // Returns inside the try skip the final message block, so the message
                            // set here is the one the caller sees.
                            return 2;
                        }

                        // A site already Starting is not told to start again; the method goes
                        // straight to waiting. A site already Started returns 0 at once with its
                        // own message.
                        if (webSite.State != Microsoft.Web.Administration.ObjectState.Starting)
                        {
                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Started)
                            {
                                strErrorMsg = "The web site is started.";
                                return 0;
                            }

                            // After Start is requested the state is polled below rather than
                            // assumed.
                            webSite.Start();
                        }

                        iWaitTime = 0;

                        // Any timeout below 5, including zero or a negative value, becomes 5.
                        if (iTimeout < 5)
                        {
                            //force a minimum wait time of 5 seconds
                            iTimeout = 5;
                        }

                        // Wait for web site to start up; check state every second
                        while (iTimeout >= 0)
                        {
                            // The loop runs while iTimeout is at least 0, so it sleeps up to
                            // iTimeout + 1 times: with 5 the counter goes 5, 4, 3, 2, 1, 0, giving
                            // up to six one-second checks. The check follows each sleep, so even a
                            // site that is already running after Start reports at least one second
                            // waited.
                            System.Threading.Thread.Sleep(1000);
                            iWaitTime += 1;

                            // Only Started ends the wait early; any other state, including Stopped
                            // after a failed start, keeps polling until the counter runs out.
                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Started)
                            {
                                break;
                            }

                            iTimeout -= 1;
                        }


                        // State is read once more after the loop, so a site that reached Started
                        // just after the last check inside the loop still counts as started.
                        if (webSite.State != Microsoft.Web.Administration.ObjectState.Started)
                        {
                            strErrorMsg = "Finished waiting for the web site to start. Timeout expired.";
                            return 3;
                        }

                        // Leaving the foreach here sends control to the bFound test, which builds
                        // the success message with the seconds waited.
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                // Exceptions from Start or from reading State during polling also end up as code
                // 2.
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bFound == true)
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' has started. Waited " +
                    iWaitTime + " second(s).";
            }
            else
            {
                // A missing site returns 4 without any wait.
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                return 4;
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7WebSiteStop
        //
        //  This function stops the specified IIS web site.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     iTimeout     - Time in seconds to wait for the web site to stop (min is 5 seconds).
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     2 = Internal error
        //     3 = Timed out waiting for stop operation to complete
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7WebSiteStop(string strWebSiteID, int iTimeout, ref string strErrorMsg)
        {
            // iWaitTime counts the seconds slept and appears in the success message.
            bool bFound = false;
            int iWaitTime = 0;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot stop web site: web site ID is not specified.";
                return 1;
            }

            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (Exception exc)
            {
                strErrorMsg = "Could not convert web site ID to number: " + exc.ToString();
                return 1;
            }

            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;

                        // A start in progress returns 2 without calling Stop, mirroring how
                        // IIS7WebSiteStart handles a stop in progress.
                        if (webSite.State == Microsoft.Web.Administration.ObjectState.Starting)
                        {
                            strErrorMsg = "The web site cannot be stopped at this time. " +
                                "A start operation is in progress.";
                            return 2;
                        }

                        // A site already Stopping is not told to stop again; the method only
                        // waits. A site already Stopped returns 0 at once.
                        if (webSite.State != Microsoft.Web.Administration.ObjectState.Stopping)
                        {
                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Stopped)
                            {
                                strErrorMsg = "The web site is stopped.";
                                return 0;
                            }

                            webSite.Stop();
                        }

                        iWaitTime = 0;

                        // Any timeout below 5, including zero or a negative value, becomes 5.
                        if (iTimeout < 5)
                        {
                            //force a minimum wait time of 5 seconds
                            iTimeout = 5;
                        }

                        // Wait for web site to stop; check state every second
                        while (iTimeout >= 0)
                        {
                            // As in IIS7WebSiteStart, the loop sleeps up to iTimeout + 1 times: a
                            // timeout of 7 allows up to eight one-second checks.
                            System.Threading.Thread.Sleep(1000);
                            iWaitTime += 1;

                            // Only Stopped ends the wait early; any other state keeps polling
                            // until the counter runs out.
                            if (webSite.State == Microsoft.Web.Administration.ObjectState.Stopped)
                            {
                                break;
                            }

                            iTimeout -= 1;
                        }


                        // A final read after the loop decides between success and code 3.
                        if (webSite.State != Microsoft.Web.Administration.ObjectState.Stopped)
                        {
                            strErrorMsg = "Finished waiting for the web site to stop. Timeout expired.";
                            return 3;
                        }

                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bFound == true)
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' has stopped. Waited " +
                    iWaitTime + " second(s).";
            }
            else
            {
                // A missing site returns 4 without any wait.
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                return 4;
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7WebSiteFindFromPhysicalPath
        //
        //  This function returns the ID's of all web sites that have a virtual directory using the
        //  specified physical path.
        //
        //  INPUTS:
        //     strPath     - Physical path.
        //     iAnySubdir  - 1 = Web site IDs defined with a virtual directory that has the same path as the
        //                       specified path are returned. The virtual directory physical path must match
        //                       exactly the specified path.
        //                   2 = Web site IDs defined with any virtual directory having a physical path that is
        //                       the specified path or lies below it are returned.
        //
        //  OUTPUTS:
        //     strWebSiteIDs - Returned string that identifies the found web sites.
        //     strErrorMsg   - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: path is not specified
        //     2 = Internal error
        //
        //  NOTES:
        //  iAnySubdir: Web site ID defined with virtual directory that has physical path =
        //  C:\MyDir                  <- Found when you specify iAnySubdir=1
        //  C:\MyDir\SubDir1
        //  C:\MyDir\SubDir1\Subdir2  <- All three are found when you specify iAnySubdir=2
        //
        //*******************************************************************************************************
        public int IIS7WebSiteFindFromPhysicalPath(string strPath, int iAnySubdir, ref string strWebSiteIDs,
            ref string strErrorMsg)
        {

            // bAnySubdir is true for every iAnySubdir other than 1, so 0, 2 or any other number
            // selects the subdirectory search.
            bool bAnySubdir;
            int iCounter;
            string strDir = "";
            // The path is compared as returned by the helper, so its exact form matters:
            // "C:\MyDir\" with a trailing backslash needs directories whose path ends the same way
            // to match exactly.
            string strPathFixed = Helper_FixInstallShieldString(strPath);
            // sbIDList holds the result in the form "|id|id|...|".
            StringBuilder sbIDList = new StringBuilder();

            if (String.IsNullOrEmpty(strPathFixed))
            {
                strErrorMsg = "Cannot find web sites. Physical path is not specified.";
                return 1;
            }

            if (iAnySubdir == 1)
            {
                bAnySubdir = false;
            }
            else
            {
                bAnySubdir = true;
            }

            // The leading pipe puts every ID between pipes, so the duplicate test can search for
            // "|id|": in "|1|12|" a search for "|2|" fails, and site 2 is not confused with a
            // substring of 12.
            sbIDList.Append("|");
            // iCounter counts distinct site IDs added, not matching virtual directories.
            iCounter = 0;

            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    foreach (Application app in webSite.Applications)
                    {
                        foreach (VirtualDirectory vDir in app.VirtualDirectories)
                        {
                            // Every virtual directory of every application of every site is
                            // checked, so a site qualifies if any one of its directories matches.
                            strDir = vDir.PhysicalPath;

                            // Physical paths in IIS configuration can hold environment variables
                            // such as %SystemDrive%; expanding them lets a literal path argument
                            // match them. The argument itself is not expanded.
                            strDir = Environment.ExpandEnvironmentVariables(strDir);

                            //found exact match
                            if (string.Equals(strDir, strPathFixed, StringComparison.OrdinalIgnoreCase))
                            {
                                // The exact comparison ignores case, so "c:\mydir" matches
                                // "C:\MyDir". The IndexOf test on the text built so far keeps each
                                // site listed once even when several of its directories match.
                                if (sbIDList.ToString().IndexOf("|" + webSite.Id.ToString() + "|") < 0)
                                {
                                    sbIDList.AppendFormat("{0}|", webSite.Id);
                                    iCounter += 1;
                                }
                            }
                            else if (bAnySubdir && (strDir.StartsWith(strPathFixed + @"\")))
                            {
                                // A backslash is appended before StartsWith so that "C:\MyDir"
                                // matches "C:\MyDir\SubDir1" but not a sibling folder such as
                                // "C:\MyDir2". This branch is reached only when the exact test
                                // failed.
                                if (sbIDList.ToString().IndexOf("|" + webSite.Id.ToString() + "|") < 0)
                                {
                                    sbIDList.AppendFormat("{0}|", webSite.Id);
                                    iCounter += 1;
                                }
                            }

                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // Any failure while reading the configuration discards the partial list and
                // returns 2.
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            // When nothing matches the method still returns 0 and leaves strWebSiteIDs as the
            // caller passed it; only the message reports the miss.
            if (iCounter == 0)
            {
                strErrorMsg = "Did not find any web sites that match the criteria.";
            }
            else
            {
                // With matches, e.g. sites 1 and 3, strWebSiteIDs becomes "|1|3|".
                strWebSiteIDs = sbIDList.ToString();
                strErrorMsg = "Found " + iCounter.ToString() + " web site(s) that match the criteria.";
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7EnumerateApplications
        //
        //  This function returns lists of all IIS applications.
        //
        //  INPUTS:
        //     NONE
        //
        //  OUTPUTS:
        //     strApps     - String that identifies available applications.
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: internal error
        //
        //*******************************************************************************************************
        public int IIS7EnumerateApplications(ref string strApps, ref string strErrorMsg)
        {
            // i is the return code: 0 unless the catch sets 1.
            int i = 0;
            StringBuilder sbApps = new StringBuilder();

            try
            {
                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    foreach (Application app in webSite.Applications)
                    {
                        // Each entry is "siteId@appPath|", so site 1 with a root and a /App1
                        // application yields "1@/|1@/App1|"; the list ends with a pipe but, unlike
                        // the list built by IIS7WebSiteFindFromPhysicalPath, does not start with
                        // one.
                        sbApps.AppendFormat("{0}@{1}|", webSite.Id, app.Path);
                    }
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                i = 1;
            }

            // strApps is assigned even after an exception, so with code 1 it holds the entries
            // gathered before the failure, possibly none. On success strErrorMsg is left as the
            // caller passed it.
            strApps = sbApps.ToString();

            return i;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7ApplicationGetInfo
        //
        //  This function returns info about a given IIS site application.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     strAppName   - Application name.
        //
        //  OUTPUTS:
        //     strInfo     - Application info.
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     2 = Internal error
        //     3 = Application was not found
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7ApplicationGetInfo(string strWebSiteID, string strAppName, ref string strInfo, ref string strErrorMsg)
        {
            // bWebSite and bApp together decide the result: app found gives 0, site found without
            // the app gives 3, no site gives 4.
            bool bWebSite = false;
            bool bApp = false;
            int iReturnCode = 0;
            long lWebSiteID;
            StringBuilder sbInfo = new StringBuilder();

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            // The "/" prefix makes the name an application path: "MyApp" is looked up as "/MyApp",
            // and an empty name looks up "/", the site's root application.
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);


            if (string.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot get application info. Web Site ID is not specified.";
                return 1;
            }


            try
            {
                // The conversion sits inside the main try here, so a non-numeric ID returns 2 with
                // the exception text rather than 1.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);

                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bWebSite = true;

                        foreach (Application app in webSite.Applications)
                        {
                            // string.Compare with ignoreCase set to true makes the lookup
                            // case-insensitive: "myapp" finds "/MyApp".
                            if (string.Compare(app.Path, strAppNameFixed, true) == 0)
                            {
                                bApp = true;

                                // The report is plain text with "\r\n" line ends and tabs showing
                                // nesting: one tab for application properties, two for their
                                // items, three and four for details of configuration elements.
                                sbInfo.AppendFormat("Application '{0}' in web site '{1}' info:\r\n",
                                    app.ToString(),
                                    webSite.Name);


                                // Schema, Attributes, VirtualDirectories, Methods, GetCollection
                                // and ChildElements are each tested for null so that an absent
                                // part adds a placeholder line instead of stopping the report.
                                if (app.Schema == null)
                                {
                                    sbInfo.Append("\tSchema name: '<null>'\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\tSchema name: '{0}'\r\n", app.Schema.Name);
                                }

                                sbInfo.AppendFormat("\tPath: '{0}'\r\n", app.Path);
                                sbInfo.AppendFormat("\tLocally stored: '{0}'\r\n", app.IsLocallyStored.ToString());
                                sbInfo.AppendFormat("\tApplication pool: '{0}'\r\n", app.ApplicationPoolName);
                                sbInfo.AppendFormat("\tEnabled protocols: '{0}'\r\n", app.EnabledProtocols);


                                if (app.Attributes == null)
                                {
                                    sbInfo.Append("\t(No attributes defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\tAttributes (Count: {0}):\r\n", app.Attributes.Count);

                                    foreach (ConfigurationAttribute ca in app.Attributes)
                                    {
                                        // Each attribute becomes one line, indented two tabs, with
                                        // text from Helper_GetConfigAttributeNameAndValue.
                                        sbInfo.AppendFormat("\t\t" + Helper_GetConfigAttributeNameAndValue(ca) + "\r\n");
                                    }
                                }


                                if (app.VirtualDirectories == null)
                                {
                                    sbInfo.Append("\t(No virtual directories defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\tVirtual directories (count: {0}):\r\n", app.VirtualDirectories.Count);

                                    foreach (VirtualDirectory vDir in app.VirtualDirectories)
                                    {
                                        sbInfo.AppendFormat("\t\tVirtual directory '{0}':\r\n", vDir.Path);
                                        sbInfo.AppendFormat("\t\t\tPhysical path: '{0}'\r\n", vDir.PhysicalPath);
                                        // LogonMethod is an enum and is written by its name.
                                        sbInfo.AppendFormat("\t\t\tLogon method: '{0}'\r\n", vDir.LogonMethod.ToString());
                                        sbInfo.AppendFormat("\t\t\tUser name: '{0}'\r\n", vDir.UserName);
                                    }
                                }


                                if (app.Methods == null)
                                {
                                    sbInfo.Append("\t(No methods defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\tMethods (count: {0}):\r\n", app.Methods.Count);

                                    foreach (ConfigurationMethod ce in app.Methods)
                                    {
                                        // Each method line shows its name, its runtime type name
                                        // and the ToString text of its schema object.
                                        sbInfo.AppendFormat("\t\tMethod name: '{0}', type: '{1}', schema: '{2}'\r\n",
                                            ce.Name, ce.GetType().ToString(), ce.Schema);
                                    }

                                }


                                // GetCollection is called once for the null test and again inside
                                // the try to get the collection that is listed.
                                if (app.GetCollection() == null)
                                {
                                    sbInfo.Append("\t(Configuration collection not defined)\r\n");
                                }
                                else
                                {
                                    // This inner try keeps collection failures local: an
                                    // access-denied or any other exception adds one line to the
                                    // report and the method carries on with the child elements
                                    // instead of returning 2.
                                    try
                                    {
                                        ConfigurationElementCollection cec = app.GetCollection();

                                        sbInfo.AppendFormat("\tConfiguration Elements (count: {0}):\r\n", cec.Count);

                                        foreach (ConfigurationElement ce in cec)
                                        {
                                            sbInfo.AppendFormat("\t\tConfig element '{0}' (type: '{1}')\r\n",
                                                ce.ToString(), ce.GetType().ToString());

                                            sbInfo.Append("\t\t\tAttributes:\r\n");

                                            if (ce.Attributes == null)
                                            {
                                                sbInfo.Append("\t\t\t\t(No attributes defined)\r\n");
                                            }
                                            else
                                            {
                                                // This catch handles only
                                                // UnauthorizedAccessException for one element's
                                                // attributes, so an unreadable element is noted and
                                                // the next elements are still listed; any other
                                                // exception here reaches the catches around the
                                                // whole collection and ends the listing.
                                                try
                                                {
                                                    foreach (ConfigurationAttribute ca in ce.Attributes)
                                                    {
                                                        sbInfo.AppendFormat("\t\t\t\t" +
                                                            Helper_GetConfigAttributeNameAndValue(ca) + "\r\n");
                                                    }
                                                }
                                                catch (UnauthorizedAccessException ex)      // Ignore exception 0x80070005 (Access is denied)
                                                {
                                                    sbInfo.AppendFormat("\tUnauthorized Access Exception={0}\r\n", ex.Message);
                                                }
                                            }
                                        }
                                    }
                                    catch (UnauthorizedAccessException ex)      // Ignore exception 0x80070005 (Access is denied)
                                    {
                                        sbInfo.AppendFormat("\tUnauthorized Access Exception={0}\r\n", ex.Message);
                                    }
                                    catch (Exception ex)				// Ignore all other exceptions
                                    {
                                        sbInfo.AppendFormat("\tException={0}\r\n", ex.Message);
                                    }
                                }


                                if (app.ChildElements == null)
                                {
                                    sbInfo.Append("\t(No configuration child elements defined)\r\n");
                                }
                                else
                                {
                                    sbInfo.AppendFormat("\tConfiguration Child Elements (count: {0}):\r\n", app.ChildElements.Count);

                                    List<string> configElementsInfoList = new List<string>();
                                    // Helper_GetAllConfigElementsInfo receives the child elements
                                    // and the application path and fills configElementsInfoList;
                                    // each string it adds is written on its own line indented two
                                    // tabs.
                                    Helper_GetAllConfigElementsInfo(app.ChildElements, app.Path,
                                        ref configElementsInfoList);

                                    foreach (string info in configElementsInfoList)
                                    {
                                        sbInfo.AppendFormat("\t\t{0}\r\n", info);
                                    }
                                }

                                // Only the first application whose path matches is reported.
                                break;
                            }
                        }
                        // Once the site with the ID is handled, the search stops whether or not
                        // the application was found in it.
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                // On an exception the partial report built so far is still handed back in strInfo
                // along with code 2.
                strInfo = sbInfo.ToString();
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bApp == true)
            {
                // strInfo is set only when the application was found; with codes 3 and 4 it keeps
                // the caller's value. On success strErrorMsg is not touched.
                strInfo = sbInfo.ToString();
            }
            else
            {
                if (bWebSite == true)
                {
                    strErrorMsg = "Application '" + strAppNameFixed + "' was not found. ";
                    iReturnCode = 3;        // Application was not found
                }
                else
                {
                    strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                    iReturnCode = 4;        // Web site was not found
                }
            }

            return iReturnCode;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7ApplicationAdd
        //
        //  This function adds a IIS site application.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     strAppName   - Application name.
        //     strAppPool   - Application pool (new or existing).
        //     strPath      - Physical path.
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     1 = Error: application name is not specified
        //     2 = Internal error
        //     3 = Web site was not found
        //
        //  NOTES:
        //  If application already exists, it is left unchanged.
        //
        //*******************************************************************************************************
        public int IIS7ApplicationAdd(string strWebSiteID, string strAppName, string strAppPool,
            string strPath, ref string strErrorMsg)
        {
            // bFound records only the site; the already-exists and name-conflict cases return from
            // inside the loop.
            bool bFound = false;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = Helper_FixInstallShieldString(strAppName);
            string strAppPoolFixed = Helper_FixInstallShieldString(strAppPool);
            // All four arguments pass through the helper, but only the site ID and application
            // name are tested for empty; the pool name and physical path are written as given.
            string strPathFixed = Helper_FixInstallShieldString(strPath);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot add an IIS application: web site ID is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strAppNameFixed))
            {
                strErrorMsg = "Cannot add an IIS application: application name is not specified.";
                return 1;
            }

            try
            {
                // A non-numeric ID throws here and is caught below as code 2.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);

                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bFound = true;

                        foreach (Application app in webSite.Applications)
                        {
                            // An existing application is recognised by the path "/" + name; a
                            // match returns 0 with nothing changed or committed, so calling this
                            // twice with the same name is harmless.
                            if (app.Path == "/" + strAppNameFixed)
                            {              
                                // App already exists
                                strErrorMsg = "Application '" + strAppNameFixed + "' already exists.";
                                return 0;
                            }
                            else
                            {
                                // Only the root application "/" is searched for a virtual
                                // directory with the requested path, since a directory "/Name"
                                // under the root would occupy the same URL as the new application.
                                if (app.Path == "/")
                                {
                                    foreach (VirtualDirectory vDir in app.VirtualDirectories)
                                    {
                                        if (vDir.Path == "/" + strAppNameFixed)
                                        {
                                            // Virtual directory with the same name exists.
                                            strErrorMsg = "Cannot create application: a virtual directory with the same name ('" +
                                                strAppNameFixed + "') already exists.";
                                            // The name conflict returns 2, the same code as an
                                            // internal error, with its own message, and nothing is
                                            // committed.
                                            return 2;
                                        }
                                    }
                                }
                            }
                        }


                        // CreateElement builds an Application that is not yet in the collection;
                        // it gets its path and pool here and is added only after its directory is
                        // set up. A name of "Shop" gives the path "/Shop".
                        Application newApp = webSite.Applications.CreateElement();
                        newApp.Path = "/" + strAppNameFixed;
                        newApp.ApplicationPoolName = strAppPoolFixed;

                        // The application's root virtual directory "/" maps its URL to the
                        // physical folder; it is created and added to the new application before
                        // the application itself is added to the site.
                        VirtualDirectory newVDir = newApp.VirtualDirectories.CreateElement();
                        newVDir.Path = "/";
                        newVDir.PhysicalPath = strPathFixed;
                        newApp.VirtualDirectories.Add(newVDir);

                        // Adding to the site's Applications only stages the change in this
                        // ServerManager; it is written by CommitChanges below.
                        webSite.Applications.Add(newApp);
                        break;
                    }
                }

                if (bFound == true)
                {
                    // The commit runs only when a site matched; with no matching site nothing was
                    // staged.
                    iisManager.CommitChanges();
                }

            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bFound == true)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' has been added to web site '" +
                    strWebSiteIDFixed + "'.";
            }
            else
            {
                strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                // A missing site returns 3 here, while the other application methods use 4 for
                // that case.
                return 3;
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7ApplicationRemove
        //
        //  This function removes a given IIS site application.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     strAppName   - Application name.
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     1 = Error: application name is not specified
        //     2 = Internal error
        //     3 = Application was not found
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7ApplicationRemove(string strWebSiteID, string strAppName, ref string strErrorMsg)
        {
            // The two flags give three outcomes after the loop: app found returns 0, site found
            // without the app returns 3, neither returns 4.
            bool bWebSiteFound = false;
            bool bAppFound = false;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = Helper_FixInstallShieldString(strAppName);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot remove IIS application: web site ID is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strAppNameFixed))
            {
                strErrorMsg = "Cannot remove IIS application: application name is not specified.";
                return 1;
            }

            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);

                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;

                        foreach (Application app in webSite.Applications)
                        {
                            // The lookup ignores case, so a name of "shop" removes an application
                            // at "/Shop".
                            if (string.Compare(app.Path, "/" + strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;

                                webSite.Applications.Remove(app);
                                // Enumeration stops right after the collection is modified, so the
                                // foreach never advances over the changed Applications collection.
                                break;
                            }
                        }

                        break;
                    }
                }

                if (bAppFound == true)
                {
                    // The commit runs only when an application was removed, so a miss writes
                    // nothing.
                    iisManager.CommitChanges();
                }

            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bAppFound == true)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' has been removed from web site '" +
                    strWebSiteIDFixed + "'.";
            }
            else
            {
                if (bWebSiteFound == true)
                {
                    strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                    return 3;
                }
                else
                {
                    strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                    return 4;
                }
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7ApplicationGetUser
        //
        //  This function returns the user of an IIS application.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     strAppName   - Application name.
        //
        //  OUTPUTS:
        //     strUser     - Application user name.
        //     strPassword - Application user password.
        //     strLogonType - Logon type:
        //                    Batch
        //                    ClearText
        //                    Interactive
        //                    Network
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     1 = Error: application name is not specified
        //     2 = Internal error
        //     3 = Application was not found
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7ApplicationGetUser(string strWebSiteID, string strAppName, ref string strUser,
            ref string strPassword, ref string strLogonType, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            long lWebSiteID;

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            // As in IIS7ApplicationGetInfo, the name gets a "/" prefix before the lookup, so an
            // empty name looks up the root application "/".
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot get application user: web site ID is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strAppNameFixed))
            {
                strErrorMsg = "Cannot get application user: application name is not specified.";
                return 1;
            }

            try
            {
                // A non-numeric ID throws here and is caught below as code 2.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);

                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;

                        foreach (Application app in webSite.Applications)
                        {
                            if (string.Compare(app.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;

                                // The credentials come from the application's root virtual
                                // directory, fetched from VirtualDirectories by its path "/".
                                // strPassword receives the Password property as read from
                                // configuration.
                                strUser = app.VirtualDirectories["/"].UserName;
                                strPassword = app.VirtualDirectories["/"].Password;

                                // Batch, ClearText and Interactive are mapped by name; every other
                                // LogonMethod value, Network included, is reported as "Network".
                                if (app.VirtualDirectories["/"].LogonMethod == AuthenticationLogonMethod.Batch)
                                {
                                    strLogonType = "Batch";
                                }
                                else if (app.VirtualDirectories["/"].LogonMethod == AuthenticationLogonMethod.ClearText)
                                {
                                    strLogonType = "ClearText";
                                }
                                else if (app.VirtualDirectories["/"].LogonMethod == AuthenticationLogonMethod.Interactive)
                                {
                                    strLogonType = "Interactive";
                                }
                                else
                                {
                                    strLogonType = "Network";
                                }

                                break;
                            }
                        }
                        break;
                    }
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            // With codes 3 and 4 the user, password and logon-type outputs keep the values the
            // caller passed in.
            if (bAppFound == true)
            {
                // The success message names the user and logon type but not the password.
                strErrorMsg = "Application user: '" + strUser + "' (logon type: '" + strLogonType + "').";
            }
            else
            {
                if (bWebSiteFound == true)
                {
                    strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                    return 3;
                }
                else
                {
                    strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                    return 4;
                }
            }

            return 0;
        }



        //*******************************************************************************************************
        //  METHOD:  IIS7ApplicationSetUser
        //
        //  This function sets the user of an IIS application.
        //
        //  INPUTS:
        //     strWebSiteID - IIS web site ID.
        //     strAppName   - Application name.
        //     strUser      - Application user name.
        //     strPassword     - Application user password (clear text).
        //     strLogonType - Logon type:
        //                    Batch
        //                    ClearText (default)
        //                    Interactive
        //                    Network
        //
        //  OUTPUTS:
        //     strErrorMsg - Error message if an error occurrs.
        //
        //  RETURNS:
        //     0 = Success
        //     1 = Error: web site ID is not specified
        //     1 = Error: application name is not specified
        //     2 = Internal error
        //     3 = Application was not found
        //     4 = Web site was not found
        //
        //  NOTES:
        //  None.
        //
        //*******************************************************************************************************
        public int IIS7ApplicationSetUser(string strWebSiteID, string strAppName, string strUser,
           string strPassword, string strLogonType, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            long lWebSiteID;
            // strLogonTypeUsed records the logon method actually applied, which can differ from
            // the request because of the fallback below; it is what the success message reports.
            string strLogonTypeUsed = "";

            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strUserFixed = Helper_FixInstallShieldString(strUser);
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);
            // The logon type is not validated up front; an unrecognised value is handled by the
            // fallback below rather than rejected.
            string strLogonTypeFixed = Helper_FixInstallShieldString(strLogonType);

            if (string.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot set application user: web site ID is not specified.";
                return 1;
            }

            if (string.IsNullOrEmpty(strAppNameFixed))
            {
                strErrorMsg = "Cannot set application user: application name is not specified.";
                return 1;
            }


            try
            {
                // A non-numeric ID throws here and is caught below as code 2.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);

                ServerManager iisManager = new ServerManager();

                foreach (Site webSite in iisManager.Sites)
                {
                    if (webSite.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;

                        foreach (Application app in webSite.Applications)
                        {
                            if (string.Compare(app.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;

                                // User name and password are written to the root virtual directory
                                // "/" of the application, the same place IIS7ApplicationGetUser
                                // reads them from; they are written as given, even when empty.
                                app.VirtualDirectories["/"].UserName = strUserFixed;
                                app.VirtualDirectories["/"].Password = strPasswordFixed;

                                // The logon type is matched ignoring case, so "batch" selects
                                // Batch.
                                if (string.Compare(strLogonTypeFixed, "Batch", true) == 0)
                                {
                                    app.VirtualDirectories["/"].LogonMethod = AuthenticationLogonMethod.Batch;
                                    strLogonTypeUsed = "Batch";
                                }
                                else if (string.Compare(strLogonTypeFixed, "ClearText", true) == 0)
                                {
                                    app.VirtualDirectories["/"].LogonMethod = AuthenticationLogonMethod.ClearText;
                                    strLogonTypeUsed = "ClearText";
                                }
                                else if (string.Compare(strLogonTypeFixed, "Interactive", true) == 0)
                                {
                                    app.VirtualDirectories["/"].LogonMethod = AuthenticationLogonMethod.Interactive;
                                    strLogonTypeUsed = "Interactive";
                                }
                                else if (string.Compare(strLogonTypeFixed, "Network", true) == 0)
                                {
                                    app.VirtualDirectories["/"].LogonMethod = AuthenticationLogonMethod.Network;
                                    strLogonTypeUsed = "Network";
                                }
                                else
                                {
                                    // Any unrecognised or empty logon type falls back to
                                    // ClearText, so "Kerberos" sets ClearText and the message
                                    // reports "ClearText" instead of failing.
                                    app.VirtualDirectories["/"].LogonMethod = AuthenticationLogonMethod.ClearText;
                                    strLogonTypeUsed = "ClearText";
                                }

                                break;              
                            }
                        }
                        break;
                    }
                }

                if (bAppFound == true)
                {
                    // The commit runs only when the application was found, so an unknown site or
                    // application leaves the configuration untouched.
                    iisManager.CommitChanges();
                }

            }
            catch (Exception exc)
            {
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 2;
            }

            if (bAppFound == true)
            {
                // The message reports the user and the logon method applied, never the password.
                strErrorMsg = "Application user has been set to '" + strUserFixed + "' (logon type: '" +
                    strLogonTypeUsed + "').";
            }
            else
            {
                if (bWebSiteFound == true)
                {
                    strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                    return 3;
                }
                else
                {
                    strErrorMsg = "Web site '" + strWebSiteIDFixed + "' was not found.";
                    return 4;
                }
            }

            return 0;
        }

    }
}
