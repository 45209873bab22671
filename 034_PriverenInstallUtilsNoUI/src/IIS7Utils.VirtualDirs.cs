/*
 * Reads and edits IIS virtual directories through Microsoft.Web.Administration, addressing each
 * one by a numeric site ID, an application name and a virtual directory name. Each public method
 * opens its own ServerManager, walks the sites, then the applications, then the virtual
 * directories until it reaches the match, and returns an integer status code. On failure, and on
 * some successes, it also sets a message through strErrorMsg. The application and directory names
 * get a leading "/" so they can be compared with IIS paths, and an empty name becomes the root
 * "/". Methods that write call CommitChanges only after the target has been found, so a lookup
 * that misses leaves the configuration untouched. The two attribute methods resolve the site ID to
 * its name and build a location path, then descend from a configuration section through a
 * slash-separated chain of child elements to one attribute.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Security.Principal;
using System.DirectoryServices;

using Microsoft.Web.Administration;

namespace Priveren.InstallUtilsNoUI
{
    public partial class IIS7Utils
    {
        /// <summary>
        /// Lists every virtual directory of every application of every site as one string, and
        /// returns 0 on success or 1 if ServerManager throws.
        /// </summary>
        public int IIS7EnumerateVirtualDirs(ref string strVirtDirs, ref string strErrorMsg)
        {
            int intRetVal = 0;
            // Each entry is written as "siteId@appPath@vdirPath|", so the root directory of the
            // root application of site 1 gives "1@/@/|". Every entry, including the last, ends
            // with a pipe.
            StringBuilder sb = new StringBuilder();
            try
            {
                ServerManager sManager = new ServerManager();
                SiteCollection sc = sManager.Sites;
                foreach (Site s in sc)
                {
                    foreach (Application a in s.Applications)
                    {
                        foreach (VirtualDirectory vd in a.VirtualDirectories)
                        {
                            sb.AppendFormat("{0}@{1}@{2}|", s.Id, a.Path, vd.Path);
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // The builder is copied out after the catch as well, so on failure strVirtDirs
                // still holds the entries gathered before the exception.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                intRetVal = 1;
            }
            strVirtDirs = sb.ToString();
            return intRetVal;
        }

        /// <summary>
        /// Deletes one non-root virtual directory and commits. It returns 0 when the directory is
        /// removed, 1 for a missing site ID or a root directory name, 2 for any exception, 3 when
        /// the directory is missing, 4 when the application is missing and 5 when the site is
        /// missing. Every outcome sets a message.
        /// </summary>
        public int IIS7VirtualDirRemove(string strWebSiteID, string strAppName, string strVirtualDirName, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            bool bVirtDirFound = false;
            int intRetVal = 0;

            long lWebSiteID;
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            // An empty application name becomes "/", which is the path of the site's root
            // application. A name such as "MyApp" becomes "/MyApp", matching the form of
            // Application.Path.
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            // With the "/" prefix, an empty directory name turns into "/", and the check below
            // rejects it.
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDirName);
            StringBuilder sb = new StringBuilder();

            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot remove virtual directory: Web Site ID is not specified.";
                return 1;
            }
            // Default virtual directory is assigned to the application root and has name '/'
            if (strVirtualDirNameFixed == "/")
            {
                strErrorMsg = "Removing default virtual directories is not supported.";
                return 1;
            }
            try
            {
                // A non-numeric or out-of-range ID makes Convert.ToInt64 throw, and the catch
                // reports that as status 2.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                ServerManager sManager = new ServerManager();
                SiteCollection sc = sManager.Sites;
                foreach (Site s in sc)
                {
                    // Site IDs are compared as longs, so "0001" and "1" select the same site.
                    if (s.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;
                        foreach (Application a in s.Applications)
                        {
                            // The comparison ignores case, so "/myapp" matches an application
                            // whose path is "/MyApp".
                            if (String.Compare(a.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;
                                VirtualDirectory virtDirTarget = null;
                                foreach (VirtualDirectory vd in a.VirtualDirectories)
                                {
                                    if (String.Compare(vd.Path, strVirtualDirNameFixed, true) == 0)
                                    {
                                        bVirtDirFound = true;
                                        virtDirTarget = vd;
                                        break;
                                    }
                                }
                                // If the application exists but has no matching directory, the
                                // loop exits here without removing anything, and bAppFound alone
                                // later selects status 3.
                                if (!bVirtDirFound)
                                {
                                    break;
                                }
                                // Removal happens after the search loop has been left, so the
                                // collection is not changed while it is being enumerated.
                                a.VirtualDirectories.Remove(virtDirTarget);							    
                                break;
                            }
                        }
                        // Only the first site whose ID matches is searched. The loop stops there
                        // whether or not the application or directory was found.
                        break;
                    }
                }

                // Nothing is committed unless a directory was actually removed, so a miss makes no
                // changes on disk.
                if (bVirtDirFound)
                {
                    sManager.CommitChanges();
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                intRetVal = 2;
                return intRetVal;
            }
            
            // The flags are checked from the most specific to the least specific. A found
            // directory implies a found application and site, so each message names the deepest
            // level that failed.
            if (bVirtDirFound)
            {
                strErrorMsg = "Virtual directory '" + strWebSiteIDFixed + strAppNameFixed + strVirtualDirNameFixed + "' has been removed.";
                intRetVal = 0;
            }
            else if (bAppFound)
            {
                strErrorMsg = "Virtual directory '" + strVirtualDirNameFixed + "' was not found in application '" + strAppNameFixed + "' in website '" + strWebSiteIDFixed + "'.";
                intRetVal = 3;
            }
            else if (bWebSiteFound)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' was not found in website '" + strWebSiteIDFixed + "'.";
                intRetVal = 4;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found.";
                intRetVal = 5;
            }
            return intRetVal;
        }

        /// <summary>
        /// Builds a multi-line, tab-indented text report of one virtual directory into strInfo. It
        /// returns the same status codes as the remove method (0, 1, 2, 3, 4, 5), but on success it
        /// leaves strErrorMsg unchanged.
        /// </summary>
        public int IIS7VirtualDirGetInfo(string strWebSiteID, string strAppName, string strVirtualDirName, ref string strInfo, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            bool bVirtDirFound = false;
            int intRetVal = 0;

            long lWebSiteID;
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDirName);
            StringBuilder sb = new StringBuilder();

            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot get virtual directory info. Web Site ID is not specified.";
                return 1;
            }
            
            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                ServerManager sManager = new ServerManager();
                SiteCollection sc = sManager.Sites;
                foreach (Site s in sc)
                {
                    if (s.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;
                        foreach (Application a in s.Applications)
                        {
                            if (String.Compare(a.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;
                                foreach (VirtualDirectory vd in a.VirtualDirectories)
                                {
                                    if (String.Compare(vd.Path, strVirtualDirNameFixed, true) == 0)
                                    {
                                        bVirtDirFound = true;
                                        // Each report line ends with "\r\n". Nested items get one
                                        // more tab per level, so attributes of configuration
                                        // elements sit four tabs deep.
                                        sb.AppendFormat("Virtual directory '{0}' info:\r\n", vd.ToString());
                                        sb.AppendFormat("\tPhysical path: '{0}'\r\n", vd.PhysicalPath);
                                        sb.AppendFormat("\tLogon method: '{0}'\r\n", vd.LogonMethod.ToString());
                                        sb.AppendFormat("\tUser name: '{0}'\r\n", vd.UserName);
                                        if (vd.Attributes == null)
                                        {
                                            sb.Append("\t(No attributes defined)\r\n");
                                        }
                                        else
                                        {
                                            sb.AppendFormat("\tAttributes (Count: {0}):\r\n", vd.Attributes.Count);
                                            foreach (ConfigurationAttribute attr in vd.Attributes)
                                            {
                                                // The line for each attribute is produced by
                                                // Helper_GetConfigAttributeNameAndValue.
                                                sb.AppendFormat("\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                                            }
                                        }
                                        if (vd.Methods == null)
                                        {
                                            sb.Append("\t(No methods defined)\r\n");
                                        }
                                        else
                                        {
                                            sb.AppendFormat("\tMethods (count: {0}):\r\n", vd.Methods.Count);
                                            foreach (ConfigurationMethod method in vd.Methods)
                                            {
                                                // The type printed is the runtime type of the
                                                // ConfigurationMethod object, not a type taken from
                                                // the schema.
                                                sb.AppendFormat("\t\tMethod name: '{0}', type: '{1}', schema: '{2}'\r\n", method.Name, method.GetType().ToString(), method.Schema);
                                            }
                                        }
                                        if (vd.GetCollection() == null)
                                        {
                                            sb.Append("\t(Configuration collection not defined)\r\n");
                                        }
                                        else
                                        {
                                            // This inner try keeps an access or other error from
                                            // reading the element collection out of the outer
                                            // catch. The error is added to the report as one line
                                            // and the report continues with the child elements.
                                            try
                                            {
                                                ConfigurationElementCollection elements = vd.GetCollection();
                                                sb.AppendFormat("\tConfiguration Elements (count: {0}):\r\n", elements.Count);
                                                foreach (ConfigurationElement element in elements)
                                                {
                                                    sb.AppendFormat("\t\tConfig element '{0}' (type: '{1}')\r\n", element.ToString(), element.GetType().ToString());
                                                    sb.Append("\t\t\tAttributes:\r\n");
                                                    if (element.Attributes == null)
                                                    {
                                                        sb.Append("\t\t\t\t(No attributes defined)\r\n");
                                                    }
                                                    else
                                                    {
                                                        // A denied read of one element's attributes is
                                                        // logged inline, and the loop goes on to the next
                                                        // element.
                                                        try
                                                        {
                                                            foreach (ConfigurationAttribute attr in element.Attributes)
                                                            {
                                                                sb.AppendFormat("\t\t\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                                                            }
                                                        }
                                                        catch (UnauthorizedAccessException ex)
                                                        {
                                                            sb.AppendFormat("\tUnauthorized Access Exception={0}\r\n", ex.Message);
                                                        }
                                                    }
                                                }
                                            }
                                            catch (UnauthorizedAccessException ex)
                                            {
                                                sb.AppendFormat("\tUnauthorized Access Exception={0}\r\n", ex.Message);
                                            }
                                            catch (Exception ex)
                                            {
                                                sb.AppendFormat("\tException={0}\r\n", ex.Message);
                                            }
                                        }
                                        // Get child elements
                                        if (vd.ChildElements == null)
                                        {
                                            sb.Append("\t(No configuration child elements defined)\r\n");
                                        }
                                        else
                                        {
                                            sb.AppendFormat("\tConfiguration Child Elements (count: {0}):\r\n", vd.ChildElements.Count);
                                            List<string> configElementsInfo = new List<string>();
                                            // Helper_GetAllConfigElementsInfo fills
                                            // configElementsInfo, starting from the directory's
                                            // child elements and path, and each resulting string
                                            // becomes one report line.
                                            Helper_GetAllConfigElementsInfo(vd.ChildElements, vd.Path, ref configElementsInfo);
                                            foreach (string configInfo in configElementsInfo)
                                            {
                                                sb.AppendFormat("\t\t{0}\r\n", configInfo);
                                            }
                                        }
                                        // These three breaks end the directory, application and
                                        // site loops after the first match at each level, so only
                                        // one directory is ever reported.
                                        break;
                                    }
                                }
                                break;
                            }
                        }
                        break;
                    }
                }                
            }
            catch (System.Exception ex)
            {
                // On an exception the partial report is still returned, so the caller can see how
                // far the report got before it failed.
                strInfo = sb.ToString();
                strErrorMsg = "Exception occurred: " + ex.ToString();
                intRetVal = 2;
                return intRetVal;
            }

            if (bVirtDirFound)
            {
                // strInfo is written only when the directory was found. On statuses 3 to 5 it
                // keeps whatever value the caller passed in.
                strInfo = sb.ToString();
                intRetVal = 0;
            }
            else if (bAppFound)
            {
                strErrorMsg = "Virtual directory '" + strVirtualDirNameFixed + "' was not found. ";
                intRetVal = 3;
            }
            else if (bWebSiteFound)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' was not found. ";
                intRetVal = 4;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                intRetVal = 5;
            }
            return intRetVal;
        }

        /// <summary>
        /// Looks up the physical path of one virtual directory and returns it through strPath. It
        /// uses the same site, application and directory search and the same status codes 0 to 5 as
        /// the methods above.
        /// </summary>
        public int IIS7VirtualDirGetPhysicalPath(string strWebSiteID, string strAppName, string strVirtualDir, ref string strPath, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            bool bVirtDirFound = false;
            int intRetVal = 0;

            long lWebSiteID;
            string strPhysicalPath = "";
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDir);
            StringBuilder sb = new StringBuilder();

            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot get virtual directory info. Web Site ID is not specified.";
                return 1;
            }

            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                ServerManager sManager = new ServerManager();
                SiteCollection sc = sManager.Sites;
                foreach (Site s in sc)
                {
                    if (s.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;
                        foreach (Application a in s.Applications)
                        {
                            if (String.Compare(a.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;
                                foreach (VirtualDirectory vd in a.VirtualDirectories)
                                {
                                    if (String.Compare(vd.Path, strVirtualDirNameFixed, true) == 0)
                                    {
                                        bVirtDirFound = true;
                                        // The path is held in a local and copied to strPath only
                                        // after the lookup succeeds, so strPath is left unchanged
                                        // on every failure.
                                        strPhysicalPath = vd.PhysicalPath;
                                        break;
                                    }
                                }
                                break;
                            }                            
                        }
                        break;
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                intRetVal = 2;
                return intRetVal;
            }

            if (bVirtDirFound)
            {
                strPath = strPhysicalPath;
                intRetVal = 0;
            }
            else if (bAppFound)
            {
                // The message joins the site ID and both names with no separator except their
                // leading slashes. For example, "1", "/MyApp" and "/img" give "1/MyApp/img".
                strErrorMsg = "Virtual directory '" + strWebSiteIDFixed + strAppNameFixed + strVirtualDirNameFixed + "' was not found. ";
                intRetVal = 3;
            }
            else if (bWebSiteFound)
            {
                strErrorMsg = "Application '" + strWebSiteIDFixed + strAppNameFixed + "' was not found. ";
                intRetVal = 4;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                intRetVal = 5;
            }

            return intRetVal;
        }

        /// <summary>
        /// Sets the physical path of one virtual directory and commits. Its status numbering
        /// differs from its siblings: 0 for success, 1 for a missing site ID or path, 4 for any
        /// exception, 5 when the directory is missing, 6 when the application is missing and 7 when
        /// the site is missing.
        /// </summary>
        public int IIS7VirtualDirSetPhysicalPath(string strWebSiteID, string strAppName, string strVirtualDir, string strPath, ref string strErrorMsg)
        {
            bool bWebSiteFound = false;
            bool bAppFound = false;
            bool bVirtDirFound = false;
            int intRetVal = 0;

            long lWebSiteID;
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDir);
            string strPathFixed = Helper_FixInstallShieldString(strPath);

            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot set physical path. Web Site name is not specified.";
                return 1;
            }
            // An empty target path is rejected before IIS is touched, so a directory is never
            // given a blank physical path by this method.
            if (String.IsNullOrEmpty(strPathFixed))
            {
                strErrorMsg = "Cannot set physical path. The path is not specified.";
                return 1;
            }

            try
            {
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                ServerManager sManager = new ServerManager();
                SiteCollection sc = sManager.Sites;
                foreach (Site s in sc)
                {
                    if (s.Id == lWebSiteID)
                    {
                        bWebSiteFound = true;
                        foreach (Application a in s.Applications)
                        {
                            if (String.Compare(a.Path, strAppNameFixed, true) == 0)
                            {
                                bAppFound = true;
                                foreach (VirtualDirectory vd in a.VirtualDirectories)
                                {
                                    if (String.Compare(vd.Path, strVirtualDirNameFixed, true) == 0)
                                    {
                                        bVirtDirFound = true;
                                        // The assignment only changes the in-memory ServerManager
                                        // model. It reaches the configuration file only through
                                        // the CommitChanges call below.
                                        vd.PhysicalPath = strPathFixed;
                                        break;
                                    }
                                }
                                break;
                            }
                        }
                        break;
                    }
                }

                if (bVirtDirFound)
                {
                    // The commit is inside the try, so a failed write, for example from missing
                    // permissions, is reported as status 4 rather than success.
                    sManager.CommitChanges();
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                // Exceptions here map to 4, while the other methods in this file use 2 for the
                // same case. Callers must read the codes per method.
                intRetVal = 4;
                return intRetVal;
            }

            if (bVirtDirFound)
            {
                strErrorMsg = "Physical path has been set to '" + strPathFixed + "'.";
                intRetVal = 0;
            }
            else if (bAppFound)
            {
                strErrorMsg = "Virtual directory '" + strVirtualDirNameFixed + "' was not found.";
                intRetVal = 5;
            }
            else if (bWebSiteFound)
            {
                strErrorMsg = "Application '" + strAppNameFixed + "' was not found.";
                intRetVal = 6;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found.";
                intRetVal = 7;
            }
            return intRetVal;
        }

        /// <summary>
        /// Reads one configuration attribute at a virtual directory's location path. It returns 0
        /// with the value in strValue, 1 for missing inputs, 2 for errors during the site lookup or
        /// when reading the value, 3 when the site or the location path is missing, 4 when the
        /// section or an element is missing, and 5 when the attribute is missing.
        /// </summary>
        public int IIS7VirtualDirGetAttributeValue(
            string strWebSiteID,
            string strAppName,
            string strVirtualDir,
            string strSectionGroup,
            string strSection,
            string strAttribute,
            ref string strValue,
            ref string strErrorMsg)
        {
            long lWebSiteID;
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strWebSiteFriendlyName = null;
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDir);
            string strSectionGroupFixed = Helper_FixInstallShieldString(strSectionGroup);
            string strSectionFixed = Helper_FixInstallShieldString(strSection);
            string strAttributeNameFixed = Helper_FixInstallShieldString(strAttribute);
            // The runtime type of the value is captured only for the summary message that is
            // placed in strErrorMsg on success.
            string strValueDataType = "";
            string strVDPath;
            
            ServerManager serverMgr = null;
            Configuration appHostCfg = null;
            ConfigurationSection cfgSection = null;
            ConfigurationElement cfgElem = null;
            ConfigurationAttribute cfgAttr = null;

            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Web site ID is not specified.";
                return 1; 
            }
            if (String.IsNullOrEmpty(strSectionGroupFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Section group is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strSectionFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Section is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strAttributeNameFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Attribute name is not specified.";
                return 1;
            }
            
            try
            {
                // A non-numeric ID throws here and is reported as status 2 by the first catch.
                lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                serverMgr = new ServerManager();
                // Translate web site ID to its friendly name
                foreach (Site s in serverMgr.Sites)
                {
                    // The loop does not break, so if several sites matched, the name of the last
                    // one would be used. A site whose name is empty is treated as not found.
                    if (s.Id == lWebSiteID)
                    {
                        strWebSiteFriendlyName = s.Name;
                    }
                }
                if (String.IsNullOrEmpty(strWebSiteFriendlyName))
                {
                    strErrorMsg = "Web site '" + lWebSiteID + "' was not found.";
                    return 3;
                }

                // Make sure the Virtual Directory exists in the web site by checking for its location path
                // to protect us from creating a configuration element for a non-existent virtual directory.
                appHostCfg = serverMgr.GetApplicationHostConfiguration();
                // Determine location path for the virtual directory.
                if (strAppNameFixed == "/" && strVirtualDirNameFixed == "/")
                {
                    strVDPath = strWebSiteFriendlyName;	// IIS overrides anything you pass if this situation exists
                }
                else if (strAppNameFixed == "/")
                {
                    // For the root application, the location path is the site name followed by the
                    // directory path. For example, "Site1" and "/img" give "Site1/img".
                    strVDPath = strWebSiteFriendlyName + strVirtualDirNameFixed;
                }
                else if (strVirtualDirNameFixed == "/")
                {
                    // For the root directory of a non-root application, the path is the site name
                    // followed by the application path, such as "Site1/MyApp".
                    strVDPath = strWebSiteFriendlyName + strAppNameFixed;
                }
                else
                {
                    // The full form joins all three parts, such as "Site1/MyApp/img". This is
                    // compared with the location entries below.
                    strVDPath = strWebSiteFriendlyName + strAppNameFixed + strVirtualDirNameFixed;
                }

                bool bVDExists = false;

                // First see if the custom IIS settings already exists. If not return an error so we 
                //  don't blindly create a virtual directory that may not have even existed when this
                //  function was called.
                foreach (string strPath in appHostCfg.GetLocationPaths())
                {
                    // The location path must match exactly, apart from case. A directory that
                    // exists in IIS but has no location entry of its own still fails this test and
                    // returns 3.
                    if (string.Equals(strPath, strVDPath, System.StringComparison.OrdinalIgnoreCase))
                    {
                        bVDExists = true;
                    }
                }

                if (!bVDExists)
                {
                    strErrorMsg = "Did not find any custom settings for virtual dir '" + strWebSiteFriendlyName + strAppNameFixed + strVirtualDirNameFixed + "'.";
                    return 3;
                }
            }
            catch (System.Exception ex)
            {               
                strErrorMsg = "Exception occurred: " + ex.ToString();
				return 2;
            }

            try
            {
                // The section string is split on "/". Its first part is joined to the group to
                // name the section, and each later part names a child element one level deeper.
                // For example, group "g" with section "a/b/c" reads section "g/a", then element
                // "b", then "c", and takes the attribute from "c".
                string[] strSections = strSectionFixed.Split(new char[] { '/' });
                // The first part of section name is added to the provided section group name (prefix)
                string strSectionNameFixed = strSectionGroupFixed + "/" + strSections[0];

                // Retrieve the section based on the virtual directory path, the section group and section name.
                cfgSection = appHostCfg.GetSection(strSectionNameFixed, strVDPath);
                if (cfgSection == null)
                {
                    strErrorMsg = "Section '" + strSectionNameFixed + "' was not found.";
                    return 4;
                }
                // Get the attribute from the section
                if (strSections.Length == 1) // No subsections specified, just the section name
                {
                    // With a single part, the attribute is read directly from the section itself.
                    cfgAttr = cfgSection.GetAttribute(strAttributeNameFixed);  
                    if (cfgAttr == null)
                    {
                        strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[0] + "'.";
                        return 5;
                    }
                }
                else // Navigate first to the subelement
                {
                    // strSections[1] is always the first child step under the section, and a
                    // missing element returns 4 before any attribute is looked up.
                    cfgElem = cfgSection.GetChildElement(strSections[1]);
                    if (cfgElem == null)
                    {
                        strErrorMsg = "Element '" + strSections[1] + "' was not found.";
                        return 4;
                    }
                    if (strSections.Length == 2) // No more subsections, get the attribute from here
                    {
                        cfgAttr = cfgElem.GetAttribute(strAttributeNameFixed);
                        if (cfgAttr == null)
                        {
                            strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[1] + "'.";
                            return 5;
                        }
                    }
                    else // Navigate to further level
                    { 
                        // Each later part replaces cfgElem with its own child, so after the loop
                        // cfgElem is the deepest element named in the section string.
                        for (int i = 2; i < strSections.Length; i++)
                        {
                            cfgElem = cfgElem.GetChildElement(strSections[i]);
                            if (cfgElem == null)
                            {
                                strErrorMsg = "Element '" + strSections[i] + "' was not found.";
                                return 4;
                            }
                        }
                        // The attribute is always taken from the last element in the chain. The
                        // error message names that last part.
                        cfgAttr = cfgElem.GetAttribute(strAttributeNameFixed);
                        if (cfgAttr == null)
                        {
                            strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[strSections.Length-1] + "'.";
                            return 5;
                        }
                    }
                }                
            }
            catch (System.Exception ex)
            {
                strErrorMsg = ex.ToString();
                // Any exception in this block, such as GetSection or GetChildElement throwing for
                // an unknown name, is reduced to one "not found" message with status 4. The
                // exception text is not returned.
                strErrorMsg = "Element '" + strSectionGroupFixed + "/" + strSectionFixed + "' or attribute '" + strAttributeNameFixed + "' was not found.";
                return 4;
            }

            try
            {
                // An attribute that exists but has no value counts as success. It returns 0 with
                // an empty strValue and an explanatory message.
                if (cfgAttr.Value == null)
                {
                    strErrorMsg = "Attribute '" + strAttributeNameFixed + "' is not assigned any value.";
                    strValue = "";
                    return 0;
                }

                strValueDataType = cfgAttr.Value.GetType().ToString();
                // The value is returned as text through ToString, so a boolean comes back as
                // "True" or "False" and a TimeSpan in its standard form, for example "00:20:00".
                strValue = cfgAttr.Value.ToString();
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }
            
            // On success strErrorMsg carries a summary such as 'name'='value' (System.Int32)
            // rather than an error.
            strErrorMsg = "'" + strAttributeNameFixed + "'='" + strValue + "' (" + strValueDataType + ")";		
		    return 0;
        }

        /// <summary>
        /// Writes one configuration attribute at a virtual directory's location path and commits.
        /// The new string is converted to the type of the attribute's current value. It returns 0
        /// on success, 1 for missing inputs, 2 for lookup, conversion or commit exceptions, 3 when
        /// the site or directory is missing, 4 when the section or an element is missing, 5 when
        /// the attribute is missing, 8 for an unsupported type and 9 for a bad time span.
        /// </summary>
        public int IIS7VirtualDirSetAttributeValue(
            string strWebSiteID,
            string strAppName,
            string strVirtualDir,
            string strSectionGroup,
            string strSection,
            string strAttribute,
            string strValue,
            ref string strErrorMsg)
        {
            bool bWebSiteFound, bSectionFound;
            long lWebSiteID;
            string strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            string strWebSiteFriendlyName = null;
            string strAppNameFixed = "/" + Helper_FixInstallShieldString(strAppName);
            string strVirtualDirNameFixed = "/" + Helper_FixInstallShieldString(strVirtualDir);
            string strSectionGroupFixed = Helper_FixInstallShieldString(strSectionGroup);
            string strSectionFixed = Helper_FixInstallShieldString(strSection);
            string strAttributeNameFixed = Helper_FixInstallShieldString(strAttribute);
            // The value is run through the same helper as the names before it is parsed or stored.
            string strValueFixed = Helper_FixInstallShieldString(strValue);
            string strValueDataType;
            string strSectionPath;

            ServerManager serverMgr = null;
            Configuration appHostCfg = null;
            ConfigurationSection cfgSection = null;
            ConfigurationElement cfgElem = null;
            ConfigurationAttribute cfgAttr = null;


            if (String.IsNullOrEmpty(strWebSiteIDFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Web site ID is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strSectionGroupFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Section group is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strSectionFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Section is not specified.";
                return 1;
            }
            if (String.IsNullOrEmpty(strAttributeNameFixed))
            {
                strErrorMsg = "Cannot get attribute's value: Attribute name is not specified.";
                return 1;
            }

            try 
            { 
			    // As in the getter, a non-numeric ID throws and is reported as status 2.
			    lWebSiteID = Convert.ToInt64(strWebSiteIDFixed);
                serverMgr = new ServerManager();
                appHostCfg = serverMgr.GetApplicationHostConfiguration();

                // Translate web site ID to its friendly name
                foreach (Site s in serverMgr.Sites)
                {
                    if (s.Id == lWebSiteID)
                    {
                        strWebSiteFriendlyName = s.Name;
                    }
                }
                if (String.IsNullOrEmpty(strWebSiteFriendlyName))
                {
                    strErrorMsg = "Web site '" + lWebSiteID + "' was not found.";
                    return 3;
                }

                // Make sure the virtual directory exists.
                bWebSiteFound = false;
                // Unlike the getter, existence is checked against the ServerManager tree rather
                // than location paths. bWebSiteFound becomes true only when the site, application
                // and directory all match.
                foreach (Site s in serverMgr.Sites)
                {
                    if (s.Id == lWebSiteID)
                    {
                        foreach (Application a in s.Applications)
                        {
                            if (String.Compare(a.Path, strAppNameFixed, true) == 0)
                            {
                                foreach (VirtualDirectory vd in a.VirtualDirectories)
                                {
                                    if (String.Compare(vd.Path, strVirtualDirNameFixed, true) == 0)
                                    {
                                        bWebSiteFound = true;
                                    }
                                }
                            }
                        }
                    }
                }
                // Returning here means no section is fetched and nothing is committed for a
                // directory that is not in IIS.
                if (!bWebSiteFound)
                {
                    strErrorMsg = "Virtual directory '" + strWebSiteFriendlyName + strAppNameFixed + strVirtualDirNameFixed + "' was not found.";
                    return 3;
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred while attempting to get configuration info: " + ex.ToString();
                return 2;
            }

            // The flag records whether the walk reached the element that should hold the
            // attribute. It decides which of two messages the catch below reports.
            bSectionFound = false;
            try
            {
                // Determine location path for the virtual directory.
                if (strAppNameFixed == "/" && strVirtualDirNameFixed == "/")
                {
                    // The location path is built with the same four cases as in the getter, for
                    // example "Site1/MyApp/img".
                    strSectionPath = strWebSiteFriendlyName;	// IIS overrides anything you pass if this situation exists
                }
                else if (strAppNameFixed == "/")
                {
                    strSectionPath = strWebSiteFriendlyName + strVirtualDirNameFixed;
                }
                else if (strVirtualDirNameFixed == "/")
                {
                    strSectionPath = strWebSiteFriendlyName + strAppNameFixed;
                }
                else
                {
                    strSectionPath = strWebSiteFriendlyName + strAppNameFixed + strVirtualDirNameFixed;
                }

                // The section string is split and walked exactly as in the getter: group "g" with
                // "a/b/c" reads section "g/a", then elements "b" and "c".
                string[] strSections = strSectionFixed.Split(new char[] { '/' });
                // The first part of section name is added to the provided section group name (prefix)
                string strSectionNameFixed = strSectionGroupFixed + "/" + strSections[0];

                // Retrieve the section based on the virtual directory path, the section group and section name.
                cfgSection = appHostCfg.GetSection(strSectionNameFixed, strSectionPath);
                if (cfgSection == null)
                {
                    strErrorMsg = "Section '" + strSectionNameFixed + "' was not found.";
                    return 4;
                }
                // Get the attribute from the section
                if (strSections.Length == 1) // No subsections specified, just the section name
                {
                    bSectionFound = true;
                    cfgAttr = cfgSection.GetAttribute(strAttributeNameFixed);
                    if (cfgAttr == null)
                    {
                        strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[0] + "'.";
                        return 5;
                    }
                }
                else // Navigate first to the subelement
                {
                    cfgElem = cfgSection.GetChildElement(strSections[1]);
                    if (cfgElem == null)
                    {
                        strErrorMsg = "Element '" + strSections[1] + "' was not found.";
                        return 4;
                    }
                    if (strSections.Length == 2) // No more subsections, get the attribute from here
                    {
                        bSectionFound = true;
                        cfgAttr = cfgElem.GetAttribute(strAttributeNameFixed);
                        if (cfgAttr == null)
                        {
                            strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[1] + "'.";
                            return 5;
                        }
                    }
                    else // Navigate to further level
                    {
                        for (int i = 2; i < strSections.Length; i++)
                        {
                            cfgElem = cfgElem.GetChildElement(strSections[i]);
                            if (cfgElem == null)
                            {
                                strErrorMsg = "Element '" + strSections[i] + "' was not found.";
                                return 4;
                            }
                        }
                        bSectionFound = true;
                        cfgAttr = cfgElem.GetAttribute(strAttributeNameFixed);
                        if (cfgAttr == null)
                        {
                            strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found in '" + strSections[strSections.Length - 1] + "'.";
                            return 5;
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = ex.ToString();
                // If the exception came after the target element was reached, it is reported as a
                // missing attribute. Otherwise the whole section path is reported as missing. Both
                // cases return 4.
                if (bSectionFound)
                {
                    strErrorMsg = "Attribute '" + strAttributeNameFixed + "' was not found.";
                }
                else
                {
                    strErrorMsg = "Element '" + strSectionGroupFixed + "/" + strSectionFixed + "' was not found.";
                }
                return 4;
            }

            try
            {
                // The type of the current value decides how the new text is converted. If the
                // attribute currently has no value, GetType throws and the catch below returns 2.
                strValueDataType = cfgAttr.Value.GetType().ToString();
                if (strValueDataType == "System.Boolean")
                {
                    // Only a case-insensitive "True" gives true. Any other text, including "1" or
                    // "yes", sets the attribute to false.
                    if (String.Compare(strValueFixed, "True", true) == 0)
                    {
                        cfgAttr.Value = true;
                    }
                    else
                    {
                        cfgAttr.Value = false;
                    }
                }
                else if (strValueDataType == "System.Int16")
                {
                    // Convert.ToInt16 throws for non-numeric text or values outside -32768..32767,
                    // and the catch turns that into status 2. The Int32 and Int64 branches behave
                    // the same way with their own ranges.
                    short sVal = Convert.ToInt16(strValueFixed);
                    cfgAttr.Value = sVal;
                }
                else if (strValueDataType == "System.Int32")
                {
                    int iVal = Convert.ToInt32(strValueFixed);
                    cfgAttr.Value = iVal;
                }
                else if (strValueDataType == "System.Int64")
                {
                    long lVal = Convert.ToInt64(strValueFixed);
                    cfgAttr.Value = lVal;
                }
                else if (strValueDataType == "System.String")
                {
                    cfgAttr.Value = strValueFixed;
                }
                else if (strValueDataType == "System.TimeSpan")
                {
                    // Time spans must have exactly three colon-separated parts, such as
                    // "01:30:00". A value like "1:30" splits into two parts and returns 9.
                    string[] strTimespanComponents = strValueFixed.Split(new char[] { ':' });
                    if (strTimespanComponents.Length != 3)
                    {
                        strErrorMsg = "Incorrect string format of the time span value. Required format: HH:MM:SS.";
                        return 9;
                    }
                    int iHours = Convert.ToInt32(strTimespanComponents[0]);
                    int iMinutes = Convert.ToInt32(strTimespanComponents[1]);
                    int iSeconds = Convert.ToInt32(strTimespanComponents[2]);
                    // Only minutes and seconds are range-checked. Hours are passed unchecked, so
                    // "25:00:00" becomes a TimeSpan of one day and one hour.
                    if (iMinutes < 0 || iMinutes > 59)
                    {
                        strErrorMsg = "Incorrect minutes value in the time span '" + strValueFixed + "'.";
                        return 9;
                    }
                    if (iSeconds < 0 || iSeconds > 59)
                    {
                        strErrorMsg = "Incorrect seconds value in the time span '" + strValueFixed + "'.";
                        return 9;
                    }
                    // For example, "01:30:00" becomes a span of 1 hour and 30 minutes.
                    TimeSpan ts = new TimeSpan(iHours, iMinutes, iSeconds);
                    cfgAttr.Value = ts;
                }
                else
                {
                    // Types other than Boolean, Int16, Int32, Int64, String and TimeSpan are
                    // refused with status 8 before any commit, so the configuration is left
                    // unchanged.
                    strErrorMsg = "Unsupported attribute type '" + strValueDataType + "'.";
                    return 8;
                }

                // Ignore the edit unless the configuration is committed
			    serverMgr.CommitChanges();
            }
            catch (System.Exception ex)
            {
                // This catch covers conversion errors such as non-numeric text, a null current
                // value and a failed CommitChanges. All of them return status 2.
                strErrorMsg = "Exception occurred while attempting to set the value: " + ex.ToString();
                return 2;
            }

		    // On success strErrorMsg carries a summary of the attribute name, the value text
		    // passed in and the type of the value it replaced.
		    strErrorMsg = "'" + strAttributeNameFixed + "'='" + strValue + "' (" + strValueDataType + ")";		
		    return 0;
        }
    }
}
