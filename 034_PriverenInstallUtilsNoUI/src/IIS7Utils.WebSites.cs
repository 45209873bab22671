/*
 * Configures IIS 7 for an installer through Microsoft.Web.Administration: it sets application pool
 * recycling, lists web sites, reports a site's settings and bindings, adds plain and SSL bindings,
 * removes bindings by port, and creates a new site. Each public method first passes its string
 * inputs through Helper_FixInstallShieldString, then validates and converts them before touching
 * IIS. It then opens its own ServerManager, walks Sites or ApplicationPools to find the target by
 * ID or name, edits it, and calls CommitChanges only after the edits succeed. Results come back as
 * an integer status, with a distinct non-zero code per failure stage, plus ref strings holding
 * pipe-delimited data or a human-readable message. No state is kept between calls.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Collections.Generic;
using System.DirectoryServices;
using System.DirectoryServices.AccountManagement;
using System.Data.SQLite;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Management;
using Ionic.Zip;
using Microsoft.Win32;
using Microsoft.Win32.TaskScheduler;

namespace Priveren.InstallUtilsNoUI
{
    public partial class IIS7Utils
    {



        #region Application Pools

        /// <summary>
        /// Returns 1 when the pool name is missing, 2 when any numeric text fails to convert, 3
        /// when IIS throws, and 4 when no pool has that name. The interval is in minutes, so "90"
        /// becomes TimeSpan(0, 90, 0), which normalizes to 01:30:00. Specific times arrive as
        /// "hh:mm" values joined by '|', for example "03:00|15:30". An empty numeric argument
        /// writes 0 to its setting rather than leaving the setting unchanged.
        /// </summary>
        public int IIS7AppPoolConfigureRecycling(String strAppPoolName, String strTimeInterval, String strNumOfRequests, String strSpecificTimes, String strVirtMemoryUsage, String strPrivateMemoryUsage, ref String strErrorMsg)
        {
            // Set when a pool name matches. It decides whether changes are committed and which
            // final message and code are returned.
            bool blnFoundAppPool = false;
            int rVal = 0;
            // Counts the schedule entries actually added. It only changes the wording of the
            // success message.
            int intSpecificTimesAdded = 0;
            int intTimeInterval; // in minutes
            int intRequests;
            int intVirtMemoryUsage;
            int intPrivateMemoryUsage;
            String strTemp;

            // First fix Install Shield strings to remove all trailing \0's
            String strAppPoolNameFixed = Helper_FixInstallShieldString(strAppPoolName);
            String strTimeIntervalFixed = Helper_FixInstallShieldString(strTimeInterval);
            String strNumOfRequestsFixed = Helper_FixInstallShieldString(strNumOfRequests);
            String strSpecificTimesFixed = Helper_FixInstallShieldString(strSpecificTimes);
            String strVirtMemoryUsageFixed = Helper_FixInstallShieldString(strVirtMemoryUsage);
            String strPrivateMemoryUsageFixed = Helper_FixInstallShieldString(strPrivateMemoryUsage);

            // The test runs on the cleaned name, so the name must still be non-empty after the
            // helper has run.
            if (String.IsNullOrEmpty(strAppPoolNameFixed))
            {
                strErrorMsg = "Cannot configure application pool recycling. Application pool name is not specified.";
                return 1;
            }

            // All four conversions share one try, so a single bad value aborts the whole call with
            // code 2 before IIS is opened. Convert.ToInt32 throws FormatException for text like
            // "abc" and OverflowException for values beyond the int range.
            try
            {
                // Empty text maps to 0 instead of being rejected, so callers can leave any of
                // these settings blank.
                if (String.IsNullOrEmpty(strTimeIntervalFixed))
                    intTimeInterval = 0;
                else
                    intTimeInterval = System.Convert.ToInt32(strTimeIntervalFixed);

                if (String.IsNullOrEmpty(strNumOfRequestsFixed))
                    intRequests = 0;
                else
                    intRequests = System.Convert.ToInt32(strNumOfRequestsFixed);

                if (String.IsNullOrEmpty(strVirtMemoryUsageFixed))
                    intVirtMemoryUsage = 0;
                else
                    intVirtMemoryUsage = System.Convert.ToInt32(strVirtMemoryUsageFixed);

                if (String.IsNullOrEmpty(strPrivateMemoryUsageFixed))
                    intPrivateMemoryUsage = 0;
                else
                    intPrivateMemoryUsage = System.Convert.ToInt32(strPrivateMemoryUsageFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred while converting strings to numbers: " + ex.ToString();
                return 2;
            }

            try
            {
                // The ServerManager loads the IIS configuration into memory. Nothing below reaches
                // disk until CommitChanges is called.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();

                foreach (Microsoft.Web.Administration.ApplicationPool appPool in serverManager.ApplicationPools)
                {
                    // The compare ignores case, so "DefaultAppPool" matches "defaultapppool".
                    if (String.Compare(appPool.Name, strAppPoolNameFixed, true) == 0)
                    {
                        blnFoundAppPool = true;
                        // TimeSpan accepts minutes above 59 and carries them into hours, so 1440
                        // becomes one day.
                        TimeSpan intervalFinal = new TimeSpan(0, intTimeInterval, 0);
                        appPool.Recycling.PeriodicRestart.Time = intervalFinal;
                        // The request count is written as given. An empty argument gives 0.
                        appPool.Recycling.PeriodicRestart.Requests = intRequests;

                        // Clear old specific times:
                        appPool.Recycling.PeriodicRestart.Schedule.Clear();

                        // Add new specific times:
                        foreach (String time in strSpecificTimesFixed.Split('|'))
                        {
                            // ":00" is appended to every piece, including empty ones, but only
                            // non-empty pieces are used. "3:00" becomes "3:00:00", which
                            // TimeSpan.Parse reads as three hours. A trailing '|' in
                            // "03:00|15:30|" yields an empty last piece, which is skipped.
                            strTemp = time + ":00";    // convert from hh:mm to hh:mm:ss
                            if (time.Length > 0)
                            {
                                // The schedule was cleared just before this loop, so the supplied
                                // list replaces the old one instead of adding to it. An empty
                                // times string leaves the schedule empty. Unparseable text makes
                                // TimeSpan.Parse throw, which leads to code 3 before any commit,
                                // so the pool is left as it was on disk.
                                appPool.Recycling.PeriodicRestart.Schedule.Add(TimeSpan.Parse(strTemp));
                                intSpecificTimesAdded++;
                            }
                        }

                        // Both memory limits are written even when they are 0. They are assigned
                        // after the schedule, so a schedule parse failure skips them too.
                        appPool.Recycling.PeriodicRestart.Memory = intVirtMemoryUsage;
                        appPool.Recycling.PeriodicRestart.PrivateMemory = intPrivateMemoryUsage;
                    }
                    // This check sits inside the loop, so it runs from the matching pool onward.
                    // Pools visited before the match are only read.
                    if (blnFoundAppPool)
                        serverManager.CommitChanges();
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            // The final message is chosen after the try block, so a thrown exception never reaches
            // here. That path has already returned 3.
            if (blnFoundAppPool)
            {
                // With "03:00|15:30" the message reports two specific recycle times. With no times
                // it uses the short form.
                if (intSpecificTimesAdded > 0)
                    strErrorMsg = "Application Pool's recycling has been configured. Added " + intSpecificTimesAdded + " specific recycle time(s).";
                else
                    strErrorMsg = "Application Pool's recycling has been configured.";
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Application Pool '" + strAppPoolNameFixed + "' was not found.";
                // Code 4 means the name matched no pool. Nothing was committed.
                rVal = 4;
            }
            return rVal;
        }

        #endregion

        #region Web Sites


        /// <summary>
        /// Each site adds "id=name|", so two sites give "1=Default Web Site|2=Shop|", with a '|'
        /// after the last entry too. With no sites the result is an empty string and the code is 0.
        /// </summary>
        public int IIS7EnumerateWebSites(
            ref String strWebSites,     // websites in format: id1=name1|id2=name2|...|
            ref String strErrorMsg)
        {
            // Output params:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            int rVal = 0;
            // The builder is created outside the try, so anything appended before a failure still
            // reaches strWebSites.
            StringBuilder sb = new StringBuilder();

            try
            {
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    // Site.Id is numeric and is written in decimal. This is the same form that the
                    // ID-taking methods convert with Convert.ToInt64.
                    sb.AppendFormat("{0}={1}|", website.Id, website.Name);
                }
            }
            catch (System.Exception ex)
            {
                // On failure the code is 1. strWebSites is still assigned below, possibly with a
                // partial list.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                rVal = 1;
            }

            // This assignment runs on both the success and failure paths.
            strWebSites = sb.ToString();
            return rVal;
        }


        /// <summary>
        /// Builds a tab-indented, CRLF-separated text report for one site. The report covers
        /// schema, auto-start, state, log directory, attributes, bindings, methods, applications,
        /// virtual directories, collection elements and child elements, in that order. It returns 1
        /// for a missing or non-numeric ID, 2 when IIS throws, and 3 when no site has that ID.
        /// </summary>
        public int IIS7WebSiteGetInfo(
            String strWebSiteID,        // web site to get info about identified by ID
            ref String strInfo,         // returned info about web site
            ref String strErrorMsg)
        {
            // Input params:
            // - strWebSiteID: ID of web site to get info about.
            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            int rVal = 0;
            long lngWebSiteID;
            StringBuilder sb = new StringBuilder();

            // The cleaned ID is the value converted below and quoted in the not-found message.
            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            // An argument that cleans down to an empty string passes this test. It then fails
            // conversion below, which returns the same code 1.
            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot get web site info. Web Site ID is not specified.";
                return 1;
            }

            try
            {
                // Convert.ToInt64 throws for text such as "abc" or "12x". That failure returns 1
                // before IIS is opened.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            try
            {
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    // Sites are matched by numeric ID, so "007" and "7" find the same site.
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;
                        // The site name heads the report. Every later line starts with at least
                        // one tab.
                        sb.AppendFormat("Web site '{0}' info:\r\n", website.Name);
                        // Each optional part is null-checked, so a missing section prints a
                        // placeholder instead of throwing and ending the report with code 2.
                        if (website.Schema == null)
                            sb.Append("\tSchema name: '<null>'\r\n");
                        else
                            sb.AppendFormat("\tSchema name: '{0}'\r\n", website.Schema.Name);
                        // ServerAutoStart is a bool, printed as "True" or "False".
                        sb.AppendFormat("\tServer auto start: '{0}'\r\n", website.ServerAutoStart);
                        // Reading State queries the running server and can throw. This local catch
                        // turns any failure into "unknown" so the rest of the report still builds.
                        try
                        {
                            if (website.State.ToString() == null)
                                sb.Append("\tState: unknown\r\n");
                            else
                                sb.AppendFormat("\tState: '{0}'\r\n", website.State.ToString());
                        }
                        catch
                        {
                            sb.Append("\tState: unknown\r\n");
                        }
                        // Only the log directory is reported, not other log settings.
                        if (website.LogFile == null)
                            sb.Append("\tLog file path: '<null>'\r\n");
                        else
                            sb.AppendFormat("\tLog file path: '{0}'\r\n", website.LogFile.Directory);

                        // - - - - - - - - - - - 
                        // Get attributes
                        // - - - - - - - - - - - 
                        if (website.Attributes == null)
                        {
                            // The placeholder keeps the report's shape when the site exposes no
                            // attribute collection.
                            sb.Append("\t(No attributes defined)\r\n");
                        }
                        else
                        {
                            // The count line comes before the list, so a reader can check that the
                            // entries printed match the count.
                            sb.AppendFormat("\tAttributes (Count: {0}):\r\n", website.Attributes.Count);
                            foreach (Microsoft.Web.Administration.ConfigurationAttribute attr in website.Attributes)
                            {
                                // Helper_GetConfigAttributeNameAndValue produces the text for each
                                // attribute. It is indented by two tabs under the "Attributes"
                                // heading.
                                sb.AppendFormat("\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                            }
                        }

                        // - - - - - - - - - - - 
                        // Get bindings:
                        // - - - - - - - - - - - 
                        if (website.Bindings == null)
                        {
                            // Without a bindings collection the binding section is reduced to this
                            // single line.
                            sb.Append("\t(No bindings defined)\r\n");
                        }
                        else
                        {
                            // Each binding gets one line carrying five fields.
                            sb.AppendFormat("\tBindings (count: {0}):\r\n", website.Bindings.Count);
                            foreach (Microsoft.Web.Administration.Binding bind in website.Bindings)
                            {
                                String bstrBindingInformation;
                                String bstrEndpointString;
                                String bstrProtocol;
                                String bstrHost;

                                // Each of the four string fields is replaced by "(null)" when
                                // absent, so the formatted line always has all five positions
                                // filled.
                                if (bind.BindingInformation == null)
                                    bstrBindingInformation = "(null)";
                                else
                                    bstrBindingInformation = bind.BindingInformation;

                                // EndPoint is an object and is printed through ToString only when
                                // present.
                                if (bind.EndPoint == null)
                                    bstrEndpointString = "(null)";
                                else
                                    bstrEndpointString = bind.EndPoint.ToString();

                                // The protocol is printed exactly as stored, with no change of
                                // case.
                                if (bind.Protocol == null)
                                    bstrProtocol = "(null)";
                                else
                                    bstrProtocol = bind.Protocol;

                                // Host is printed separately from BindingInformation, although the
                                // full binding text also includes it.
                                if (bind.Host == null)
                                    bstrHost = "(null)";
                                else
                                    bstrHost = bind.Host;

                                // IsIPPortHostBinding is printed as True or False next to the raw
                                // binding text.
                                sb.AppendFormat("\t\tBinding info: '{0}', Is IP-port-host binding: {1}, End point: '{2}', Protocol: '{3}', Host: '{4}'\r\n",
                                    bstrBindingInformation, bind.IsIPPortHostBinding.ToString(), bstrEndpointString, bstrProtocol, bstrHost);
                            }

                        }

                        // - - - - - - - - - - - 
                        // Get methods:
                        // - - - - - - - - - - - 
                        if (website.Methods == null)
                        {
                            // Without a method collection this section is reduced to this single
                            // line.
                            sb.Append("\t(No methods defined)\r\n");
                        }
                        else
                        {
                            // Methods are listed by name together with their runtime type name.
                            sb.AppendFormat("\tMethods (count: {0}):\r\n", website.Methods.Count);
                            foreach (Microsoft.Web.Administration.ConfigurationMethod method in website.Methods)
                            {
                                // The schema object is printed through its ToString.
                                sb.AppendFormat("\t\tMethod name: '{0}', type: '{1}', schema: '{2}'\r\n",
                                    method.Name, method.GetType().ToString(), method.Schema);
                            }
                        }

                        // - - - - - - - - - - - 
                        // Get applications:
                        // - - - - - - - - - - - 
                        if (website.Applications == null)
                        {
                            // Without an application collection this section is reduced to this
                            // single line.
                            sb.Append("\t(No applications defined)\r\n");
                        }
                        else
                        {
                            // Applications are listed with their pool, enabled protocols and path.
                            sb.AppendFormat("\tApplications (count: {0}):\r\n", website.Applications.Count);
                            foreach (Microsoft.Web.Administration.Application application in website.Applications)
                            {
                                // The application's ToString names it in the heading line.
                                sb.AppendFormat("\t\tApplication '{0}':\r\n", application.ToString());

                                // The application pool name ties this report back to the pools
                                // that IIS7AppPoolConfigureRecycling edits by name.
                                sb.AppendFormat("\t\t\tApplication pool: '{0}'\r\n", application.ApplicationPoolName);
                                // Enabled protocols are printed as IIS stores them, typically a
                                // comma-separated list.
                                sb.AppendFormat("\t\t\tEnabled protocols: '{0}'\r\n", application.EnabledProtocols);
                                // The path is relative to the site; the root application is "/".
                                sb.AppendFormat("\t\t\tPath: '{0}'\r\n", application.Path);
                            }
                        }
                        // - - - - - - - - - - - 
                        // Get virtual directories:
                        // - - - - - - - - - - - 
                        if (website.Applications == null)
                        {
                            // The virtual directory section depends on the application collection,
                            // because directories are reached only through applications.
                            sb.Append("\t(No virtual directories defined)\r\n");
                        }
                        else
                        {
                            // Directories are walked per application, so each directory appears
                            // tagged with the application that owns it.
                            sb.Append("\tVirtual directories:\r\n");
                            foreach (Microsoft.Web.Administration.Application application in website.Applications)
                            {
                                foreach (Microsoft.Web.Administration.VirtualDirectory vd in application.VirtualDirectories)
                                {
                                    // A directory's path is relative to its application, so both
                                    // are printed together to place it.
                                    sb.AppendFormat("\t\tVirtual directory '{0}'  (Application: '{1}')\r\n", vd.Path, application.ToString());
                                    // The physical path is the folder on disk that the directory
                                    // serves.
                                    sb.AppendFormat("\t\t\tPhysical path: '{0}'\r\n", vd.PhysicalPath);
                                    // LogonMethod is an enum, printed by name.
                                    sb.AppendFormat("\t\t\tLogon method: '{0}'\r\n", vd.LogonMethod.ToString());
                                    // The user name is printed as stored and may be empty.
                                    sb.AppendFormat("\t\t\tUser name: '{0}'\r\n", vd.UserName);
                                }
                            }
                        }

                        // - - - - - - - - - - - 
                        // Get configuration elements in collection:
                        // - - - - - - - - - - - 
                        if (website.GetCollection() == null)
                        {
                            // Without a default collection on the site element this section is
                            // reduced to this single line.
                            sb.Append("\t(Configuration collection not defined)\r\n");
                        }
                        else
                        {
                            // This try keeps a failure while enumerating the collection inside the
                            // report. UnauthorizedAccessException and any other exception are
                            // written as a line, and the report goes on to child elements.
                            try
                            {
                                // The collection is fetched again here for the enumeration itself.
                                Microsoft.Web.Administration.ConfigurationElementCollection myCollection = website.GetCollection();
                                // The count line precedes the listing of each element and its
                                // attributes.
                                sb.AppendFormat("\tConfiguration Elements (count: {0}):\r\n", myCollection.Count);
                                foreach (Microsoft.Web.Administration.ConfigurationElement elem in myCollection)
                                {
                                    // Each element is named by its ToString and runtime type.
                                    sb.AppendFormat("\t\tConfig element '{0}' (type: '{1}')\r\n", elem.ToString(), elem.GetType().ToString());
                                    sb.Append("\t\t\tAttributes:\r\n");
                                    // Elements without attributes print a placeholder under the
                                    // "Attributes" heading.
                                    if (elem.Attributes == null)
                                    {
                                        sb.Append("\t\t\t\t(No attributes defined)\r\n");
                                    }
                                    else
                                    {
                                        // This inner try limits an access failure to one element's
                                        // attributes, so the remaining elements are still listed.
                                        try
                                        {
                                            foreach (Microsoft.Web.Administration.ConfigurationAttribute attr in elem.Attributes)
                                            {
                                                sb.AppendFormat("\t\t\t\t" + Helper_GetConfigAttributeNameAndValue(attr) + "\r\n");
                                            }
                                        }
                                        catch (UnauthorizedAccessException uae)
                                        {
                                            // Only the exception message is recorded, not the
                                            // stack trace.
                                            sb.AppendFormat("\tUnauthorized Access Exception={0}\r\n", uae.Message);
                                        }
                                    }
                                }
                            }
                            catch (UnauthorizedAccessException uae)
                            {
                                // This catches access failures raised while enumerating the
                                // collection itself rather than one element's attributes.
                                sb.AppendFormat("\tUnauthorized Access Exception={0}\r\n", uae.Message);
                            }
                            catch (Exception e)
                            {
                                // Any other failure is also recorded in the report instead of
                                // ending the method with code 2.
                                sb.AppendFormat("\tException={0}\r\n", e.Message);
                            }
                        }

                        // - - - - - - - - - - - 
                        // Get configuration child elements:
                        // - - - - - - - - - - - 
                        if (website.ChildElements == null)
                        {
                            // This placeholder line ends without CRLF.
                            sb.Append("\t(No configuration child elements defined)");
                        }
                        else
                        {
                            // The count covers only direct children. The list below comes from the
                            // helper and may contain more lines.
                            sb.AppendFormat("\tConfiguration Child Elements (count: {0}):\r\n", website.ChildElements.Count);
                            // Helper_GetAllConfigElementsInfo fills this list through its ref
                            // parameter, given the child elements and the site name. Each string
                            // becomes one double-indented report line.
                            List<string> myConfigStrings = new List<string>();
                            Helper_GetAllConfigElementsInfo(website.ChildElements, website.Name, ref myConfigStrings);
                            foreach (String myConfigString in myConfigStrings)
                            {
                                sb.AppendFormat("\t\t{0}\r\n", myConfigString);
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                // A partial report is still returned alongside code 2, so the caller can see how
                // far the report got.
                strInfo = sb.ToString();
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // strInfo is assigned only when the site was found. On code 3 it keeps whatever the
            // caller passed in.
            if (blnFoundWebSite)
            {
                strInfo = sb.ToString();
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                rVal = 3;
            }
            return rVal;
        }


        /// <summary>
        /// Returns the raw binding information of one site as "info|info|", with a '|' after each
        /// entry. When strProtocols is given, only bindings whose protocol appears in the list are
        /// included. Codes: 1 for a missing or non-numeric ID, 2 when the site has no bindings
        /// collection, 3 when IIS throws, 4 when no site has that ID.
        /// </summary>
        public int IIS7WebSiteGetBindingsInfo(
            String strWebSiteID,        // web site to get info about identified by ID
            String strProtocols,        // protocols to parse bindings for. Expressed as: strProtocols1|strProtocols2|... (ex.: http|https)
            ref String strBindings,     // found bindings. Expressed as strBindingInfo1|strBindingInfo2|...  (ex.: '10.10.10.10:20:host_header|*:20:host_header2|*:21:')
            ref String strErrorMsg)
        {
            // Input params:
            // - strWebSiteID: ID of web site to get info about.
            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            int rVal = 0;
            long lngWebSiteID;
            StringBuilder sb = new StringBuilder();

            // Both inputs are cleaned first. The protocol filter's length is read below, so it
            // must be non-null after cleaning.
            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            String strProtocolsFixed = Helper_FixInstallShieldString(strProtocols);
            String[] Protocols = null;

            // An ID that cleans down to an empty string passes here and then fails conversion
            // below with the same code 1.
            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot get web site bindings info. Web Site ID is not specified.";
                return 1;
            }

            try
            {
                // Non-numeric text makes Convert.ToInt64 throw, which returns code 1 before IIS is
                // opened.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            // An empty filter leaves Protocols null, and the loop below then returns every binding
            // without looking at the array.
            if (strProtocolsFixed.Length > 0)
            {
                // parse protocols string: expected format is strProtocols1|strProtocols2|... (ex.: http|https)
                Protocols = strProtocolsFixed.Split('|');
            }

            try
            {
                // This method only reads configuration and never commits.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;

                        if (website.Bindings == null)
                        {
                            // Code 2 means the site exists but exposes no bindings collection. An
                            // empty collection instead gives code 0 and an empty string.
                            strErrorMsg = "No bindings defined.";
                            return 2;
                        }
                        else
                        {
                            foreach (Microsoft.Web.Administration.Binding bind in website.Bindings)
                            {
                                // With no filter every binding is appended in collection order,
                                // for example "*:80:|*:443:|".
                                if (strProtocolsFixed.Length == 0)
                                {
                                    // no protocols provided - return all bindings
                                    sb.AppendFormat("{0}|", bind.BindingInformation);
                                }
                                else
                                {
                                    // protocols provided - return only bindings for provided protocols
                                    foreach (String protocol in Protocols)
                                    {
                                        // The protocol match ignores case, so the filter "HTTP"
                                        // matches a binding stored as "http". A protocol listed
                                        // twice, as in "http|HTTP", appends a matching binding
                                        // twice.
                                        if (String.Equals(bind.Protocol, protocol, StringComparison.OrdinalIgnoreCase))
                                        {
                                            sb.AppendFormat("{0}|", bind.BindingInformation);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            if (blnFoundWebSite)
            {
                // strBindings is set only when the site was found. On codes 1 to 4 it keeps its
                // incoming value.
                strBindings = sb.ToString();
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                rVal = 4;
            }
            return rVal;
        }


        /// <summary>
        /// Returns each https binding of one site as "bindingInfo;hash;store|", where the hash is
        /// comma-separated two-digit hex. This is the same hash form that IIS7WebSiteAddSSLBinding
        /// parses back into bytes. Codes: 1 for a missing or non-numeric ID, 2 when the site has no
        /// bindings collection, 3 when IIS throws, 4 when no site has that ID.
        /// </summary>
        public int IIS7WebSiteGetSSLBindingsInfo(
            String strWebSiteID,        // web site to get info about identified by ID
            ref String strBindings,     // found SSL bindings. Expressed as strBindingInfo1;szCertificateHash;szCertificateStoreName|strBindingInfo2;szCertificateHash;szCertificateStoreName|...  (ex.: '10.10.10.10:20:host_header;MYCERTHASH;myCertStore|*:20:host_header2;MYCERTHASH;myCertStore|*:21:;MYCERTHASH;myCertStore')
            ref String strErrorMsg)
        {
            // Input params:
            // - strWebSiteID: ID of web site to get info about.
            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            int rVal = 0;
            long lngWebSiteID;
            StringBuilder sb = new StringBuilder();

            // Only the cleaned ID is converted. The raw argument is what the emptiness test below
            // checks.
            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);

            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot get web site bindings info. Web Site ID is not specified.";
                return 1;
            }

            try
            {
                // A failed conversion returns 1 before IIS is opened.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            try
            {
                // This method only reads configuration and never commits.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;

                        if (website.Bindings == null)
                        {
                            // Code 2 means the site exists but has no bindings collection at all.
                            strErrorMsg = "No bindings defined.";
                            return 2;
                        }
                        else
                        {
                            foreach (Microsoft.Web.Administration.Binding bind in website.Bindings)
                            {
                                // Only https bindings are treated as SSL here. Other protocols are
                                // skipped even when they carry certificate data.
                                if (String.Equals(bind.Protocol, "https", StringComparison.OrdinalIgnoreCase))      // SSL binding
                                {
                                    // The hash text is rebuilt for each binding, so hashes never
                                    // run into one another.
                                    String strCertHash = "";
                                    foreach (byte bytVal in bind.CertificateHash)
                                    {
                                        // Each byte becomes two uppercase hex digits and a comma.
                                        // The bytes 0x1F and 0x02 give "1F,02,".
                                        strCertHash += String.Format("{0:X2},", bytVal);
                                    }
                                    // Removing the final comma gives "1F,02". An empty hash stays
                                    // empty.
                                    strCertHash = strCertHash.TrimEnd(',');
                                    // ';' separates the three fields and '|' ends each entry,
                                    // giving for example "*:443:shop.local;1F,02;My|".
                                    sb.AppendFormat("{0};{1};{2}|", bind.BindingInformation, strCertHash, bind.CertificateStoreName);
                                }
                            }

                            // When the site has only non-https bindings the call returns 0 with an
                            // explanatory message. On this path strBindings is not assigned.
                            if (sb.Length == 0)
                            {
                                strErrorMsg = "No SSL bindings defined.";
                                // Code 0 here still counts as success, so callers must check the
                                // message or the string to tell that no SSL binding was found.
                                return 0;
                            }
                        }
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            // strBindings is assigned only when the site was found.
            if (blnFoundWebSite)
            {
                strBindings = sb.ToString();
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                rVal = 4;
            }
            return rVal;
        }


        /// <summary>
        /// Adds one non-SSL binding and commits. For http the binding text is assembled from IP,
        /// port and host header, and strBindingInfo is ignored. Other protocols use strBindingInfo
        /// exactly as given. https is refused, since IIS7WebSiteAddSSLBinding handles it. Codes: 1
        /// for validation failures, 3 for both IIS exceptions and an unknown site ID.
        /// </summary>
        public int IIS7WebSiteAddBinding(
            String strWebSiteID,        // web site internal ID
            String strProtocol,         // protocol - ex.: http
            String strBindingInfo,      // full binding info - ex.: 10.10.10.10:1111:my_host_header
            String strIP,               // IP to bind to - ex.: "0.0.0.0", "10.10.10.10"
            String strPort,             // port number - ex.: "1111"
            String strHostHeader,       // host header - ex.: "my_host_header"
            ref String strErrorMsg)
        {

            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            int rVal = 0;
            long lngWebSiteID;

            // All six inputs are cleaned, although each protocol path uses only some of them.
            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            String strProtocolFixed = Helper_FixInstallShieldString(strProtocol);
            String strBindingInfoFixed = Helper_FixInstallShieldString(strBindingInfo);
            String strIPFixed = Helper_FixInstallShieldString(strIP);
            String strPortFixed = Helper_FixInstallShieldString(strPort);
            String strHostHeaderFixed = Helper_FixInstallShieldString(strHostHeader);

            // An ID that cleans down to an empty string passes here and fails conversion below
            // with code 1.
            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot add web site binding. Web Site ID is not specified.";
                return 1;
            }

            // The protocol is required because it selects which of the other inputs are used.
            if (String.IsNullOrEmpty(strProtocolFixed))
            {
                strErrorMsg = "Cannot add web site binding. Protocol is not specified.";
                return 1;
            }

            // http needs a port. The IP and host header may be empty.
            if (String.Equals(strProtocolFixed, "http", StringComparison.OrdinalIgnoreCase))
            {
                if (String.IsNullOrEmpty(strPort))
                {
                    strErrorMsg = "Cannot add web site binding. Port is not specified.";
                    return 1;
                }
            }
            else    // other protocols
            {
                // https is refused before any conversion or IIS access.
                if (String.Equals(strProtocolFixed, "https", StringComparison.OrdinalIgnoreCase))
                {
                    strErrorMsg = "Cannot add web site binding. Currently 'https' protocol is not supported.";
                    return 1;
                }
                // For protocols other than http and https, the full binding string must be
                // supplied, because nothing is assembled for them.
                if (String.IsNullOrEmpty(strBindingInfoFixed))
                {
                    strErrorMsg = "Cannot add web site binding. Binding information is not specified.";
                    return 1;
                }
            }

            try
            {
                // Conversion happens after the protocol checks, so a missing protocol is reported
                // before a bad ID.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            try
            {
                // The ServerManager is opened only after every input check has passed.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;

                        if (String.Equals(strProtocolFixed, "http", StringComparison.OrdinalIgnoreCase))
                        {
                            if (strIPFixed == "")
                                strBindingInfoFixed = "*:" + strPortFixed + ":" + strHostHeaderFixed;
                            else
                                strBindingInfoFixed = strIPFixed + ":" + strPortFixed + ":" + strHostHeaderFixed;
                        }
                        else if (String.Equals(strProtocolFixed, "https", StringComparison.OrdinalIgnoreCase))
                        {
                            strErrorMsg = "Currently 'https' protocol is not supported.";
                            return 2;
                        }
                        // else: strBindingInfo is passed as is
                        website.Bindings.Add(strBindingInfoFixed, strProtocolFixed);
                        // Any failure from Add or CommitChanges, for example IIS refusing the
                        // entry, is caught below and returns code 3.
                        serverManager.CommitChanges();
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            if (blnFoundWebSite)
            {
                // On success strErrorMsg carries a confirmation rather than an error.
                strErrorMsg = "Binding has been added.";
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Did not add binding. Web Site '" + strWebSiteIDFixed + "' was not found. ";
                // A missing site returns 3, the same code as an exception, so only the message
                // tells the two apart.
                rVal = 3;
            }
            return rVal;
        }


        /// <summary>
        /// Adds an https binding carrying a certificate hash and store name, then commits. A blank
        /// IP becomes "*". The call is refused when any existing binding already uses the same IP
        /// and port, whatever its host header or protocol. Codes: 1 for validation, 2 for IIS or
        /// hash-parse exceptions, 3 when the site is missing, 4 for an IP and port already in use.
        /// </summary>
        public int IIS7WebSiteAddSSLBinding(
            String strWebSiteID,        // web site internal ID
            String strIP,               // IP address - ex.: "0.0.0.0", "10.10.10.10"
            String strPort,             // port number - ex.: "1111"
            String strHostHeader,       // host header - ex.: "my_host_header.xyz.com"
            String szCertificateHash,   // hash of certificate to use for binding to SSL
            String strCertificateStoreName, // certificate store name to use for binding to SSL
            ref String strErrorMsg)
        {

            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            int rVal = 0;
            long lngWebSiteID;

            // Every input is cleaned. The later checks run on the cleaned values, except the ID
            // emptiness test.
            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            String strIPFixed = Helper_FixInstallShieldString(strIP);
            String strPortFixed = Helper_FixInstallShieldString(strPort);
            String strHostHeaderFixed = Helper_FixInstallShieldString(strHostHeader);
            String szCertificateHashFixed = Helper_FixInstallShieldString(szCertificateHash);
            String strCertificateStoreNameFixed = Helper_FixInstallShieldString(strCertificateStoreName);
           
            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot add SSL binding. Web Site ID is not specified.";
                return 1;
            }

            // The port is kept as text and compared as text in the duplicate check, so it is never
            // converted to a number here.
            if (String.IsNullOrEmpty(strPortFixed))
            {
                strErrorMsg = "Cannot add SSL binding. Port number is not specified.";
                return 1;
            }

            // The hash must be the comma-separated hex form that IIS7WebSiteGetSSLBindingsInfo
            // produces, for example "1F,02".
            if ((szCertificateHashFixed == "") || (szCertificateHashFixed == null))
            {
                strErrorMsg = "Cannot add SSL binding. Certificate hash is not specified.";
                return 1;
            }

            // The store name is passed to IIS as given. Nothing here checks that the store exists.
            if ((strCertificateStoreNameFixed == "") || (strCertificateStoreNameFixed == null))
            {
                strErrorMsg = "Cannot add SSL binding. Certificate store name is not specified.";
                return 1;
            }

            try
            {
                // A non-numeric ID returns 1 before IIS is opened.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            // The wildcard is substituted before the duplicate check, so a blank IP is compared
            // against existing "*" bindings.
            if (strIPFixed == "")
                strIPFixed = "*";

            try
            {
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;

                        // check for IP:Port duplicates:
                        foreach (Microsoft.Web.Administration.Binding bind in website.Bindings)
                        {
                            // "*:443:shop.local" splits into "*", "443" and "shop.local". Only the
                            // first two pieces are compared, as exact strings, so "0443" and "443"
                            // count as different ports.
                            if (bind.BindingInformation.Length > 0)
                            {
                                String[] vals = bind.BindingInformation.Split(':');
                                if (vals.Length >= 2)
                                {
                                    if ((strIPFixed == vals[0]) && (strPortFixed == vals[1]))
                                    {
                                        // Code 4 is returned before any change is made, so the
                                        // site's configuration stays untouched.
                                        strErrorMsg = "A binding to port " + strPortFixed + "  and IP '" + strIPFixed + "' is already defined.";
                                        return 4;
                                    }
                                }
                            }
                        }

                        // The host header may be empty, which gives for example "*:443:".
                        String bstrFinalBinding = strIPFixed + ":" + strPortFixed + ":" + strHostHeaderFixed;

                        // convert cert hash from string to byte array
                        String[] vals2 = szCertificateHashFixed.Split(',');
                        // One byte per comma-separated piece, so "1F,02" gives a two-byte array.
                        byte[] bytCertificateHash = new byte[vals2.Length];
                        // fill bytCertificateHash with hash bytes
                        for (int i = 0; i < vals2.Length; i++)
                        {
                            // HexNumber parses each piece as hex. A piece such as "1G" throws
                            // FormatException and "100" throws OverflowException. Either is caught
                            // below with code 2, before Add runs, so nothing is changed.
                            bytCertificateHash[i] = Byte.Parse(vals2[i], System.Globalization.NumberStyles.HexNumber);
                        }

                        // This Add overload takes a certificate hash and store name and creates an
                        // https binding, which is why no protocol is passed.
                        website.Bindings.Add(bstrFinalBinding, bytCertificateHash, strCertificateStoreNameFixed);

                        // The duplicate check, hash parsing and Add all come before this commit,
                        // so on any failure nothing is written.
                        serverManager.CommitChanges();
                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // A found site reaching this point means the binding was added and committed.
            if (blnFoundWebSite)
            {
                strErrorMsg = "Binding has been added.";
                rVal = 0;
            }
            else
            {
                strErrorMsg = "Web Site '" + strWebSiteIDFixed + "' was not found. ";
                rVal = 3;
            }
            return rVal;
        }


        /// <summary>
        /// Removes every http and https binding of one site whose parsed port equals the given
        /// port, but refuses to leave the site with no bindings. Codes: 0 on success and also when
        /// there is nothing to remove, 1 for bad input, 2 when the collection forbids removal, 3
        /// when removal would empty the site or when IIS throws, 4 when no site has that ID.
        /// </summary>
        public int IIS7WebSiteRemoveBindingByPort(
            String strWebSiteID,        // web site internal ID
            String strPort,             // port number for which to remove bindings - ex.: "1111"
            ref String strErrorMsg)
        {

            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite = false;
            // Drives the outer do-while loop. It is set on every pass that removed a binding.
            bool blnFoundOtherBindWithSamePort;
            int rVal = 0;
            int intPort;
            // Counts removals so the commit and the final message depend on whether anything
            // changed.
            int intBindingsRemoved = 0;
            long lngWebSiteID;
            String bstrIP, bstrHostHeader;
            // Receives the port parsed by Helper_ParseBindingInfo as an int, so it compares
            // numerically with intPort.
            int bstrFinalPort;

            String strWebSiteIDFixed = Helper_FixInstallShieldString(strWebSiteID);
            String strPortFixed = Helper_FixInstallShieldString(strPort);

            // An ID that cleans down to an empty string passes here and fails conversion below
            // with code 1.
            if (String.IsNullOrEmpty(strWebSiteID))
            {
                strErrorMsg = "Cannot remove web site binding: Web Site ID is not specified.";
                return 1;
            }

            if (String.IsNullOrEmpty(strPort))
            {
                strErrorMsg = "Cannot remove web site binding: Port is not specified.";
                return 1;
            }

            try
            {
                // The ID and the port are converted separately so the message names which one
                // failed.
                lngWebSiteID = System.Convert.ToInt64(strWebSiteIDFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Cannot remove bindings: Could not convert web site ID to number: " + ex.ToString();
                return 1;
            }

            try
            {
                // The port is parsed as an int, so "080" and "80" refer to the same port here.
                intPort = System.Convert.ToInt32(strPortFixed);
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Cannot remove bindings: Could not convert port to number: " + ex.ToString();
                return 1;
            }

            // Only ports from 1 to 65535 are accepted. "0" and "70000" both return 1.
            if ((intPort <= 0) || (intPort > 65535))
            {
                strErrorMsg = "Cannot remove bindings: incorrect port specified.";
                return 1;
            }


            try
            {
                // Every check that needs no IIS access has passed by this point.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();
                foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                {
                    if (website.Id == lngWebSiteID)
                    {
                        blnFoundWebSite = true;
                        // A site with no bindings returns 0, because the requested state already
                        // holds.
                        if (website.Bindings == null)
                        {
                            strErrorMsg = "There are no bindings defined. Nothing to remove.";
                            return 0;
                        }

                        // An empty collection is handled the same way as a missing one.
                        if (website.Bindings.Count == 0)
                        {
                            strErrorMsg = "There are no bindings defined. Nothing to remove.";
                            return 0;
                        }

                        // A locked bindings collection is reported as code 2 before any removal is
                        // tried.
                        if (!website.Bindings.AllowsRemove)
                        {
                            strErrorMsg = "Cannot remove bindings: current web site settings don't allow binding removal.";
                            return 2;
                        }

                        // The counter is reset here, just before the removal loop.
                        intBindingsRemoved = 0;
                        // Each pass scans from the start, removes the first match, and leaves the
                        // foreach because the collection has just changed. Passes repeat until one
                        // finds no match. With "*:80:", "*:80:a" and "*:443:" and port 80, pass
                        // one removes "*:80:", pass two removes "*:80:a", and pass three ends the
                        // loop, leaving two removed.
                        do
                        {
                            // Cleared at the start of every pass, so a pass with no match ends the
                            // loop.
                            blnFoundOtherBindWithSamePort = false;
                            // iterate thru bindings to find all http bindings with provided port
                            foreach (Microsoft.Web.Administration.Binding bind in website.Bindings)
                            {
                                // Only http and https bindings are considered. Other protocols on
                                // the same port are left in place.
                                if (String.Equals(bind.Protocol, "http", StringComparison.OrdinalIgnoreCase) || String.Equals(bind.Protocol, "https", StringComparison.OrdinalIgnoreCase))
                                {
                                    // Check if this is an '*:port:' or 'IP:port' binding:
                                    if (bind.IsIPPortHostBinding)
                                    {
                                        // The outputs are reset before each parse so values from
                                        // an earlier binding cannot carry over.
                                        bstrIP = "";
                                        bstrFinalPort = 0;
                                        bstrHostHeader = "";

                                        // Bindings that Helper_ParseBindingInfo cannot parse,
                                        // where it returns false, are skipped and kept.
                                        if (Helper_ParseBindingInfo(
                                            bind.BindingInformation,
                                            ref bstrIP,
                                            ref bstrFinalPort,
                                            ref bstrHostHeader))
                                        {
                                            // The comparison is numeric on the parsed port,
                                            // independent of IP and host header.
                                            if (bstrFinalPort == intPort)
                                            {
                                                blnFoundOtherBindWithSamePort = true;

                                                // Make sure we are not removing ALL of them, since if we remove ALL web bindings from the web site, we will corrupt it!
                                                // This happens before the removal, so we are sure we have always at least 1 bind. prior to removal
                                                if (website.Bindings.Count == 1)
                                                {
                                                    // Removals made earlier in this call are not
                                                    // committed on this path, so the site is left
                                                    // unchanged. With "*:80:" and "*:80:x" and port 80,
                                                    // the first pass removes one, the second finds a
                                                    // single binding left and returns 3, and neither
                                                    // removal is written.
                                                    strErrorMsg = "Removal would result in no bindings left. Cannot remove all web site bindings.";
                                                    return 3;
                                                }

                                                // The removal happens only in memory until
                                                // CommitChanges runs.
                                                website.Bindings.Remove(bind);
                                                intBindingsRemoved++;
                                                // The foreach cannot go on over a collection that
                                                // has just changed, so the outer loop starts a fresh
                                                // scan.
                                                break;
                                            }
                                        }

                                    }
                                }
                            }
                        } while (blnFoundOtherBindWithSamePort);

                        // CommitChanges runs only when something was removed, so a no-op call
                        // writes nothing.
                        if (intBindingsRemoved > 0)
                            serverManager.CommitChanges();

                    }
                }
            }
            catch (System.Exception ex)
            {
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 3;
            }

            if (blnFoundWebSite)
            {
                // The message reports how many bindings were removed, using the converted port
                // number.
                if (intBindingsRemoved == 0)
                    strErrorMsg = "Did not find any http/https bindings to port " + intPort + ". No need to remove.";
                else if (intBindingsRemoved == 1)
                    strErrorMsg = "Removed one binding to port " + intPort + ".";
                else
                    strErrorMsg = "Removed " + intBindingsRemoved + " bindings to port " + intPort + ".";
                // Code 0 covers both the case where bindings were removed and the case where none
                // matched.
                rVal = 0;
            }
            else
            {
                // Code 4 is returned only when no site had the requested ID.
                strErrorMsg = "Did not remove any bindings. Web Site '" + strWebSiteIDFixed + "' was not found.";
                rVal = 4;
            }
            return rVal;
        }

        /// <summary>
        /// Creates a site with one root application, one root virtual directory pointing at
        /// strHomeDir, and one http binding taken verbatim from strServerBindings. It uses the
        /// smallest positive ID not yet taken and returns that ID. When a site with the same name
        /// already exists, it returns 0 with a message and leaves strWebSiteID unchanged. IIS
        /// exceptions return 2.
        /// </summary>
        public int IIS7WebSiteAdd(
            String strWebSiteName,      // web site 'friendly name' - ex.: "New Site"
            String strHomeDir,          // web site home directory (with no trailing backslash) - ex.:"C:\New"
            String strServerBindings,   // bindings - ex.: "10.20.30.40:1111:myhost"
            ref String strWebSiteID,    // internal ID for newly created web site
            ref String strErrorMsg)
        {

            // Output:
            // Returns: 0 in case of success. Non-zero in case of error.
            // strErrorMessage: contains error message if non-zero value returned.

            bool blnFoundWebSite;
            // Starts at 0 and is increased before each test, so the first candidate is 1.
            long lngWebSiteID;
            
            // The cleaned values are used unchanged. Neither the home directory nor the binding is
            // validated.
            String strWebSiteNameFixed = Helper_FixInstallShieldString(strWebSiteName);
            String strHomeDirFixed = Helper_FixInstallShieldString(strHomeDir);
            String strServerBindingsFixed = Helper_FixInstallShieldString(strServerBindings);

            try
            {
                // One ServerManager serves the name check, the ID search and the creation, so all
                // three see the same loaded configuration.
                Microsoft.Web.Administration.ServerManager serverManager = new Microsoft.Web.Administration.ServerManager();

                // Create web site:
                foreach (Microsoft.Web.Administration.Site existingWebSite in serverManager.Sites)
                {
                    // The == comparison is case-sensitive, so "Shop" and "shop" are treated as
                    // different names.
                    if (existingWebSite.Name == strWebSiteNameFixed)
                    {
                        // site already exists
                        strErrorMsg = "Web site '" + strWebSiteNameFixed + "' already exists.";
                        // An existing name is not an error here. The caller gets 0 and a message,
                        // but no ID.
                        return 0;
                    }
                }

                // Now find first available web site ID:
                lngWebSiteID = 0;
                // Each candidate ID rescans every site. With existing IDs 1, 2 and 4, candidates 1
                // and 2 are taken and 3 is chosen.
                do
                {
                    // Increasing the ID at the top of each pass means the last value tested, and
                    // found free, is the one kept.
                    lngWebSiteID++;
                    // Reset on each pass so only a match for the current candidate keeps the loop
                    // going.
                    blnFoundWebSite = false;
                    foreach (Microsoft.Web.Administration.Site website in serverManager.Sites)
                    {
                        if (website.Id == lngWebSiteID)
                        {
                            // A match sends the loop on to the next candidate ID.
                            blnFoundWebSite = true;
                        }
                    }

                } while (blnFoundWebSite);

                // create web site element:
                Microsoft.Web.Administration.Site newWebSite = serverManager.Sites.CreateElement();
                // The ID found above is assigned explicitly rather than left to IIS.
                newWebSite.Id = lngWebSiteID;
                // The name is stored as given. The name check above is the only guard against
                // duplicates.
                newWebSite.Name = strWebSiteNameFixed;
                // CreateElement builds detached elements. Each one becomes part of the site only
                // through the Add calls that follow.
                Microsoft.Web.Administration.Application newApp = newWebSite.Applications.CreateElement();
                // "/" makes this the site's root application.
                newApp.Path = "/";
                // The root virtual directory is created through the application it belongs to.
                Microsoft.Web.Administration.VirtualDirectory newVD = newApp.VirtualDirectories.CreateElement();
                // "/" makes this the root directory of the root application.
                newVD.Path = "/";
                // The path is stored as given. This method neither creates nor checks the folder.
                newVD.PhysicalPath = strHomeDirFixed;
                // The directory is added to the application before the application is added to the
                // site.
                newApp.VirtualDirectories.Add(newVD);
                // The application must be in the site before the site is added to Sites below.
                newWebSite.Applications.Add(newApp);
                // The site gets exactly one binding at creation. More can be added later with
                // IIS7WebSiteAddBinding or IIS7WebSiteAddSSLBinding.
                Microsoft.Web.Administration.Binding newBind = newWebSite.Bindings.CreateElement();
                newBind.BindingInformation = strServerBindingsFixed;
                // The protocol is always http. SSL bindings must be added afterwards.
                newBind.Protocol = "http";
                // The binding is attached before the site is committed.
                newWebSite.Bindings.Add(newBind);

                // The site joins the collection only after all its children are attached.
                serverManager.Sites.Add(newWebSite);
                // A failure here, for example IIS rejecting the entry, is caught below with code
                // 2, and strWebSiteID is not set.
                serverManager.CommitChanges();

                // The ID is returned as decimal text, for example "3". This is the form the other
                // site methods accept as strWebSiteID.
                strWebSiteID = Convert.ToString(lngWebSiteID);
            }
            catch (System.Exception ex)
            {
                // Code 2 covers every failure during the search, the build and the commit.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                return 2;
            }

            // The success message quotes the new ID rather than the site name.
            strErrorMsg = "Created new web site '" + strWebSiteID + "'.";
            return 0;
        }
        #endregion
    }


}
