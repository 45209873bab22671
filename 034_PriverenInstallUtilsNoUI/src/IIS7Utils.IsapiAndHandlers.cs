/*
 * Manages IIS 7 configuration through Microsoft.Web.Administration's ServerManager. It removes
 * ISAPI filters, adds, toggles and removes ISAPI/CGI restriction entries, adds and removes handler
 * mappings, reads anonymous-authentication settings and lists application pools. Each public
 * method creates its own ServerManager, and most pass their string inputs through
 * Helper_FixInstallShieldString before using them. Where a site ID is given, it is parsed and
 * matched against ipMgr.Sites to get a site name, which then selects either a location path in
 * applicationHost.config or a site, application or virtual-directory web.config. Edits are written
 * by CommitChanges on the same ServerManager that produced the collection, and results come back
 * as integer codes plus a readable trail in the ref strErrorMsg.
 */
namespace Priveren.InstallUtilsNoUI
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using Microsoft.Web.Administration;

    /// <summary>
    /// Various utilities for IIS7
    /// </summary>
    public partial class IIS7Utils
    {
        /// <summary>
        /// Removes an ISAPI filter
        /// </summary>
        /// <param name="strWebSiteID">Website ID. This is not required.</param>
        /// <param name="strFilterName">ISAPI filter name. This is required.</param>
        /// <returns></returns>
        public int IIS7RemoveISAPIFilter(string strWebSiteID, string strFilterName, ref string strErrorMsg)
        {
            // Parsed site ID. It is set to -1 when no ID is given; in that branch it is never
            // compared against Site.Id, because the lookup only runs when an ID is present.
            long lWebSiteID;
            string strValWebSiteID;
            string strFilterNameFixed;
            string strWebSiteName;
            string strLocationPath;
            ServerManager ipMgr;
            Configuration ipConfig;
            ConfigurationSection ipSection;
            ConfigurationElementCollection ipCollection;
            ConfigurationElement ipElement;
            bool bWebsiteFound;

            // strWebSiteName must start as "" because the GetSection choice below treats an empty
            // name as "server level". Only a successful site lookup replaces it.
            lWebSiteID = 0;
            strWebSiteName = "";
            strValWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
            strFilterNameFixed = Helper_FixInstallShieldString(strFilterName);

            //Get filter name from installshield variable
            if (String.IsNullOrEmpty(strFilterNameFixed))
            {
                // Return codes used by this method: 1 missing name, 2 ServerManager creation or
                // any failure while editing, 3 unparseable site ID, 4 site enumeration threw, 5 no
                // site with that ID, 6 config, section or collection came back null.
                strErrorMsg = "Cannot remove ISAPI filter: name is not specified.";
                return 1; //Input parameter issue
            }

            //Construct ipMgr object
            try
            {
                // Construction is wrapped so any exception becomes return code 2 with the
                // exception text, instead of propagating to the caller.
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            //If web site ID is specified, make sure it is valid
            if (String.IsNullOrEmpty(strValWebSiteID))
            {
                // An empty ID means the filter is looked up in the server-level isapiFilters
                // section; no site lookup is done.
                lWebSiteID = -1;
            }
            else
            {
                //Get website ID from installshield variable
                try
                {
                    // Convert.ToInt64 throws on non-numeric text or values outside the Int64
                    // range. For example, "1" becomes 1, while "abc" or "99999999999999999999" end
                    // here with code 3.
                    lWebSiteID = Convert.ToInt64(strValWebSiteID);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Could not convert web site ID to a number: " + ex.ToString();
                    return 3;
                }

                //Enumerate all web site, see if the given website ID is there
                bWebsiteFound = false;
                try
                {
                    // Linear scan of every site. The first site whose Id equals the parsed value
                    // supplies the name used as the location path, and the break stops the scan
                    // there.
                    foreach (Site ipSite in ipMgr.Sites)
                    {
                        if (ipSite.Id == lWebSiteID)
                        {
                            bWebsiteFound = true;
                            strWebSiteName = ipSite.Name;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Exception occurred: " + ex.ToString();
                    return 4; //Exception occurred
                }

                if (!bWebsiteFound)
                {
                    // An ID that parses but matches no site is an error (code 5). It does not fall
                    // back to the server-level section.
                    strErrorMsg = "Web site '" + strValWebSiteID + "' was not found.";
                    return 5;
                }
            }

            //Get collection of ISAPI filters
            try
            {
                //Get "isapiFilters" collection
                ipConfig = ipMgr.GetApplicationHostConfiguration();
                if (ipConfig == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 6;
                }

                //Get section of the locaiton path
                strLocationPath = "system.webServer/isapiFilters";
                // With no site name, the root isapiFilters section is read. With a name such as
                // "Default Web Site", GetSection reads the copy of the section scoped by that
                // location path in applicationHost.config.
                if (String.IsNullOrEmpty(strWebSiteName))
                {
                    ipSection = ipConfig.GetSection(strLocationPath);
                }
                else
                {
                    ipSection = ipConfig.GetSection(strLocationPath, strWebSiteName);
                }
                if (ipSection == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 6;
                }

                ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = "Failed to get ISAPI filter collection.";
                    return 6;
                }

                //Iterate all ISAPI filters, see if it already exists
                ipElement = null;
                // The lookup is by the "name" attribute, compared case-insensitively (ignoreCase
                // true), so "MyFilter" matches "myfilter". Elements that return no name attribute
                // are skipped.
                foreach (ConfigurationElement ipTmpElement in ipCollection)
                {
                    ConfigurationAttribute ipTmpAttribute = ipTmpElement.GetAttribute("name");
                    if (ipTmpAttribute == null)
                    {
                        continue;
                    }

                    //Match the name
                    if (String.Compare(ipTmpAttribute.Value.ToString(), strFilterNameFixed, true) == 0)
                    {
                        // Only the first matching element is kept. Removal happens after the loop,
                        // so the collection is not changed while it is being enumerated.
                        ipElement = ipTmpElement;
                        break;
                    }
                }

                // A filter that is not there counts as success (0) with a note. Calling this
                // method again after a successful removal therefore also returns 0.
                if (ipElement == null)
                {
                    strErrorMsg = "The specified ISAPI filter was not found. No need to delete.";
                    return 0; //Filter does not exist
                }

                //Remove the ISAPI filter
                ipCollection.Remove(ipElement);
                // The Remove only changes ServerManager's in-memory copy. CommitChanges writes it
                // to the configuration file, and without it nothing on disk would change.
                ipMgr.CommitChanges();
            }
            catch (Exception ex)
            {
                // Code 2 is shared by ServerManager creation and any exception during lookup,
                // removal or commit. Only the message text distinguishes them.
                strErrorMsg = "Failed to remove ISAPI filter. Exception occurred: " + ex.ToString();
                return 2;
            }

            strErrorMsg = "Successfully removed ISAPI filter.";
            return 0;
        }



        /// <summary>
        /// Add an ISAPI or CGI restriction
        /// </summary>
        /// <param name="strDescription">ISAPI or CGI description, such as "dotnetisapi.dll". This is required.</param>
        /// <param name="strFile">The file to be allowed or restricted, such as "Wservice.exe" or "C:\Program Files\Priveren\Wservice.exe". This is required.</param>
        /// <param name="lAllowed">0 = restricted; 1 = allowed</param>
        /// <param name="strGroupID">Group ID to associate with ISAPI or CGI. This is optional.</param>
        /// <param name="strErrorMsg">error message</param>
        /// <returns>
        /// success: 0
        /// fail: otherwise
        /// </returns>
        public int IIS7AddISAPIOrCGIRestriction(
            string strDescription,
            string strFile,
            long lAllowed,
            string strGroupID,
            ref string strErrorMsg
            )
        {
            // Values after Helper_FixInstallShieldString; these are what get compared and written,
            // not the raw parameters.
            string strDescriptionFixed;
            string strFileFixed;
            string strGroupIDFixed;
            // Target value for the entry's "allowed" attribute, derived from lAllowed below.
            bool bAllow;

            //Fix installshield string
            strDescriptionFixed = Helper_FixInstallShieldString(strDescription);
            strFileFixed = Helper_FixInstallShieldString(strFile);
            strGroupIDFixed = Helper_FixInstallShieldString(strGroupID);

            //Translate lAllowed into boolean
            bAllow = false;
            // Only exactly 1 maps to allowed. Every other value, including 2 or -1, writes allowed
            // = false.
            if (lAllowed == 1)
            {
                bAllow = true;
            }

            //Get description from installshield variable
            if (String.IsNullOrEmpty(strDescriptionFixed))
            {
                // Description and file are required. The group ID is not checked and is written as
                // whatever the helper returned, empty included.
                strErrorMsg = "Cannot add ISAPI/CGI restriction: description is not specified.";
                return 1; //Input parameter issue
            }

            //Get file from installshield variable
            if (String.IsNullOrEmpty(strFileFixed))
            {
                strErrorMsg = "Cannot add ISAPI/CGI restriction: target file is not specified.";
                return 1; //Input parameter issue
            }


            //Construct ipMgr object
            ServerManager ipMgr;
            try
            {
                // Same guarded construction as the other methods: a failure becomes code 2 with
                // the exception text.
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            try
            {
                //Get root "webServer/security/isapiCgiRestriction" collection
                Configuration ipConfig = ipMgr.GetApplicationHostConfiguration();
                if (ipConfig == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                //Get section of the locaiton path
                string strLocationPath = "system.webServer/security/isapiCgiRestriction";
                // The restriction list is always read at server level. No site location path is
                // used, so entries apply to the whole server.
                ConfigurationSection ipSection = ipConfig.GetSection(strLocationPath);
                if (ipSection == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                // Codes in this method: 1 bad input, 2 creation or editing exception, 3 config or
                // section null, 4 collection null.
                ConfigurationElementCollection ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = "Failed to get ISAPI/CGI restriction collection.";
                    return 4;//Failed to get child collection
                }

                //Iterate all ISAPI/CGI restrictions, see if it already exists
                foreach (ConfigurationElement ipElement in ipCollection)
                {
                    // Entries are keyed on "path", compared case-insensitively as whole strings.
                    // "C:\App\W.exe" matches "c:\app\w.exe", but a bare "W.exe" does not match an
                    // entry stored with a full path, so a new entry would be added instead.
                    ConfigurationAttribute ipAttribute = ipElement.GetAttribute("path");
                    if (ipAttribute == null)
                    {
                        continue;
                    }

                    //An "isapiCgiRestriction" is uniquely identified by the "Path" attribute
                    //If there is an existing one that matches the path (file), update the description, groupID, and allowed settings.
                    if (String.Compare(ipAttribute.Value.ToString(), strFileFixed, true) == 0)
                    {
                        try
                        {
                            // An existing entry has allowed, groupId and description overwritten
                            // and is committed immediately. The method then returns, so the
                            // creation branch below is never reached for a matching path.
                            ipElement["allowed"] = bAllow;
                            ipElement["groupId"] = strGroupIDFixed;
                            ipElement["description"] = strDescriptionFixed;
                            ipMgr.CommitChanges();
                        }
                        catch (Exception ex)
                        {
                            // If updating or committing the existing entry throws, the return
                            // value is still 0. Only the message text tells the caller that the
                            // update did not complete.
                            strErrorMsg = "The specified ISAPI/CGI restriction already exists. Failed to update all attributes: " + ex.ToString();
                            return 0;
                        }

                        //The "isapiCgiRestriction" already exists. And it was updated.
                        strErrorMsg = "The specified ISAPI/CGI restriction already exists. All attributes have been updated.";
                        // Update path finished; the same code 0 as a fresh add, told apart only by
                        // the message.
                        return 0;
                    }
                }

                //Create th ISAPI/CGI restriction
                ConfigurationElement ipRestriction = ipCollection.CreateElement("add");
                // The new <add> element holds all four attributes. It is not part of the
                // configuration until it is added to the collection and committed.
                ipRestriction["path"] = strFileFixed;
                ipRestriction["allowed"] = bAllow;
                ipRestriction["groupId"] = strGroupIDFixed;
                ipRestriction["description"] = strDescriptionFixed;

                //Add the ISAPI/CGI restriction
                ipCollection.Add(ipRestriction);
                // Commit writes the new entry. An exception from Add or CommitChanges is caught
                // below as code 2.
                ipMgr.CommitChanges();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to add ISAPI/CGI restriction. Exception occurred: " + ex.ToString();
                return 2;
            }

            strErrorMsg = "Successfully added ISAPI/CGI restriction.";
            return 0;
        }

        /// <summary>
        /// Enable an ISAPI or CGI restriction
        /// </summary>
        /// <param name="strDescription">ISAPI or CGI description, such as "dotnetisapi.dll". This is required.</param>
        /// <param name="lAllowed">0 = restricted; 1 = allowed</param>
        /// <param name="strErrorMsg">error message</param>
        /// <returns>
        /// success: 0
        /// fail: otherwise
        /// </returns>
        public int IIS7EnableISAPIOrCGIRestriction(
            string strDescription,
            long lAllowed,
            ref string strErrorMsg
            )
        {
            // Only the description is needed; entries are found by it, not by path.
            string strDescriptionFixed;
            bool bAllow;

            //Fix installshield string
            strDescriptionFixed = Helper_FixInstallShieldString(strDescription);

            //Translate lAllowed into boolean
            bAllow = false;
            // As in the add method, only lAllowed == 1 enables the entry. Any other number
            // disables it.
            if (lAllowed == 1)
            {
                bAllow = true;
            }

            //Get description from installshield variable
            if (String.IsNullOrEmpty(strDescriptionFixed))
            {
                // Same code 1 for a missing description. The message text uses the word "add",
                // although this method only updates existing entries.
                strErrorMsg = "Cannot add ISAPI/CGI restriction: description is not specified.";
                return 1; //Input parameter issue
            }

            //Construct ipMgr object
            ServerManager ipMgr;
            try
            {
                // Guarded construction; a failure is reported as code 2.
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            try
            {
                //Get root "webServer/security/isapiCgiRestriction" collection
                Configuration ipConfig = ipMgr.GetApplicationHostConfiguration();
                if (ipConfig == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                //Get section of the locaiton path
                string strLocationPath = "system.webServer/security/isapiCgiRestriction";
                // This also uses the server-level isapiCgiRestriction section only, with codes 3
                // and 4 for null config, section or collection.
                ConfigurationSection ipSection = ipConfig.GetSection(strLocationPath);
                if (ipSection == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                ConfigurationElementCollection ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = "Failed to get ISAPI/CGI restriction collection.";
                    return 4;//Failed to get child collection
                }

                //Iterate all ISAPI/CGI restrictions, see if it already exists
                foreach (ConfigurationElement ipElement in ipCollection)
                {
                    // Matching here is on "description", case-insensitively, and the loop has no
                    // break. Every entry sharing that description gets the same allowed value; for
                    // example, two entries described "ASP.NET v4" are both switched. CommitChanges
                    // runs after the loop even if nothing matched, and the method then still
                    // returns 0.
                    ConfigurationAttribute ipAttribute = ipElement.GetAttribute("description");
                    if (ipAttribute == null)
                    {
                        continue;
                    }

                    //An "isapiCgiRestriction" is uniquely identified by the "Description" attribute
                    //If there is an existing one that matches the description, update the allowed setting.
                    if (String.Compare(ipAttribute.Value.ToString(), strDescriptionFixed, true) == 0)
                    {
                        //Enable the ISAPI/CGI restrictoin
                        ipElement["allowed"] = bAllow;
                    }
                }

                //commit changes
                ipMgr.CommitChanges();
            }
            catch (Exception ex)
            {
                // Any exception while reading attributes, setting "allowed" or committing becomes
                // code 2.
                strErrorMsg = "Failed to update ISAPI/CGI restriction. Exception occurred: " + ex.ToString();
                return 2;
            }

            // The same message and code 0 are produced whether zero, one or several entries
            // matched.
            strErrorMsg = "Successfully added ISAPI/CGI restriction.";
            return 0;
        }


        /// <summary>
        /// Remove an ISAPI or CGI restriction
        /// </summary>
        /// <param name="strFile">The file to be removed, such as "Wservice.exe" or "C:\Program Files\Priveren\Wservice.exe". This is required.</param>
        /// <param name="strErrorMsg">error message</param>
        /// <returns>
        /// success: 0
        /// fail: otherwise
        /// </returns>
        public int IIS7RemoveISAPIOrCGIRestriction(
            string strFile,
            ref string strErrorMsg
            )
        {
            // The file path is the only key; description and group are not consulted.
            string strFileFixed;

            //Fix installshield string
            strFileFixed = Helper_FixInstallShieldString(strFile);

            //Get file from installshield variable
            if (String.IsNullOrEmpty(strFileFixed))
            {
                // An empty path stops the method before any ServerManager is created.
                strErrorMsg = "Cannot remove ISAPI/CGI restriction: file is not specified.";
                return 1; //Input parameter issue
            }


            //Construct ipMgr object
            ServerManager ipMgr;
            try
            {
                // Guarded construction; a failure is reported as code 2.
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            try
            {
                //Get root "webServer/security/isapiCgiRestriction" collection
                Configuration ipConfig = ipMgr.GetApplicationHostConfiguration();
                if (ipConfig == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                //Get section of the locaiton path
                string strLocationPath = "system.webServer/security/isapiCgiRestriction";
                // Server-level isapiCgiRestriction section, matching the section the add method
                // writes to.
                ConfigurationSection ipSection = ipConfig.GetSection(strLocationPath);
                if (ipSection == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;//No parent website, nowhere to add ISAPI/CGI restriction
                }

                ConfigurationElementCollection ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = "Failed to get ISAPI/CGI restriction collection.";
                    return 4;//Failed to get child collection
                }

                //Iterate all ISAPI/CGI restrictions, see if it already exists
                ConfigurationElement ipElement = null;
                foreach (ConfigurationElement ipTmpElement in ipCollection)
                {
                    // Case-insensitive whole-string match on "path". The path must be written the
                    // same way as in the stored entry, apart from letter case.
                    ConfigurationAttribute ipAttribute = ipTmpElement.GetAttribute("path");
                    if (ipAttribute == null)
                    {
                        continue;
                    }

                    //An "isapiCgiRestriction" is uniquely identified by the "Path" attribute
                    //If there is an existing one that matches the path (file), remove it.
                    if (String.Compare(ipAttribute.Value.ToString(), strFileFixed, true) == 0)
                    {
                        // The first match is kept and removed after the loop, so the collection is
                        // not modified during enumeration.
                        ipElement = ipTmpElement;
                        break;
                    }
                }

                if (ipElement == null)
                {
                    // A missing entry returns 0 with a note, so repeated uninstall calls do not
                    // fail.
                    strErrorMsg = "The specified ISAPI/CGI restriction was not found. No need to delete.";
                    return 0; //Restriction does not exist
                }

                //Remove the ISAPI/CGI restriction
                ipCollection.Remove(ipElement);
                // Commit persists the removal. Without it the entry would only be gone from the
                // in-memory copy.
                ipMgr.CommitChanges();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to remove ISAPI/CGI restriction. Exception occurred: " + ex.ToString();
                return 2;
            }

            strErrorMsg = "Successfully removed ISAPI/CGI restriction.";
            return 0;
        }

        /// <summary>
        /// Adds a handler mapping named strHandlerName to system.webServer/handlers, or updates the
        /// existing one of that name. With a site ID, it writes to that site's (or application's or
        /// directory's) web.config when one loads, and otherwise to a location path in
        /// applicationHost.config. Without a site ID it writes to the server-level section. Codes:
        /// 0 success or update attempted, 1 missing name, 2 creation or editing exception, 3 bad
        /// ID, 4 site enumeration threw, 5 site not found, 6 config, section or collection missing.
        /// </summary>
        public int IIS7AddHandlerMapping(string strWebSiteID, string strAppName, string strVirtualDir, string strHandlerName, string strPath, string strVerb, string strModules, string strScriptProcessor, string strResourceType, string strRequiredAccess, string strPreCondition, ref string strErrorMsg)
        {
            // Set once the target is a web.config. It decides whether the section is fetched with
            // or without a location path.
            bool bWebConfigExists;
            long lWebSiteID;
            string strValWebSiteID, strValAppName, strValVirtualDir;
            string strValPath, strValVerb, strValHandlerName;
            string strValModules, strValScriptProcessor, strValResourceType;
            string strValRequiredAccess, strValPreCondition;
            string strWebSiteName, strLocationPath, strSectionLocation;
            bool bWebsiteFound;
            ServerManager ipMgr;
            Configuration ipConfig;
            ConfigurationSection ipSection;
            ConfigurationElementCollection ipCollection, ipChildCollection;
            ConfigurationElement ipElement;

            // strWebSiteName stays "" unless a site ID is given and found; every later branch keys
            // off that.
            bWebConfigExists = false;
            lWebSiteID = 0;
            strWebSiteName = "";
            strValWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
            strValAppName = Helper_FixInstallShieldString(strAppName);
            strValVirtualDir = Helper_FixInstallShieldString(strVirtualDir);
            strValPath = Helper_FixInstallShieldString(strPath);
            strValVerb = Helper_FixInstallShieldString(strVerb);
            strValHandlerName = Helper_FixInstallShieldString(strHandlerName);
            strValModules = Helper_FixInstallShieldString(strModules);
            strValScriptProcessor = Helper_FixInstallShieldString(strScriptProcessor);
            strValResourceType = Helper_FixInstallShieldString(strResourceType);
            strValRequiredAccess = Helper_FixInstallShieldString(strRequiredAccess);
            // All inputs are passed through the helper, but only the handler name is required.
            // Empty path, verb, modules and so on are written as empty strings.
            strValPreCondition = Helper_FixInstallShieldString(strPreCondition);

            //Get handler name from installshield variable
            if (String.IsNullOrEmpty(strValHandlerName))
            {
                strErrorMsg = "Cannot add handler mapping: name is not specified.";
                return 1; //Input parameter issue
            }

            // "/" is normalised to "" so that it means "site root" and is never joined into paths.
            // For example, app "/" with vdir "api" becomes app "" and leads to
            // GetWebConfiguration(site, "api").
            if (strValAppName == "/")
            {
                strValAppName = "";
            }
            if (strValVirtualDir == "/")
            {
                strValVirtualDir = "";
            }

            //Construct ipMgr object
            try
            {
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            //If web site ID is specified, make sure it is valid
            //If a valid web site ID is specified, then we try to get the web.config file for it
            if (!String.IsNullOrEmpty(strValWebSiteID))
            {
                //Get website ID from installshield variable
                try
                {
                    // Same parse as elsewhere: non-numeric or out-of-range text returns code 3.
                    lWebSiteID = Convert.ToInt64(strValWebSiteID);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Could not convert web site ID to a number: " + ex.ToString();
                    return 3;
                }

                //Enumerate all web site, see if the given website ID is there
                bWebsiteFound = false;
                try
                {
                    // The first site whose Id matches supplies the name used for web.config lookup
                    // and for location paths.
                    foreach (Site ipSite in ipMgr.Sites)
                    {
                        if (ipSite.Id == lWebSiteID)
                        {
                            bWebsiteFound = true;
                            strWebSiteName = ipSite.Name;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Exception occurred: " + ex.ToString();
                    return 4; //Exception occurred
                }

                if (!bWebsiteFound)
                {
                    // An unknown site ID is an error; the method does not write to server level
                    // instead.
                    strErrorMsg = "Web site '" + strValWebSiteID + "' was not found.";
                    return 5;
                }
            }

            //Get web.config
            strErrorMsg = "";
            // strErrorMsg is cleared and then used as a running log. Even a successful return
            // carries lines such as "Found web.config." followed by the final status.
            try
            {
                Configuration ipWebConfig = null;

                //If we have the website name, try to get web.config
                if (!String.IsNullOrEmpty(strWebSiteName))
                {
                    try
                    {
                        // Picks the virtual path for GetWebConfiguration. For example, site
                        // "Default Web Site" with app "Shop" and vdir "img" gives the path
                        // "Shop/img"; with only one of them set, that one alone is used; with
                        // neither set, the site root is used.
                        if ((strValAppName == "") && (strValVirtualDir == ""))
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName);
                        }
                        else if (strValVirtualDir == "")
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValAppName);
                        }
                        else if (strValAppName == "")
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValVirtualDir);
                        }
                        else
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValAppName + "/" + strValVirtualDir);
                        }
                    }
                    catch
                    {
                        // Any failure to open the web.config is swallowed and treated like "no
                        // web.config", which sends the write to applicationHost.config.
                        ipWebConfig = null;
                    }
                }

                if (ipWebConfig == null)
                {
                    strErrorMsg = strErrorMsg + "Did not find web.config.\r\n";

                    //Get major config file
                    ipConfig = ipMgr.GetApplicationHostConfiguration();
                    // Reached only when no web.config was obtained. A null applicationHost
                    // configuration is code 6.
                    if (ipConfig == null)
                    {
                        strErrorMsg = strErrorMsg + "Failed to get ApplicationHost config info.";
                        return 6;//Failed to get config info
                    }
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Found web.config.\r\n";

                    bWebConfigExists = true;
                    // From here on ipConfig refers to the web.config. CommitChanges on ipMgr will
                    // write to that file.
                    ipConfig = ipWebConfig;
                }

                //Get section for handler mappings
                strLocationPath = "system.webServer/handlers";
                strSectionLocation = "";

                //If website name is specified, get the section for the specified location path
                if (String.IsNullOrEmpty(strWebSiteName))
                {
                    // No site: the server-level handlers section of applicationHost.config is
                    // used.
                    ipSection = ipConfig.GetSection(strLocationPath);
                }
                else if (bWebConfigExists)
                {
                    //Web.config exists, don't try to get the section from ipConfig.
                    ipSection = ipConfig.GetSection(strLocationPath);
                }
                else
                {
                    // applicationHost.config with a site: the location path is rebuilt from the
                    // site name plus the app and vdir. For example, "Default Web Site" + "Shop" +
                    // "img" gives "Default Web Site/Shop/img". In the web.config branch
                    // strSectionLocation stays "", because that file is already scoped, so later
                    // messages show an empty location path.
                    strSectionLocation = strWebSiteName;
                    if ((strValAppName != "") && (strValVirtualDir != ""))
                    {
                        strSectionLocation = strSectionLocation + "/" + strValAppName + "/" + strValVirtualDir;
                    }
                    else if (strValAppName != "")
                    {
                        strSectionLocation = strSectionLocation + "/" + strValAppName;
                    }
                    else if (strValVirtualDir != "")
                    {
                        strSectionLocation = strSectionLocation + "/" + strValVirtualDir;
                    }
                    ipSection = ipConfig.GetSection(strLocationPath, strSectionLocation);
                }
                // A null section or collection ends with code 6. The message includes the location
                // path so the caller can see which scope was tried.
                if (ipSection == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to get config section '" + strLocationPath + "' (location path: '" + strSectionLocation + "').";
                    return 6;//Failed to get config info
                }

                //Get main "handlers" section
                ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to get handler collection (location path: '" + strSectionLocation + "').";
                    return 6;//Failed to get config info
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Retrieved handler collection (location path: '" + strSectionLocation + "').\r\n";
                }

                //Look for existing handler mapping
                ipChildCollection = ipCollection;
                // ipChildCollection and ipCollection refer to the same handlers collection; both
                // names are used interchangeably below.
                foreach (ConfigurationElement ipTmpElement in ipChildCollection)
                {
                    // Handlers are keyed on "name", compared case-insensitively. Unnamed elements
                    // are skipped.
                    ConfigurationAttribute ipTmpAttribute = ipTmpElement.GetAttribute("name");
                    if (ipTmpAttribute == null)
                    {
                        continue;
                    }

                    //Match the name
                    if (String.Compare(ipTmpAttribute.Value.ToString(), strValHandlerName, true) == 0)
                    {
                        //Already exists, just set the attributes
                        try
                        {
                            // An existing handler keeps its name and gets all seven other
                            // attributes overwritten, including empty strings, and is committed at
                            // once. The attribute is called "requireAccess" here, fed from
                            // strRequiredAccess.
                            ipTmpElement["path"] = strValPath;
                            ipTmpElement["verb"] = strValVerb;
                            ipTmpElement["modules"] = strValModules;
                            ipTmpElement["scriptProcessor"] = strValScriptProcessor;
                            ipTmpElement["resourceType"] = strValResourceType;
                            ipTmpElement["requireAccess"] = strValRequiredAccess;
                            ipTmpElement["preCondition"] = strValPreCondition;
                            ipMgr.CommitChanges();
                        }
                        catch (Exception ex)
                        {
                            // Failure to update or commit an existing handler still returns 0,
                            // with the exception appended to the log.
                            strErrorMsg = strErrorMsg + "The specified handler already exists. Failed to update all attributes: " + ex.ToString();
                            return 0;
                        }

                        //The "addHandler" already exists. And it was updated.
                        strErrorMsg = strErrorMsg + "The specified handler already exists. All attributes have been updated.";
                        return 0;
                    }

                }

                //Create "addHandler"
                ipElement = ipChildCollection.CreateElement();
                // CreateElement() with no argument produces the collection's default add element,
                // which is then filled with all eight attributes.
                ipElement["name"] = strValHandlerName;
                ipElement["path"] = strValPath;
                ipElement["verb"] = strValVerb;
                ipElement["modules"] = strValModules;
                ipElement["scriptProcessor"] = strValScriptProcessor;
                ipElement["resourceType"] = strValResourceType;
                ipElement["requireAccess"] = strValRequiredAccess;
                ipElement["preCondition"] = strValPreCondition;

                //Add element
                ipChildCollection.Add(ipElement);
                // Add places the element in the chosen collection, and CommitChanges writes it to
                // the web.config or applicationHost.config chosen above.
                ipMgr.CommitChanges();
            }
            catch (Exception ex)
            {
                // The exception text is appended rather than replacing the log, so the steps that
                // succeeded before the failure stay visible.
                strErrorMsg = strErrorMsg + "Exception occurred: " + ex.ToString();
                return 2;
            }

            strErrorMsg = strErrorMsg + "Successfully added handler mapping.";
            return 0;
        }


        /// <summary>
        /// Removes a handler by name in two phases. First it removes the handler from the site's
        /// web.config when a site is given and the file loads; failures there are only logged. Then
        /// it removes the handler from applicationHost.config, at the site's location path or at
        /// server level. Codes: 0 removed or absent, 1 missing name, 2 creation or unexpected
        /// exception, 3 bad ID, 4 enumeration threw, 5 site not found, 6 applicationHost section
        /// missing, 7 web.config delete failed and applicationHost had no entry, 8 applicationHost
        /// delete failed.
        /// </summary>
        public int IIS7RemoveHandlerMapping(string strWebSiteID, string strAppName, string strVirtualDir, string strHandlerName, ref string strErrorMsg)
        {
            // Starts true and is cleared only when deleting from web.config throws. It is read
            // later only when applicationHost.config has no matching handler, to choose between
            // codes 0 and 7.
            bool bRemovedFromAppHostConfig = true;  //Set to false if removing from web.config failed
            long lWebSiteID;
            string strValWebSiteID, strValAppName, strValVirtualDir;
            string strValHandlerName;
            string strWebSiteName, strLocationPath, strSectionLocation;
            bool bWebsiteFound;
            ServerManager ipMgr;
            Configuration ipConfig;
            ConfigurationSection ipSection;
            ConfigurationElementCollection ipCollection, ipChildCollection;
            ConfigurationElement ipElement;

            lWebSiteID = 0;
            strWebSiteName = "";
            strValWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
            strValAppName = Helper_FixInstallShieldString(strAppName);
            strValVirtualDir = Helper_FixInstallShieldString(strVirtualDir);
            strValHandlerName = Helper_FixInstallShieldString(strHandlerName);

            //Get handler name from installshield variable
            if (String.IsNullOrEmpty(strValHandlerName))
            {
                strErrorMsg = "Cannot remove handler mapping: name is not specified.";
                return 1; //Input parameter issue
            }

            // "/" means site root and is turned into "" so that it never appears in a built path,
            // as in the add method.
            if (strValAppName == "/")
            {
                strValAppName = "";
            }
            if (strValVirtualDir == "/")
            {
                strValVirtualDir = "";
            }

            //Construct ipMgr object
            try
            {
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 2;
            }

            //If web site ID is specified, make sure it is valid
            //If a valid web site ID is specified, then we try to get the web.config file for it
            if (!String.IsNullOrEmpty(strValWebSiteID))
            {
                //Get website ID from installshield variable
                try
                {
                    // Non-numeric or out-of-range IDs stop with code 3 before anything is removed.
                    lWebSiteID = Convert.ToInt64(strValWebSiteID);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Could not convert web site ID to a number: " + ex.ToString();
                    return 3;
                }

                //Enumerate all web site, see if the given website ID is there
                bWebsiteFound = false;
                try
                {
                    // The first site with a matching Id supplies the name used for both the
                    // web.config and the location path.
                    foreach (Site ipSite in ipMgr.Sites)
                    {
                        if (ipSite.Id == lWebSiteID)
                        {
                            bWebsiteFound = true;
                            strWebSiteName = ipSite.Name;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Exception occurred: " + ex.ToString();
                    return 4; //Exception occurred
                }

                if (!bWebsiteFound)
                {
                    strErrorMsg = "Web site '" + strValWebSiteID + "' was not found.";
                    return 5;
                }
            }

            // The log starts empty; each phase appends a line ending in "\r\n", so the caller gets
            // a step-by-step account.
            strErrorMsg = "";
            try
            {
                Configuration ipWebConfig = null;

                strLocationPath = "system.webServer/handlers";
                // strSectionLocation stays "" throughout the web.config phase, so those messages
                // always show an empty location path.
                strSectionLocation = "";

                // Without a site there is no web.config to try, and the method goes straight to
                // the server-level applicationHost section.
                if (String.IsNullOrEmpty(strWebSiteName))
                {
                    strErrorMsg = strErrorMsg + "Website not specified. Not removing from web.config.\r\n";
                }
                else
                {
                    strErrorMsg = strErrorMsg + "Website specified. Removing from web.config...\r\n";

                    //Get webConfig
                    try
                    {
                        // Same virtual-path choice as when adding: app and vdir are joined as
                        // "app/vdir" when both are set, and one is used alone when the other is
                        // empty.
                        if ((strValAppName == "") && (strValVirtualDir == ""))
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName);
                        }
                        else if (strValVirtualDir == "")
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValAppName);
                        }
                        else if (strValAppName == "")
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValVirtualDir);
                        }
                        else
                        {
                            ipWebConfig = ipMgr.GetWebConfiguration(strWebSiteName, strValAppName + "/" + strValVirtualDir);
                        }
                    }
                    catch
                    {
                        // A web.config that cannot be opened is not an error here; the method just
                        // moves on to applicationHost.config.
                        ipWebConfig = null;
                    }


                    if (ipWebConfig == null)
                    {
                        strErrorMsg = strErrorMsg + "Did not find web.config. Not removing from web.config.\r\n";
                    }
                    else
                    {
                        strErrorMsg = strErrorMsg + "Found web.config.\r\n";

                        //Get section for handler mappings
                        try
                        {
                            // Each web.config step has its own catch, so a failure only adds a
                            // note and execution continues to the applicationHost phase.
                            ipSection = ipWebConfig.GetSection(strLocationPath);
                        }
                        catch
                        {
                            ipSection = null;
                        }
                        if (ipSection == null)
                        {
                            strErrorMsg = strErrorMsg + "Failed to get config section '" + strLocationPath + "' from web.config (location path: '" + strSectionLocation + "').\r\n";
                        }
                        else
                        {
                            //Get collection of handlers within this websit
                            try
                            {
                                ipCollection = ipSection.GetCollection();
                            }
                            catch
                            {
                                ipCollection = null;
                            }
                            if (ipCollection == null)
                            {
                                strErrorMsg = strErrorMsg + "Failed to get handler collection from web.config (location path: '" + strSectionLocation + "').\r\n";
                            }
                            else
                            {
                                // Reset before searching, so a match from this phase is not
                                // confused with the later applicationHost search, which resets it
                                // again.
                                ipElement = null;

                                //Iterate all handler mappings within this website, see if we find the specified handler
                                foreach (ConfigurationElement ipTmpElement in ipCollection)
                                {
                                    ConfigurationAttribute ipTmpAttribute = ipTmpElement.GetAttribute("name");
                                    //This handler does not have a name
                                    if (ipTmpAttribute == null)
                                    {
                                        continue;
                                    }

                                    //The given handler already exists
                                    if (String.Compare(ipTmpAttribute.Value.ToString(), strValHandlerName, true) == 0)
                                    {
                                        ipElement = ipTmpElement;
                                        break;
                                    }
                                }

                                if (ipElement == null)
                                {
                                    strErrorMsg = strErrorMsg + "The specified handler was not found in web.config (location path: '" + strSectionLocation + "'). No need to delete.\r\n";
                                }
                                else
                                {
                                    //Already exists, remove it
                                    try
                                    {
                                        // This commit writes the web.config change on its own,
                                        // before the applicationHost phase runs and commits
                                        // separately.
                                        ipCollection.Remove(ipElement);
                                        ipMgr.CommitChanges();
                                        strErrorMsg = strErrorMsg + "Successfully deleted the specified handler from web.config (location path: '" + strSectionLocation + "').\r\n";
                                    }
                                    catch (Exception ex)
                                    {
                                        strErrorMsg = strErrorMsg + "The specified handler was found in web.config (location path: '" + strSectionLocation + "'). Failed to delete it: " + ex.ToString()+"\r\n";
                                        // Only an exception during Remove or CommitChanges clears
                                        // the flag. A handler that was not found leaves it true.
                                        bRemovedFromAppHostConfig = false;
                                    }
                                }
                            }
                        }
                    }

                }

                //Get major config file
                ipConfig = ipMgr.GetApplicationHostConfiguration();
                // Unlike the web.config phase, a missing applicationHost configuration ends the
                // method with code 6.
                if (ipConfig == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to get ApplicationHost config info.";
                    return 6;//Failed to get config info
                }

                // The location path is rebuilt for applicationHost.config. For example, site "S",
                // app "", vdir "v" gives "S/v", and no site leaves it "" so the server-level
                // section is read.
                strSectionLocation = "";
                if (String.IsNullOrEmpty(strWebSiteName))
                {
                    ipSection = ipConfig.GetSection(strLocationPath);
                }
                else
                {
                    strSectionLocation = strWebSiteName;
                    if ((strValAppName != "") && (strValVirtualDir != ""))
                    {
                        strSectionLocation = strSectionLocation + "/" + strValAppName + "/" + strValVirtualDir;
                    }
                    else if (strValAppName != "")
                    {
                        strSectionLocation = strSectionLocation + "/" + strValAppName;
                    }
                    else if (strValVirtualDir != "")
                    {
                        strSectionLocation = strSectionLocation + "/" + strValVirtualDir;
                    }
                    ipSection = ipConfig.GetSection(strLocationPath, strSectionLocation);
                }
                if (ipSection == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to get config section '" + strLocationPath + "' from applicationHost.config (location path: '" + strSectionLocation + "').";
                    return 6;//Failed to get config info
                }

                //Get main handlers section
                ipCollection = ipSection.GetCollection();
                if (ipCollection == null)
                {
                    strErrorMsg = strErrorMsg + "Failed to get handler collection from applicationHost.config (location path: '" + strSectionLocation + "').";
                    return 6;//Failed to get config info
                }

                //Look for existing handler
                ipElement = null;
                ipChildCollection = ipCollection;
                // Case-insensitive match on "name"; the first match is kept and removed after the
                // loop.
                foreach (ConfigurationElement ipTmpElement in ipChildCollection)
                {
                    ConfigurationAttribute ipTmpAttribute = ipTmpElement.GetAttribute("name");
                    if (ipTmpAttribute == null)
                    {
                        continue;
                    }

                    //Match the name
                    if (String.Compare(ipTmpAttribute.Value.ToString(), strValHandlerName, true) == 0)
                    {
                        ipElement = ipTmpElement;
                        break;
                    }

                }


                // Worked outcomes when the handler is absent here: deleted from web.config (or
                // never there) gives 0, while a web.config delete that threw gives 7.
                if (ipElement == null)
                {
                    //The given handler does not exists
                    strErrorMsg = strErrorMsg + "The specified handler was not found in applicationHost.config (location path: '" + strSectionLocation + "'). No need to delete.";
                    // True means web.config either held no entry, could not be read, or the delete
                    // there succeeded.
                    if (bRemovedFromAppHostConfig)
                    {
                        //Either it didn't exist or we succeeded in deleting it
                        return 0;
                    }
                    else
                    {
                        return 7;//We failed to remove it from web.config and it was not found in applicationHost.config
                    }
                }

                //Remove the handler
                try
                {
                    // If this delete succeeds the method returns 0 even when the web.config delete
                    // failed earlier; the log then holds both outcomes.
                    ipCollection.Remove(ipElement);
                    ipMgr.CommitChanges();
                    strErrorMsg = strErrorMsg + "Successfully deleted the specified handler from applicationHost.config.";
                }
                catch (Exception ex)
                {
                    strErrorMsg = strErrorMsg + "The specified handler was found in applicationHost.config (location path: '" + strSectionLocation + "'). Failed to delete it: " + ex.ToString();
                    // Failure to delete from applicationHost.config is code 8, regardless of how
                    // the web.config phase went.
                    return 8;//Failed to remove handler
                }
            }
            catch (Exception ex)
            {
                strErrorMsg = strErrorMsg + "Exception occurred: " + ex.ToString();
                return 2;
            }

            // Reached only after the handler was removed from applicationHost.config.
            return 0;
        }


        /// <summary>
        /// Reads the "enabled" and "userName" attributes of anonymousAuthentication at server,
        /// site, application or virtual-directory scope and returns them as strings through the ref
        /// parameters. Codes: 0 read attempted, 1 ServerManager failed, 2 bad ID, enumeration
        /// failure or unexpected exception, 3 site not found or no applicationHost config, 4
        /// server-level section missing, 100 section for the location path missing.
        /// </summary>
        public int IIS7GetAnonymousAuthSettings(  string strWebSiteID, string strApplication, string strVirtualDir,
                                        ref string strAnonymousAuthEnabled, ref string strAnonymousAuthUser, ref string strErrorMsg)
        {
            bool bWebsiteFound;
            long lWebSiteID;
            string strWebSiteName, strLocationPath;
            string strSectionLocation;
            string strValWebSiteID;
            string strValApplication, strValVirtualDir;

            // bWebsiteFound starts false here because the site scan below sets it only on a match.
            bWebsiteFound = false;
            strSectionLocation = "";
            strWebSiteName = "";
            strValWebSiteID = Helper_FixInstallShieldString(strWebSiteID);
            strValApplication = Helper_FixInstallShieldString(strApplication);
            strValVirtualDir = Helper_FixInstallShieldString(strVirtualDir);


            //Construct ipMgr object
            strErrorMsg = "";
            ServerManager ipMgr;
            try
            {
                ipMgr = new ServerManager();
            }
            catch (Exception ex)
            {
                strErrorMsg = "Failed to create ServerManager object: " + ex.ToString();
                return 1;
            }

            //If no website ID is supplied, server level config will be read
            if (String.IsNullOrEmpty(strValWebSiteID))
            {
                // No ID means the server-level section is read; strSectionLocation stays "" and
                // appears that way in the log.
                lWebSiteID = -1;
            }
            else  //Otherwise, site, app, vd or a combination will be read
            {
                //Get website ID from installshield variable
                try
                {
                    // Non-numeric or out-of-range text gives code 2 in this method, not code 3 as
                    // in the handler methods.
                    lWebSiteID = Convert.ToInt64(strValWebSiteID);
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Could not convert web site ID to a number: " + ex.ToString();
                    return 2;
                }

                //Enumerate all web site, see if the given website ID is there
                try
                {
                    foreach (Site tmpSite in ipMgr.Sites)
                    {
                        if (tmpSite.Id == lWebSiteID)
                        {
                            bWebsiteFound = true;
                            strWebSiteName = tmpSite.Name;
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                    strErrorMsg = "Exception occurred: " + ex.ToString();
                    return 2; //Exception occurred
                }

                // An ID that matches no site is code 3, which is also used below for a null
                // applicationHost configuration.
                if (!bWebsiteFound)
                {
                    strErrorMsg = "Web site '" + strValWebSiteID + "' was not found.";
                    return 3;
                }
            }

            //Retrieving existing settings for website, virtual dir or server
            try
            {
                //Get root config
                Configuration ipConfig = ipMgr.GetApplicationHostConfiguration();
                // Settings are always read from applicationHost.config; a site's web.config is not
                // consulted here.
                if (ipConfig == null)
                {
                    strErrorMsg = "Failed to get ApplicationHost config info.";
                    return 3;
                }

                //Get section for authentication>anonymousAuthentication
                strLocationPath = "system.webServer/security/authentication/anonymousAuthentication";
                // Stays null until one of the two branches below assigns it; both branches return
                // when the result is null.
                ConfigurationSection ipSection = null;

                //Global Version
                if (String.IsNullOrEmpty(strWebSiteName))
                {
                    // Server scope: a missing section is code 4.
                    ipSection = ipConfig.GetSection(strLocationPath);
                    if (ipSection == null)
                    {
                        strErrorMsg = "Failed to get anonymous auth config info. Section '" + strLocationPath + "' was not found.";
                        return 4;
                    }
                }

                //Website Version
                else
                {
                    //Website only
                    if (String.IsNullOrEmpty(strValApplication) && String.IsNullOrEmpty(strValVirtualDir))
                    {
                        // The location path is built from the site name plus whichever of
                        // application and virtual directory is set. For example, "Default Web
                        // Site" + "Shop" + "img" gives "Default Web Site/Shop/img". Unlike the
                        // handler methods, "/" is not normalised here, so values are joined as
                        // given.
                        strSectionLocation = strWebSiteName;
                    }
                    //Virtual Directory Only
                    else if (String.IsNullOrEmpty(strValApplication))
                    {
                        strSectionLocation = strWebSiteName + "/" + strValVirtualDir;
                    }
                    //Application Only
                    else if (String.IsNullOrEmpty(strValVirtualDir))
                    {
                        strSectionLocation = strWebSiteName + "/" + strValApplication;
                    }
                    //Virtual Directory in an Application
                    else
                    {
                        strSectionLocation = strWebSiteName + "/" + strValApplication + "/" + strValVirtualDir;
                    }

                    //Get the section for the location path
                    ipSection = ipConfig.GetSection(strLocationPath, strSectionLocation);
                    // Scoped lookup failing is reported with the separate code 100 and names both
                    // the location path and the section.
                    if (ipSection == null)
                    {
                        strErrorMsg = "Failed to get anonymous auth config section for '" + strSectionLocation + "'. Section '" + strLocationPath + "' was not found.";
                        return 100;
                    }
                }


                //Anonymous authentication (standard config)
                strErrorMsg = strErrorMsg + "Settings for location path '" + strSectionLocation + "': ";
                // Each attribute is read in its own try. A failure on "enabled" does not stop
                // "userName" from being read; a failed value comes back as "" with a note in the
                // log.
                try
                {
                    // The value is returned as text via ToString; a Boolean true becomes "True"
                    // and false becomes "False".
                    strAnonymousAuthEnabled = ipSection.GetAttributeValue("enabled").ToString();
                    strErrorMsg = strErrorMsg + "'enabled'='" + strAnonymousAuthEnabled + "'. ";
                }
                catch
                {
                    strErrorMsg = strErrorMsg + "Attribute 'enabled' was not found. ";
                    strAnonymousAuthEnabled = "";
                }
                try
                {
                    // userName is returned as its ToString text; a failure leaves "" and a log
                    // note.
                    strAnonymousAuthUser = ipSection.GetAttributeValue("userName").ToString();
                    strErrorMsg = strErrorMsg + "'userName'='" + strAnonymousAuthUser + "'. ";
                }
                catch
                {
                    strErrorMsg = strErrorMsg + "Attribute 'userName' was not found. ";
                    strAnonymousAuthUser = "";
                }

            }
            catch (Exception ex)
            {
                // An outer exception replaces the accumulated log rather than appending to it, and
                // returns code 2.
                strErrorMsg = "Failed to get config. Exception occurred: " + ex.ToString();
                return 2;
            }

            // 0 means the section was found. Individual attributes may still have come back as "",
            // which only the log reveals.
            return 0;
        }

        /// <summary>
        /// Lists every application pool name, each followed by "|". For example, pools
        /// "DefaultAppPool" and "Classic" give "DefaultAppPool|Classic|"; no pools gives "".
        /// Returns 0, or 1 on an exception.
        /// </summary>
        public int IIS7EnumerateAppPools(ref string strApplicationPools, ref string strErrorMsg)
        {
            int intReturn;
            StringBuilder sbPools;

            intReturn = 0;
            // The builder lives outside the try, so names collected before an exception are still
            // returned.
            sbPools = new StringBuilder();

            try
            {
                //Construct ipMgr object
                ServerManager ipMgr = new ServerManager();

                //Enumerate all App Pools
                foreach (ApplicationPool appPool in ipMgr.ApplicationPools)
                {
                    // Every name gets a trailing "|", including the last one, so callers that
                    // split on "|" get an empty final element.
                    sbPools.AppendFormat("{0}|", appPool.Name);
                }
            }
            catch (Exception ex)
            {
                // strErrorMsg is assigned only on failure. On success the caller's previous value
                // is left untouched.
                strErrorMsg = "Exception occurred: " + ex.ToString();
                intReturn = 1;
            }

            // Always assigned, on success or failure, from whatever names were collected.
            strApplicationPools = sbPools.ToString();
            return intReturn;
        }
    }
}
