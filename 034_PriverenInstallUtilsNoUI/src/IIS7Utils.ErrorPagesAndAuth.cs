using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Security.AccessControl;
using System.IO.Compression;
using System.IO;
using System.DirectoryServices;
using System.Data.SqlClient;
using System.Data.Common;
using Microsoft.Win32;
using Microsoft.Web.Administration;

namespace Priveren.InstallUtilsNoUI
{
    public partial class IIS7Utils
    {
        #region Public Methods

        /// <summary>
        /// Configures custom error pages, like 401.htm, for the specified IIS7 virtual directory.
        /// Creates web.config for the directory if necessary.
        /// 
        /// Function return values:
        ///     0 - success
        ///     >0 - error
        /// </summary>
        /// <param name="strWebSiteID">Web Site ID where to set the custom error page</param>
        /// <param name="strAppName">Application name where to set the custom error page (/ for the root app)</param>
        /// <param name="strVirtualDir">Virtual directory name where to set the custom error page (/ for the root vdir)</param>
        /// <param name="lStatusCode">Status code (e.g. 401)</param>
        /// <param name="lSubstatusCode">Sub-status code (e.g. 401.2). -1 to configure for all substatuses.</param>
        /// <param name="strType">Type of error page (FILE or URL)</param>
        /// <param name="strErrorPage">
        /// For FILE, error page absolute path (e.g. %SystemDrive%\inetpub\wwwroot\401.htm)
        /// For URL, URL path (e.g. /forbidden.aspx)
        /// </param>
        /// <param name="strErrorMsg">Out parameter for best case returned message</param>
        /// <returns>Function return values</returns>
        public int IIS7VirtualDirSetErrorPage(
            string strWebSiteID,
            string strAppName,
            string strVirtualDir,
            long lStatusCode,
            long lSubstatusCode,
            string strType,
            string strErrorPage,
            ref string strErrorMsg)
        {
            bool bSiteFound = false;
            bool bAppFound = false;
            bool bVdirFound = false;
            bool bDidReadConfigViaSite = false;
            bool bFoundLockedSection = false;
            bool bErrorNotFoundInSection = true;
            int retVal = 0;
            int iResponseMode;

            // Fix up source parameters received from Install Shield
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            // A leading "/" is always prepended. An empty app name becomes "/", the root app, and
            // that is the form app.Path uses when compared below.
            string strAppNameFixed = @"/" + Helper_FixInstallShieldString(strAppName);
            // An empty vdir name becomes "/", the root vdir of the app. Vdir paths are relative to
            // their app, so the root vdir is also "/".
            string strVirtualDirFixed = @"/" + Helper_FixInstallShieldString(strVirtualDir);
            string strTypeFixed = Helper_FixInstallShieldString(strType);
            string strErrorPageFixed = Helper_FixInstallShieldString(strErrorPage);

            // Check web site ID
            // Note: We allow ID 0 as it can be returned by some IIS API calls when the site was created implicitly
            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot set error page. Web Site ID is not specified.";
                return 1;
            }

            // Check status code
            if (lStatusCode <= 0)
            {
                strErrorMsg = "Cannot set error page. Invalid status code.";
                return 1;
            }

            // Check sub-status code. -1 is acceptable value, and 0 should also be valid...
            if (lSubstatusCode < -1)
            {
                lSubstatusCode = -1;
            }

            // Check found page type
            if (strTypeFixed == "FILE")
            {
                // These values are what the responseMode attribute of an httpErrors error element
                // takes: 0 for File and 1 for ExecuteURL.
                iResponseMode = 0; // File
            }
            else if (strTypeFixed == "URL")
            {
                iResponseMode = 1; // ExecuteURL
            }
            else
            {
                strErrorMsg = "Cannot set error page. Unsupported page type.";
                return 1;
            }

            // Check error page input parameter
            if (String.IsNullOrEmpty(strErrorPageFixed))
            {
                strErrorMsg = "Cannot set error page. Page path is not specified.";
                return 1;
            }

