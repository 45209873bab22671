/*
 * Edits IIS settings for one website, or for a virtual path under it, through
 * Microsoft.Web.Administration. The constructor opens a single ServerManager and the
 * web.config-level Configuration for that location. The header, error-page and alternate-host
 * methods change that in-memory configuration. Nothing reaches disk until Commit calls
 * CommitChanges on the same ServerManager, so several edits can be batched and then saved
 * together. WebsiteExists is a separate static check that uses its own ServerManager.
 */
using System;
using System.Collections.Generic;
using Microsoft.Web.Administration;

namespace SecAuxNET
{
    class IISConfig
    {
        /// <summary>
        /// The site-level or path-level configuration chosen in the constructor. Every section edit
        /// except SetAlternateHostName goes through it.
        /// </summary>
        private Configuration config;
        private ServerManager serverManager;
        private String websiteName;
        private String virtualDirName;

        /// <summary>
        /// A path that is empty or only whitespace selects the site root. Otherwise the
        /// configuration is opened at that path below the site.
        /// </summary>
        public IISConfig(String mywebsiteName, String myVirtualPath)
        {
            websiteName = mywebsiteName;
            serverManager = new ServerManager();
            virtualDirName = myVirtualPath;
            if(myVirtualPath.Trim().Length == 0 )
                config = serverManager.GetWebConfiguration(websiteName);
            else
                config = serverManager.GetWebConfiguration(websiteName, myVirtualPath);
        }
        
        /// <summary>
        /// Returns false only when reading the root section group throws FileNotFoundException. Any
        /// other exception propagates to the caller.
        /// </summary>
        public static bool WebsiteExists ( String websiteName)
        {
            bool bRet = false;
            ServerManager serverManager = new ServerManager();
            Configuration config = serverManager.GetWebConfiguration(websiteName);
            try
            {
                String name = config.RootSectionGroup.Name.ToString();
                bRet = true;
            } 
            catch( System.IO.FileNotFoundException)
            {
            }
            return bRet;
        }

        /// <summary>
        /// Registers relativeURL for statusCode in two places: IIS httpErrors, and ASP.NET
        /// customErrors, which gets a redirect. Each collection is skipped when it already has a
        /// matching entry, so repeated calls do not add duplicates.
        /// </summary>
        public void SetCustomErrorPages(int statusCode, String relativeURL)
        {
            // Optimum HTTP custom error responses
            ConfigurationSection errSection = config.GetSection("system.webServer/httpErrors");
            ConfigurationElementCollection errsinColl = errSection.GetCollection();
            bool bExists = false;
            // Every element is scanned. The inner break only skips the rest of that element's
            // attributes.
            foreach (ConfigurationElement err in errsinColl)
            {
                foreach (ConfigurationAttribute attr in err.Attributes)
                {
                    // check if this element has our status code
                    if ( attr.Name == "statusCode" && attr.Value.ToString() == statusCode.ToString() )
                    {

                        // Only entries stored at this level count. An entry inherited from a
                        // parent config does not stop a local one from being added.
                        if (err.IsLocallyStored)
                            bExists = true;
                        break;
                    }
                }                
            }
            
            if ( !bExists)
            {
                // remove
                ConfigurationElement removeEle = errsinColl.CreateElement("remove");
                removeEle["statusCode"] = statusCode;
                removeEle["subStatusCode"] = -1;
                errsinColl.Add(removeEle);

                // add
                ConfigurationElement addEle = errsinColl.CreateElement("error");
                addEle["statusCode"] = statusCode;
                addEle["path"] = relativeURL;
                errsinColl.Add(addEle);
            }

            // Optimum ASP.NET custom error responses
            ConfigurationSection errSection2 = config.GetSection("system.web/customErrors");
            ConfigurationElementCollection errsinColl2 = errSection2.GetCollection();
            bool bExists2 = false;
            // Unlike httpErrors, any matching entry counts here, whether it is inherited or local.
            foreach (ConfigurationElement err in errsinColl2)
            {
                foreach (ConfigurationAttribute attr in err.Attributes)
                {
                    // check if this element has our status code
                    if (attr.Name == "statusCode" && attr.Value.ToString() == statusCode.ToString())
                    {
                        bExists2 = true;                            
                        break;
                    }
                }
            }
            if (!bExists2)
            {
                // add
                ConfigurationElement addEle = errsinColl2.CreateElement("error");
                addEle["statusCode"] = statusCode;
                addEle["redirect"] = relativeURL;
                errsinColl2.Add(addEle);
            }

        }

        /// <summary>
        /// Removes only the first custom header whose name matches exactly, which is
        /// case-sensitive. Returns true if a header was removed.
        /// </summary>
        public bool RemoveHTTPResponseHeader(String headerName)
        {
            // Get the customHeaders element in the system.webServer/httpProtocol
            ConfigurationSection headersSection = config.GetSection("system.webServer/httpProtocol");
            ConfigurationElementCollection customHeadersCollection = headersSection.GetCollection("customHeaders");

            // remove any existing header with the same name
            bool bFound = true;
            bool bRet = false;
            foreach (ConfigurationElement ele in customHeadersCollection)
            {
                foreach (ConfigurationAttribute attr in ele.Attributes)
                {
                    if ( attr.Name == "name" &&  (String)(attr.Value) == headerName)
                    {
                        customHeadersCollection.Remove(ele);
                        bFound = false;
                        bRet = true;
                        break;
                    }
                }
                // bFound becomes false once a header is removed. This ends the outer loop straight
                // after the Remove call.
                if (bFound == false)
                    break;
            }
            return bRet;
        }

        /// <summary>
        /// Adds the header unconditionally. To replace a value, call RemoveHTTPResponseHeader first
        /// so the names do not collide.
        /// </summary>
        public void AddHTTPResponseHeader(String headerName, String headerValue)
        {
            // Get the customHeaders element in the system.webServer/httpProtocol
            ConfigurationSection headersSection = config.GetSection("system.webServer/httpProtocol");
            ConfigurationElementCollection customHeadersCollection = headersSection.GetCollection("customHeaders");

            ConfigurationElement wbe = customHeadersCollection.CreateElement();
            wbe["name"] = headerName;
            wbe["value"] = headerValue;

            // add the new value
            customHeadersCollection.Add(wbe);
        }

        /// <summary>
        /// Writes serverRuntime in applicationHost.config under a location path rather than in
        /// web.config. For example, site "Default Web Site" with path "app" gives the location
        /// "Default Web Site/app".
        /// </summary>
        public void SetAlternateHostName(String hostname)
        {            
            Configuration rootConfig;
            String sectionLookup = websiteName;
            
            rootConfig = serverManager.GetApplicationHostConfiguration();
            if ( virtualDirName.Length > 0 )
                sectionLookup = sectionLookup + "/" + virtualDirName;
            ConfigurationSection serverRuntimeSection = rootConfig.GetSection("system.webServer/serverRuntime", sectionLookup);            
            
            serverRuntimeSection["alternateHostName"] = hostname;            
        }

        /// <summary>
        /// Saves every pending edit made through this instance's ServerManager, including the
        /// applicationHost change.
        /// </summary>
        public void Commit()
        {
            serverManager.CommitChanges();
        }
    }
}