            // Get config section: system.webServer/httpErrors for the specified virtual application and virtual directory
            try
            {
                // Convert source web site ID
                Int64 lWebSiteInstanceID = Convert.ToInt64(strWebSiteIDFixed);

                // Get default config object
                ServerManager mgr = new ServerManager();

                // Enumerate Web Sites
                foreach (Site site in mgr.Sites)
                {
                    // Does the site ID equals supplied one?
                    if (site.Id == lWebSiteInstanceID)
                    {
                        // Web Site is found. Note the fact and continue
                        bSiteFound = true;
                        string strSiteName = site.Name;

                        // Enumerate apps in the Web Site
                        foreach (Microsoft.Web.Administration.Application app in site.Applications)
                        {
                            // Does the app name equals supplied one?
                            if (String.Compare(app.Path, strAppNameFixed, true) == 0)
                            {
                                // Yes! Web App is found. Note the fact and continue
                                bAppFound = true;

                                // Enumerate vdirs in the App
                                foreach (Microsoft.Web.Administration.VirtualDirectory vdir in app.VirtualDirectories)
                                {
                                    // Does the vdir name equals supplied one?
                                    if (String.Compare(vdir.Path, strVirtualDirFixed, true) == 0)
                                    {
                                        // Yes! Vdir is found. Note the fact and continue
                                        bVdirFound = true;
                                        Configuration configuration = null;
                                        string strLockedPath = "";

                                        // Check whether the section is locked
                                        if (1 == IIS7ConfigSectionIsLocked("system.webServer", "httpErrors", ref strLockedPath))
                                        {
                                            bFoundLockedSection = true;
                                            // Locked section: the setting goes to applicationHost.config instead
                                        }
                                        else
                                        {
                                            // Get web.config status for virtual directory
                                            if (strAppNameFixed == "/" && strVirtualDirFixed == "/")
                                            {
                                                configuration = mgr.GetWebConfiguration(strSiteName);
                                            }
                                            else if (strVirtualDirFixed == "/")
                                            {
                                                configuration = mgr.GetWebConfiguration(strSiteName, strAppNameFixed);
                                            }
                                            else if (strAppNameFixed == "/")
                                            {
                                                configuration = mgr.GetWebConfiguration(strSiteName, strVirtualDirFixed);
                                            }
                                            else
                                            {
                                                // App and vdir paths both start with "/", so
                                                // concatenation gives a valid path, for example
                                                // "/app" + "/docs" = "/app/docs".
                                                configuration = mgr.GetWebConfiguration(strSiteName, strAppNameFixed + strVirtualDirFixed);
                                            }
                                        }

                                        // web.config file is not found (not created yet). Retrieve parent/default config
                                        if (configuration == null)
                                        {
                                            bDidReadConfigViaSite = false;
                                            // A locked section also reaches this branch, because
                                            // configuration stays null when the lock check returns
                                            // 1. The change then lands in applicationHost.config.
                                            configuration = mgr.GetApplicationHostConfiguration();

                                            // Failed to retrieve config even from parent level?
                                            if (configuration == null)
                                            {
                                                strErrorMsg = "Failed to retrieve configuration info.";
                                                return 2;
                                            }
                                        }
                                        else
                                        {
                                            // Configuration was found in web.config
                                            bDidReadConfigViaSite = true;
                                        }

                                        // Build full virtual directory path ([WebSiteName][VirtualApplicationName][VirtualDirectoryName]) to use in Location element
                                        string strVirtualDirFullPath;
                                        if (strAppNameFixed == "/" && strVirtualDirFixed == "/")
                                        {
                                            // Root web Site is specified (App name = /, Vdir name = /)
                                            strVirtualDirFullPath = strSiteName;
                                        }
                                        else if (strAppNameFixed == "/")
                                        {
                                            // Only virtual dir is specified (App name = /, Vdir name = something)
                                            strVirtualDirFullPath = strSiteName + strVirtualDirFixed;
                                        }
                                        else if (strVirtualDirFixed == "/")
                                        {
                                            // Only virtual application is specified (App name = something, Vdir name = /)
                                            strVirtualDirFullPath = strSiteName + strAppNameFixed;
                                        }
                                        else
                                        {
                                            // Both app name and vdir name are specified (App name = something, Vdir name = something else)
                                            strVirtualDirFullPath = strSiteName + strAppNameFixed + strVirtualDirFixed;
                                        }

                                        // Get config section
                                        ConfigurationSection section;

                                        if (bDidReadConfigViaSite)
                                        {
                                            // The configuration object was opened at the vdir's
                                            // own path, so the section is read without a location
                                            // path.
                                            section = configuration.GetSection("system.webServer/httpErrors");
                                        }
                                        else
                                        {
                                            // Without a web.config the setting is written to
                                            // applicationHost.config under a location tag. The tag
                                            // is the site name plus the app and vdir paths, for
                                            // example "Default Web Site/app/vdir".
                                            section = configuration.GetSection("system.webServer/httpErrors", strVirtualDirFullPath);
                                        }

                                        // Query succeeded?
                                        if (section == null)
                                        {
                                            strErrorMsg = "Failed to initialize config section 'system.webServer/httpErrors'.";
                                            return 3;
                                        }

                                        // Get collection of errors
                                        ConfigurationElementCollection errorCollection = section.GetCollection();

                                        // Validate config element collection
                                        if (errorCollection == null)
                                        {
                                            strErrorMsg = "Could not get config element collection from section 'system.webServer/httpErrors'.";
                                            return 4;
                                        }

                                        // Enumerate errors
                                        bErrorNotFoundInSection = true;
                                        int i = 1;
                                        foreach (ConfigurationElement errorEntry in errorCollection)
                                        {
                                            // statusCode is read through Convert.ToInt64, while
                                            // the other two fields are cast straight to int.
                                            long errorStatus = Convert.ToInt64(errorEntry["statusCode"]);
                                            int errorSubStatus = (int)errorEntry["subStatusCode"];
                                            int errorResponseMode = (int)errorEntry["responseMode"];
                                            string errorPrefixPath = errorEntry["prefixLanguageFilePath"].ToString();
                                            string errorPath = errorEntry["path"].ToString();
                                            string errorCombinedPath = Helper_CombinePath(errorPrefixPath, errorPath);

                                            // An entry matches only on the exact status and
                                            // sub-status pair. A -1 entry and a 401.2 entry count
                                            // as different entries.
                                            if (errorStatus == lStatusCode && errorSubStatus == lSubstatusCode)
                                            {
                                                // A path stored split into prefixLanguageFilePath
                                                // and path is rebuilt before comparing. Otherwise an
                                                // identical page would look different and be
                                                // rewritten.
                                                if (errorResponseMode == iResponseMode && errorCombinedPath == strErrorPageFixed)
                                                {
                                                    strErrorMsg = "The same error page for this status code is already defined. No need to add.";
                                                    // Nothing was changed, so the method returns early
                                                    // without committing and without the location
                                                    // summary.
                                                    return 0;
                                                }
                                                else
                                                {
                                                    // An error page for this status code is already defined. Override it.
                                                    errorEntry["responseMode"] = iResponseMode;
                                                    // The prefix is cleared so that path alone holds the
                                                    // full page path. An old prefix would otherwise be
                                                    // combined with the new path.
                                                    errorEntry["prefixLanguageFilePath"] = "";
                                                    errorEntry["path"] = strErrorPageFixed;
                                                    // No more of need to add the error, things are ok.
                                                    bErrorNotFoundInSection = false;
                                                    // Only the first matching entry is rewritten. Any
                                                    // later duplicates for the same code are left as
                                                    // they are.
                                                    break;
                                                }
                                            }

                                            i++;
                                        }

                                        // If we didn't change the error then add it as new handler
                                        if (bErrorNotFoundInSection)
                                        {
                                            // Add error
                                            ConfigurationElement error = errorCollection.CreateElement("error");
                                            // A new entry needs statusCode, subStatusCode,
                                            // responseMode and path all set. The empty prefix
                                            // keeps path absolute, the same as an overwritten
                                            // entry.
                                            error["statusCode"] = lStatusCode;
                                            error["subStatusCode"] = lSubstatusCode;
                                            error["responseMode"] = iResponseMode;
                                            error["prefixLanguageFilePath"] = "";
                                            error["path"] = strErrorPageFixed;
                                            errorCollection.Add(error);
                                        }

                                        // Save changes for this vdir
                                        mgr.CommitChanges();
                                        // Leaves the vdir loop once the matching vdir is handled.
                                        // The outer breaks then stop the app and site loops, so
                                        // only one target is changed.
                                        break;
                                    }
                                }
                                break;
                            }
                        }
                        break;
                    }
                }

                // Save changes for this app
                if (bVdirFound)
                {
                    // A second commit after the one inside the loop. The method relies on it being
                    // harmless when nothing else is pending.
                    mgr.CommitChanges();
                }
            }
            catch (Exception exc)
            {
                // Any failure at all, including a bad ID, a missing attribute or a commit error,
                // is reported as code 5 with the full exception text.
                strErrorMsg = "Exception occurred: " + exc.ToString();
                return 5; // Error code for this message
            }

            // Check search results
            if (bVdirFound)
            {
                // -1 is written as the bare status code, "401". Any other sub-status is written as
                // "401.2".
                if (lSubstatusCode < 0)
                {
                    strErrorMsg = "Error page for " + lStatusCode + " has been set ";
                }
                else
                {
                    strErrorMsg = "Error page for " + lStatusCode + "." + lSubstatusCode + " has been set ";
                }
                if (bDidReadConfigViaSite)
                {
                    strErrorMsg = strErrorMsg + "in web.config.";
                }
                else if (bFoundLockedSection)
                {
                    strErrorMsg = strErrorMsg + "in applicationHost.config (section was locked).";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "in applicationHost.config (web.config was not found).";
                }
                // Result codes: 7 means the app was found but not the vdir, 8 the site but not the
                // app, and 9 no site. Each flag is checked from the deepest level down.
                retVal = 0;
            }
            else if (bAppFound)
            {
                strErrorMsg = "Virtual directory '" + strVirtualDirFixed + "' was not found.";
                retVal = 7;
            }
            else if (bSiteFound)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                retVal = 8;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found.";
                retVal = 9;
            }

            return retVal;
        }//IIS7VirtualDirSetErrorPage

        /// <summary>
        /// Enable or disable anonymous authentication for the specified IIS7 virtual directory.
        /// Creates web.config for the directory if necessary.
        /// 
        /// Function return values:
        /// 0 - success
        /// >0 - error
        /// 
        /// </summary>
        /// <param name="strWebSiteID"></param>
        /// <param name="strAppName"></param>
        /// <param name="strVirtualDir"></param>
        /// <param name="lEnable"></param>
        /// <param name="strAnonymousUser"></param>
        /// <param name="strPassword"></param>
        /// <param name="strErrorMsg"></param>
        /// <returns></returns>
        public int IIS7VirtualDirEnableAnonymousAuth(
            string strWebSiteID,
            string strAppName,
            string strVirtualDir,
            long lEnable,
            string strAnonymousUser,
            string strPassword,
            ref string strErrorMsg)
        {
            bool bSiteFound = false;
            bool bAppFound = false;
            bool bVdirFound = false;
            bool bDidReadConfigViaSite = false;
            bool bFoundLockedSection = false;
            int retVal = 0;
            long lWebSiteInstanceID = 0;
            string strSiteName = "";
            string strVirtualDirFullPath = "";
            int iResultCodeFromSectionIsLocked;
            string strLockedPath = "";

            // Fix up source parameters received from Install Shield
            string strWebSiteInstanceIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirFixed = "/" + Helper_FixInstallShieldString(strVirtualDir);
            string strAnonymousUserFixed = Helper_FixInstallShieldString(strAnonymousUser);
            string strPasswordFixed = Helper_FixInstallShieldString(strPassword);
            // Only exactly 1 enables. Every other value, including 0 and -1, disables.
            bool bEnable = false;
            if (lEnable == 1)
            {
                bEnable = true;
            }

            // Validate input parameters
            if (String.IsNullOrEmpty(strWebSiteInstanceIDFixed))
            {
                strErrorMsg = "Cannot enable/disable anonymous authentication: Web Site ID is not specified.";
                return 1;
            }

            // Reset error message
            strErrorMsg = "";

            // Get config section: system.webServer/security/authentication/anonymousAuthentication for the specified virtual application and virtual directory
            try
            {
                lWebSiteInstanceID = Convert.ToInt64(strWebSiteInstanceIDFixed);

                ServerManager mgr = new ServerManager();

                // Enumerate Web Sites
                foreach (Site site in mgr.Sites)
                {
                    if (site.Id == lWebSiteInstanceID)
                    {
                        // Web Site is found. Note the fact and continue
                        bSiteFound = true;
                        strSiteName = site.Name;

                        // Enumerate apps in the Web Site
                        foreach (Microsoft.Web.Administration.Application app in site.Applications)
                        {
                            // Find required app
                            if (String.Compare(app.Path, strAppNameFixed, true) == 0)
                            {
                                // Yes! Web App is found. Note the fact and continue
                                bAppFound = true;

                                // Enumerate vdirs in the App
                                foreach (Microsoft.Web.Administration.VirtualDirectory vdir in app.VirtualDirectories)
                                {
                                    // Find required vdir (case insensitive)
                                    if (String.Compare(vdir.Path, strVirtualDirFixed, true) == 0)
                                    {
                                        // Yes! Vdir is found. Note the fact and continue
                                        bVdirFound = true;
                                        string strSectionPath = "system.webServer/security/authentication";
                                        string strSectionName = "anonymousAuthentication";
                                        string strFullSectionPath = strSectionPath + "/" + strSectionName;
                                        Configuration configuration = null;

                                        // Get lock info
                                        strLockedPath = "";
                                        iResultCodeFromSectionIsLocked = IIS7ConfigSectionIsLocked(strSectionPath, strSectionName, ref strLockedPath);
                                        // 1 means locked. -1 means the lock state could not be
                                        // read, and the code goes on as if unlocked. Any other
                                        // value is treated as unlocked.
                                        if (iResultCodeFromSectionIsLocked == 1)
                                        {
                                            bFoundLockedSection = true;
                                        }
                                        else
                                        {
                                            if (iResultCodeFromSectionIsLocked == -1)
                                            {
                                                // Failed to determine lock status. Just report, but continue as usual...
                                                strErrorMsg = strErrorMsg + "Could not determine if section '" + strFullSectionPath + "' is locked: " + strLockedPath + "\r\n";
                                            }

                                            // Try to get location-specific config. If location config does not exist
                                            // then an exception is generated, that exception is handled in the
                                            // code further below by getting default configuration
                                            
                                            try
                                            {
                                                // Get web.config status for virtual directory
                                                if (strAppNameFixed == "/" && strVirtualDirFixed == "/")
                                                {
                                                    configuration = mgr.GetWebConfiguration(strSiteName);
                                                }
                                                else if (strVirtualDirFixed == "/")
                                                {
                                                    configuration = mgr.GetWebConfiguration(strSiteName, strAppNameFixed);
                                                }
                                                else if (strAppNameFixed == "/")
                                                {
                                                    configuration = mgr.GetWebConfiguration(strSiteName, strVirtualDirFixed);
                                                }
                                                else
                                                {
                                                    configuration = mgr.GetWebConfiguration(strSiteName, strAppNameFixed + strVirtualDirFixed);
                                                }
                                            }
                                            catch
                                            {
                                                // Do not fail if we can't retrieve location-specific config. Just set ussing default parameters inside the code below
                                                configuration = null;
                                            }
                                        }

                                        // Set before the null check. It stays true only when a
                                        // web.config configuration was obtained.
                                        bDidReadConfigViaSite = true;

                                        // web.config file is not found (not created yet). Retrieve parent/default config
                                        if (configuration == null)
                                        {
                                            bDidReadConfigViaSite = false;
                                            configuration = mgr.GetApplicationHostConfiguration();

                                            // Failed to retrieve config even from parent level?
                                            if (configuration == null)
                                            {
                                                strErrorMsg = strErrorMsg + "Failed to retrieve configuration info.";
                                                return 2;
                                            }
                                        }

                                        // Build full virtual directory path ([WebSiteName][VirtualApplicationName][VirtualDirectoryName]) to use in Location element
                                        if (strAppNameFixed == "/" && strVirtualDirFixed == "/")
                                        {
                                            // Root web Site is specified (App name = /, Vdir name = /)
                                            strVirtualDirFullPath = strSiteName;
                                        }
                                        else if (strAppNameFixed == "/")
                                        {
                                            // Only virtual dir is specified (App name = /, Vdir name = something)
                                            strVirtualDirFullPath = strSiteName + strVirtualDirFixed;
                                        }
                                        else if (strVirtualDirFixed == "/")
                                        {
                                            // Only virtual application is specified (App name = something, Vdir name = /)
                                            strVirtualDirFullPath = strSiteName + strAppNameFixed;
                                        }
                                        else
                                        {
                                            // Both app name and vdir name are specified (App name = something, Vdir name = something else)
                                            strVirtualDirFullPath = strSiteName + strAppNameFixed + strVirtualDirFixed;
                                        }

                                        // Get config section
                                        ConfigurationSection section;

                                        if (bDidReadConfigViaSite)
                                        {
                                            section = configuration.GetSection(strFullSectionPath);
                                        }
                                        else
                                        {
                                            // The fallback writes into a location element for the
                                            // vdir's full path in applicationHost.config.
                                            section = configuration.GetSection(strFullSectionPath, strVirtualDirFullPath);
                                        }

                                        // Query succeeded?
                                        if (section == null)
                                        {
                                            strErrorMsg = strErrorMsg + "Failed to get config section '" + strFullSectionPath + "'.";
                                            return 3;
                                        }

                                        try
                                        {
                                            // Set enable attribute value
                                            section.GetAttribute("enabled").Value = bEnable;

                                            // User credentials should be set only when we enable section. Otherwise
                                            // credential properties seem to be removed completely, along with the anonymous user name
                                            if (bEnable && String.IsNullOrEmpty(strAnonymousUserFixed) == false)
                                            {
                                                section.GetAttribute("userName").Value = strAnonymousUserFixed;
                                                section.GetAttribute("password").Value = strPasswordFixed;
                                            }

                                            // Save all changes
                                            mgr.CommitChanges();
                                            // Leaves the vdir loop after the commit.
                                            break;
                                        }
                                        catch (Exception exc)
                                        {
                                            strErrorMsg = strErrorMsg + "Exception occurred when attempting to enable/disable anonymous auth: " + exc.ToString();
                                            return 5; // Error code for this message
                                        }
                                    }
                                }
                                break;
                            }
                        }
                        break;
                    }
                }

                // Save changes for the app
                if (bVdirFound)
                {
                    // A second commit after the one inside the loop, with no further pending
                    // edits.
                    mgr.CommitChanges();
                }
            }
            catch (Exception exc)
            {
                strErrorMsg = strErrorMsg + "Exception occurred: " + exc.ToString();
                return 5; // Error code for this message
            }

            // Check search results
            if (bVdirFound)
            {
                if (bEnable)
                {
                    strErrorMsg = strErrorMsg + "Anonymous authentication has been enabled (location path: '" + strVirtualDirFullPath + "') ";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Anonymous authentication has been disabled (location path: '" + strVirtualDirFullPath + "') ";
                }
                // After the fallback the flag is false. A locked section then reports "section was
                // locked" ahead of "not found".
                if (bDidReadConfigViaSite)
                {
                    strErrorMsg = strErrorMsg + "in web.config ";
                }
                else if (bFoundLockedSection)
                {
                    strErrorMsg = strErrorMsg + "in applicationHost.config (section was locked) ";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "in applicationHost.config (web.config was not found) ";
                }
                retVal = 0;
            }
            else if (bAppFound)
            {
                strErrorMsg = "Virtual directory '" + strVirtualDirFixed + "' was not found.";
                retVal = 7;
            }
            else if (bSiteFound)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                retVal = 8;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteInstanceIDFixed + "' was not found.";
                retVal = 9;
            }

            return retVal;
        }//IIS7VirtualDirEnableAnonymousAuth
        #endregion
    }
}
