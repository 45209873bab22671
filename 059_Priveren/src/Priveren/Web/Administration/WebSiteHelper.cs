/*
 * Configures IIS through Microsoft.Web.Administration for an installer: it creates and removes
 * sites, applications, application pools, virtual directories, ISAPI filters, handlers and
 * ISAPI/CGI restriction entries, and writes per-location applicationHost settings such as caching,
 * SSL flags and default documents. Most public methods clean their string arguments with
 * CleanInstallShieldParam, open their own ServerManager, edit it and commit once, so each call is
 * a separate transaction that sees only what earlier calls committed. A missing site, application
 * or pool is mostly reported as false, -1 or null, often with a message on standard error, rather
 * than as an exception. UpdateWebConfig is a longer pipeline: it writes modules, handlers and
 * limits through IISConfig2 and commits, then reloads the resulting web.config as XML and rewrites
 * the compression, WebApiSettings and assembly-binding sections in a fixed order.
 */
#pragma warning disable RECS0042 // Parameter type can be changed to its base type
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Web.Administration;
using IIS7MkWebsite;
using System.Xml;
using System.Xml.XPath;

namespace Priveren.Web.Administration
{
    /// <summary>
    /// Holds no state apart from the constant below; every method builds a fresh ServerManager, so
    /// separate calls never share uncommitted changes and the order of calls only matters through
    /// what each one commits.
    /// </summary>
    public class WebSiteHelper
    {
        /// <summary>
        /// Used in two places that must agree: as maxAllowedContentLength in
        /// requestFiltering/requestLimits and as the value written to the WebApiSettings
        /// maxUploadChunkSize key. 104857600 is 100 × 1024 × 1024 bytes, and keeping both uses on
        /// this one constant keeps the request-filtering limit equal to the configured chunk size.
        /// </summary>
        private const Int64 WebApiMaxUploadChunkSize = 104857600; // 100 Megabytes

    /// <summary>
    /// Creates the named pool if it is missing, otherwise reuses it, and sets it to the v4.0
    /// managed runtime with 32-bit mode off. The pipeline mode is assigned twice; the later
    /// Integrated value is the one committed. It only ever returns true; problems surface as
    /// exceptions from ServerManager.
    /// </summary>
    public bool AddApplicationPool(string name)
    {
        ServerManager manager = new ServerManager();
        // Cleaning before the indexer lookup matters: a name still carrying a trailing NUL or
        // spaces would not match the existing pool, and Add would then create a differently named
        // one.
        name = CleanInstallShieldParam(name);
        ApplicationPool pool = manager.ApplicationPools[name];
        if (pool == null) {
            pool = manager.ApplicationPools.Add(name);
        }
        pool.ManagedPipelineMode = ManagedPipelineMode.Classic;
        pool.Enable32BitAppOnWin64 = false;
        pool.ManagedRuntimeVersion = "v4.0";
        pool.ManagedPipelineMode = ManagedPipelineMode.Integrated;
        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Switches the pool identity to a specific account with the given credentials, creating the
    /// pool first if it does not exist; such a newly created pool gets none of the runtime settings
    /// that AddApplicationPool applies. username and password are used as given and are not passed
    /// through CleanInstallShieldParam.
    /// </summary>
    public bool SetApplicationPoolUserPW(string name, string username, string password) {
        ServerManager manager = new ServerManager();
        name = CleanInstallShieldParam(name);
        ApplicationPool pool = manager.ApplicationPools[name];
        if (pool == null) {
                pool = manager.ApplicationPools.Add(name);
        }
        pool.ProcessModel.IdentityType = ProcessModelIdentityType.SpecificUser;
        pool.ProcessModel.UserName = username;
        pool.ProcessModel.Password = password;
        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Normalises installer-supplied strings: null becomes the empty string, otherwise surrounding
    /// whitespace is trimmed and then every NUL character is removed. Because Trim runs first and
    /// NUL is not whitespace, "abc \0" is unchanged by Trim and then loses only the NUL, returning
    /// "abc ". Callers such as ApplyApplicationSettings (appName.Length) rely on the result never
    /// being null.
    /// </summary>
    private string CleanInstallShieldParam(string paramName) {
        if (paramName != null) {
            paramName = paramName.Trim();
	    paramName = paramName.Replace(Char.ConvertFromUtf32(0), String.Empty);
        }
        else {
            paramName = String.Empty;
        }
        return paramName;
    }

    /// <summary>
    /// Adds an application under an existing site, replacing any application already at appName,
    /// and makes sure the site has at least one http and one https binding. Returns false with a
    /// stderr message when the site is missing; otherwise true after a single commit.
    /// </summary>
    public bool AddWebApplication(string siteName, string appName, string sitePath)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        sitePath = CleanInstallShieldParam(sitePath);
        ServerManager manager = new ServerManager();
        Site site = manager.Sites[siteName];

        if (site == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", siteName));
            return false;
        }

        // Only the protocol is checked, not port or host: a site whose only https binding is on
        // port 8443 counts as having https and receives no *:443: binding.
        bool httpFound = false;
        bool httpsFound = false;
        foreach (Binding binding in site.Bindings) {
            if (binding.Protocol == "https") {
                httpsFound = true;
            }
            else if (binding.Protocol == "http") {
                httpFound = true;
            }
        }
        if (!httpFound) {
            // Binding strings use the IIS form IP:port:host; "*:80:" means all unassigned
            // addresses, port 80 and no host header.
            site.Bindings.Add("*:80:", "http");
        }
        if (!httpsFound) {
            site.Bindings.Add("*:443:", "https");
        }

        // Removing and re-adding means a rerun replaces the application element, dropping its pool
        // assignment and virtual directories before a new one is created at sitePath.
        if (site.Applications[appName] != null)
        {
            site.Applications.Remove(site.Applications[appName]);
        }

        // CreateDirectory does nothing when the folder exists and creates any missing parent
        // folders, so the physical path exists before IIS points the application at it.
        Directory.CreateDirectory(sitePath);
        Application application = site.Applications.Add(appName, sitePath);
        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Creates a site at sitePath with an http binding on port 80 and an https binding on port 443
    /// for all addresses, after deleting any existing site of the same name. Returns true whenever
    /// no exception is thrown.
    /// </summary>
    public bool AddWebsite(string siteName, string sitePath)
    {
        siteName = CleanInstallShieldParam(siteName);
        sitePath = CleanInstallShieldParam(sitePath);
        ServerManager manager = new ServerManager();
        siteName = CleanInstallShieldParam(siteName);

        // The old copy is removed before DisableWebSitesInTheWay runs and the new site is added
        // after it, so the scan sees neither; only other sites on ports 80 or 443 get stopped.
        if (manager.Sites[siteName] != null)
        {
            manager.Sites.Remove(manager.Sites[siteName]);
        }

        // since this may be an upgrade, disable any sites/bindings in the way
        DisableWebSitesInTheWay(manager);

        Directory.CreateDirectory(sitePath);
        Site site = manager.Sites.Add(siteName, "http", "*:80:", sitePath);
        site.Bindings.Add("*:443:", "https");

        // The removal, the ServerAutoStart changes made by DisableWebSitesInTheWay and the new
        // site with both bindings are saved together by this one commit.
        manager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Points an existing application at appPool and writes location settings for it: ASP parent
    /// paths off, ASP session state on with a 20-minute timeout, human.aspx as the only default
    /// document, handler access Read and Script, and static content sent with max-age 0. The
    /// location is siteName + appName with no separator, so appName must carry its leading slash:
    /// "Site1" + "/app" gives "Site1/app", and an empty appName targets the site root "Site1".
    /// </summary>
    public bool ApplyApplicationSettings(string siteName, string appName, string appPool)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        appPool = CleanInstallShieldParam(appPool);

        ServerManager manager = new ServerManager();
        String siteAppName = siteName + appName;

        Site site = manager.Sites[siteName];
        if (site == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", siteName));
            return false;
        }

        // An empty appName selects the root application "/". The indexer yields null when no
        // application has that path and the assignment then throws, so the application must
        // already exist, for example from AddWebApplication.
        site.Applications[(appName.Length > 0 ? appName : "/")].ApplicationPoolName = appPool;
        // ServerAutoStart makes IIS start this site whenever the IIS service itself starts.
        site.ServerAutoStart = true;

        Configuration appHostConfig = manager.GetApplicationHostConfiguration();

        // Passing a location path makes GetSection read and write the <location path="..."> block
        // in applicationHost.config for that site or application rather than the server-wide
        // defaults.
        ConfigurationSection aspSection = appHostConfig.GetSection("system.webServer/asp", siteAppName);
        aspSection.SetAttributeValue("enableParentPaths", false);

        ConfigurationElement sessionElement = aspSection.GetChildElement("session");
        sessionElement.SetAttributeValue("allowSessionState", true);
        sessionElement.SetAttributeValue("timeout", TimeSpan.FromMinutes(20));

        // the website gets the webapp root, so we point it at human.aspx
        ConfigurationSection defaultDocSection = appHostConfig.GetSection("system.webServer/defaultDocument", siteAppName);
        ConfigurationElementCollection defaultDocCollection = defaultDocSection.GetCollection("files");
        // Clear followed by a single Add leaves human.aspx as the only default document at this
        // location; inherited default documents no longer apply there.
        defaultDocCollection.Clear();
        ConfigurationElement addFile = defaultDocCollection.CreateElement();
        addFile["value"] = @"human.aspx";
        defaultDocCollection.Add(addFile);

        // THIS IS A WORK AROUND TO GET RECONFIGURE WORKING UNTIL THE RIGHT COM INTERFACE CAN BE DETERMINED
        ConfigurationSection handlersSection = appHostConfig.GetSection("system.webServer/handlers", siteAppName);
        // accessPolicy is a comma-separated flag list; "Read, Script" lets handlers that need read
        // or script access run there, but not ones that require Execute.
        handlersSection["accessPolicy"] = "Read, Script";

        ConfigurationSection staticContentSection = appHostConfig.GetSection("system.webServer/staticContent", siteAppName);
        ConfigurationElement clientCacheElement = staticContentSection.GetChildElement("clientCache");
        clientCacheElement.SetAttributeValue("cacheControlMode", "UseMaxAge");
        // UseMaxAge with zero minutes sends max-age=0, so clients revalidate static files on every
        // use.
        clientCacheElement.SetAttributeValue("cacheControlMaxAge", TimeSpan.FromMinutes(0));

        manager.CommitChanges();
        return true;
    }

    // Find any leftover sites with the port # of our base site and stop them
    // This will cause issues with conflicting ports
    public void DisableWebSitesInTheWay(ServerManager manager)
    {
        foreach (Site site in manager.Sites)
        {
            bool conflicting = false;
            foreach (Binding binding in site.Bindings)
            {
                if ((binding.Protocol == "http") && binding.BindingInformation.Contains(":80:"))
                {
                    conflicting = true;
                }
                if ((binding.Protocol == "https") && binding.BindingInformation.Contains(":443:"))
                {
                    conflicting = true;
                }
            }

            if (conflicting)
            {
                site.ServerAutoStart = false;
                // Clearing ServerAutoStart keeps the stopped site from starting again when the IIS
                // service restarts; Stop alone would only last until then.
                site.Stop();
            }
        }
    }

    /// <summary>
    /// Creates a folder and writes location settings for a subdirectory of an application: ASP
    /// parent paths off, handler access Read, Script and Execute, a client cache rule driven by
    /// expires, and optionally no SSL and no client-certificate mapping. The location is siteName +
    /// appName + "/" + directory, e.g. "Site1" + "/app" + "/" + "images" gives "Site1/app/images";
    /// the folder created on disk is Path.Combine(directory, sitePathName).
    /// </summary>
    public bool AddWebsiteDirectory(string siteName, string appName, string sitePathName, string directory, int expires, bool ignoreCerts)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        sitePathName = CleanInstallShieldParam(sitePathName);
        directory = CleanInstallShieldParam(directory);

        String locationPath = Path.Combine(directory, sitePathName);
        Directory.CreateDirectory(locationPath);
        String locationDirName = siteName + appName + "/" + directory;

        ServerManager manager = new ServerManager();
        Configuration appHostConfig = manager.GetApplicationHostConfiguration();

        ConfigurationSection aspSection = appHostConfig.GetSection("system.webServer/asp", locationDirName);
        aspSection.SetAttributeValue("enableParentPaths", false);

        // THIS IS A WORK AROUND TO GET RECONFIGURE WORKING UNTIL THE RIGHT COM INTERFACE CAN BE DETERMINED
        ConfigurationSection handlersSection = appHostConfig.GetSection("system.webServer/handlers", locationDirName);
        handlersSection["accessPolicy"] = "Read, Script, Execute";

        ConfigurationSection staticContentSection = appHostConfig.GetSection("system.webServer/staticContent", locationDirName);
        ConfigurationElement clientCacheElement = staticContentSection.GetChildElement("clientCache");
        // expires is in minutes: 60 gives UseMaxAge with 01:00:00, 0 gives max-age 0 so clients
        // always revalidate, and -1 or any other negative value switches cache headers off with
        // NoControl.
        if (expires > -1)
        {
            clientCacheElement.SetAttributeValue("cacheControlMode", "UseMaxAge");
            clientCacheElement.SetAttributeValue("cacheControlMaxAge", TimeSpan.FromMinutes(expires));
        }
        else
        {
            clientCacheElement.SetAttributeValue("cacheControlMode", "NoControl");
        }

        // With ignoreCerts the location neither requires SSL nor maps client certificates, and
        // because these are location-level values they override whatever a parent location sets.
        if (ignoreCerts)
        {
            ConfigurationSection accessSection = appHostConfig.GetSection("system.webServer/security/access", locationDirName);
            accessSection["sslFlags"] = "None";
            ConfigurationSection authSection = appHostConfig.GetSection("system.webServer/security/authentication/clientCertificateMappingAuthentication", locationDirName);
            authSection["enabled"] = "false";
            ConfigurationSection authIISSection = appHostConfig.GetSection("system.webServer/security/authentication/iisClientCertificateMappingAuthentication", locationDirName);
            authIISSection["enabled"] = "false";
        }

        manager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Locks down one file: requests for siteName + appName + "/" + fileName must use SSL and
    /// present a client certificate (SslNegotiateCert plus SslRequireCert), while both
    /// certificate-mapping authentication modules are off at that location, so the certificate is
    /// demanded but not mapped to a Windows account.
    /// </summary>
    public bool AddWebsiteFile(string siteName, string appName, string fileName)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        fileName = CleanInstallShieldParam(fileName);
        String locationFileName = siteName + appName + "/" + fileName;

        ServerManager manager = new ServerManager();
        Configuration appHostConfig = manager.GetApplicationHostConfiguration();

        // THIS IS A WORK AROUND TO GET RECONFIGURE WORKING UNTIL THE RIGHT COM INTERFACE CAN BE DETERMINED
        ConfigurationSection accessSection = appHostConfig.GetSection("system.webServer/security/access", locationFileName);
        accessSection["sslFlags"] = "Ssl, SslNegotiateCert, SslRequireCert";

        ConfigurationSection authSection = appHostConfig.GetSection("system.webServer/security/authentication/clientCertificateMappingAuthentication", locationFileName);
        authSection["enabled"] = "false";

        ConfigurationSection authIISSection = appHostConfig.GetSection("system.webServer/security/authentication/iisClientCertificateMappingAuthentication", locationFileName);
        authIISSection["enabled"] = "false";

        manager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Ensures an application at isapiName exists on the site, reusing it when present (in which
    /// case isapiPathName is ignored), assigns appPool, and at its location turns off SSL,
    /// client-certificate mapping and static caching. Returns false with a stderr message when the
    /// site is missing.
    /// </summary>
    public bool AddISAPIApplication(string siteName, string appName, string isapiName, string isapiPathName, string appPool)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        isapiName = CleanInstallShieldParam(isapiName);
        isapiPathName = CleanInstallShieldParam(isapiPathName);
        appPool = CleanInstallShieldParam(appPool);
        // Location path for the ISAPI application, e.g. "Default Web Site" + "/ValvoVexISAPI".
        // appName is cleaned but not used in the path.
        String siteIsapi = siteName + isapiName;

        ServerManager manager = new ServerManager();
        Site site = manager.Sites[siteName];

        if (site == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", siteName));
            return false;
        }

        Application application = site.Applications[isapiName];
        if (application == null)
            application = site.Applications.Add(isapiName, isapiPathName);
        application.ApplicationPoolName = appPool;

        Configuration appHostConfig = manager.GetApplicationHostConfiguration();
        // Turn off SSL on this item since we use SSL for virtual directory on the same site
        ConfigurationSection sSLSection = appHostConfig.GetSection("system.webServer/security/access", siteIsapi);
        sSLSection["sslFlags"] = "None";

        // Turn off Client Certificate Mapping
        ConfigurationSection authSection = appHostConfig.GetSection("system.webServer/security/authentication/clientCertificateMappingAuthentication", siteIsapi);
        authSection["enabled"] = "false";

        ConfigurationSection authIISSection = appHostConfig.GetSection("system.webServer/security/authentication/iisClientCertificateMappingAuthentication", siteIsapi);
        authIISSection["enabled"] = "false";


        ConfigurationSection staticContentSection = appHostConfig.GetSection("system.webServer/staticContent", siteIsapi);
        ConfigurationElement clientCacheElement = staticContentSection.GetChildElement("clientCache");
        clientCacheElement.SetAttributeValue("cacheControlMode", "UseMaxAge");
        clientCacheElement.SetAttributeValue("cacheControlMaxAge", TimeSpan.FromMinutes(0));

        manager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Allows the ISAPI DLL at handlerPath\handlerFile server-wide, then makes it the only handler
    /// at the siteName + isapiName location for GET and POST requests to handlerFile. For
    /// handlerPath "C:\isapi" and handlerFile "x.dll" the restriction entry and scriptProcessor are
    /// "C:\isapi\x.dll" and the handler path is "x.dll". appName is cleaned but not otherwise used.
    /// </summary>
    public bool AddISAPIHandler(string siteName, string appName, string isapiName, string handlerName, string handlerPath, string handlerFile)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        isapiName = CleanInstallShieldParam(isapiName);
        handlerName = CleanInstallShieldParam(handlerName);
        handlerPath = CleanInstallShieldParam(handlerPath);
        handlerFile = CleanInstallShieldParam(handlerFile);

        ServerManager manager = new ServerManager();
        String siteIsapi = siteName + isapiName;
        String iisExtensionPath = Path.Combine(handlerPath, handlerFile);

        Configuration appHostConfig = manager.GetApplicationHostConfiguration();
        ConfigurationElementCollection iscaCollection;
        ConfigurationSection isapiCgiRestrictionSection = appHostConfig.GetSection("system.webServer/security/isapiCgiRestriction");
        iscaCollection = isapiCgiRestrictionSection.GetCollection();

        bool bFound = false;
        // Every restriction entry whose Path equals the DLL path exactly (case-sensitive) is set
        // to Allowed; a new entry is added only when none matches, so repeated runs do not pile up
        // duplicates.
        foreach (ConfigurationElement item in iscaCollection)
        {
            String strPath = (item.GetAttribute("Path").Value).ToString();
            if (strPath == iisExtensionPath)
            {
                item.SetAttributeValue("Allowed", true);
                bFound = true;
            }
        }

        if (!bFound)
        {
            ConfigurationElement isapiItem;
            isapiItem = iscaCollection.CreateElement();
            isapiItem.SetAttributeValue("Path", iisExtensionPath);
            isapiItem.SetAttributeValue("Allowed", true);
            iscaCollection.Add(isapiItem);
        }

        ConfigurationSection handlersSection = appHostConfig.GetSection("system.webServer/handlers", siteIsapi);
        // Execute alone is enough because the handler added below declares
        // requireAccess="Execute"; a policy without that flag would keep IIS from running it.
        handlersSection["accessPolicy"] = "Execute";

        ConfigurationElementCollection handlersCollection = handlersSection.GetCollection();
        // Clearing the collection at this location discards every handler mapping the location
        // would otherwise inherit, so the ISAPI handler added next is the only one serving
        // requests there.
        handlersCollection.Clear();

        ConfigurationElement addHandlerElement;
        addHandlerElement = handlersCollection.CreateElement();
        addHandlerElement["name"] = handlerName;
        addHandlerElement["path"] = handlerFile;
        addHandlerElement["scriptProcessor"] = iisExtensionPath;
        addHandlerElement["requireAccess"] = "Execute";
        addHandlerElement["verb"] = "GET,POST";
        addHandlerElement["modules"] = "IsapiModule";
        handlersCollection.Add(addHandlerElement);

        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Looks up the site by numeric Id only to decide whether to continue; the change itself is
    /// server-wide. Each ISAPI/CGI restriction entry whose path contains dllFile, compared in lower
    /// case, is repointed to dllDirectory\dllFile and its description replaced. Returns "" when
    /// entries were updated and committed or when no site has that Id, and "Could not find element
    /// like &lt;dllFile&gt;" when nothing matched, in which case nothing is committed.
    /// </summary>
    public String ModISAPIHandler(int oldWebsiteNumber, String isapiName, String extName, String dllDirectory, String dllFile)
    {
        string output = "";
        isapiName = CleanInstallShieldParam(isapiName);
        extName = CleanInstallShieldParam(extName);
        dllDirectory = CleanInstallShieldParam(dllDirectory);
        dllFile = CleanInstallShieldParam(dllFile);
        String iisExtensionPath = Path.Combine(dllDirectory, dllFile);

        ServerManager manager = new ServerManager();
        Configuration appHostConfig = manager.GetApplicationHostConfiguration();
        Site curSite = null;
        foreach (Site obSite in manager.Sites)
        {
            if (obSite.Id == oldWebsiteNumber)
            {
                curSite = obSite;
                break;
            }
        }

        if (curSite != null)
        {
            ConfigurationElementCollection iscaCollection;
            ConfigurationSection isapiCgiRestrictionSection = appHostConfig.GetSection("system.webServer/security/isapiCgiRestriction");
            iscaCollection = isapiCgiRestrictionSection.GetCollection();


            Boolean bFoundIt = false;

            foreach (ConfigurationElement item in iscaCollection)
            {
                String strPath = (item.GetAttribute("path").Value).ToString().ToLower();

                // Lower-case containment means a path "C:\Old\X.DLL" matches dllFile "x.dll", and
                // so would any longer file name that contains it, such as "myx.dll".
                if (strPath.Contains(dllFile.ToLower()))
                {
                    item.SetAttributeValue("path", iisExtensionPath);
                    item.SetAttributeValue("description", "ValvoVexISAPI resilient");
                    bFoundIt = true;
                }
            }

            if (bFoundIt)
            {
                manager.CommitChanges();
            }
            else
            {
                output = "Could not find element like " + dllFile;
            }
        }

        if (output.Length > 0)
        {
            return output;
        }

        return output;
    }

    /// <summary>
    /// Appends an enabled ISAPI filter named filterName at the site location with path
    /// filterPath\filterFile, without looking for an existing entry first. appName and isapiName
    /// are cleaned but not used.
    /// </summary>
    public bool AddISAPIFilter(string siteName, string appName, string isapiName, string filterName, string filterPath, string filterFile)
    {
        siteName = CleanInstallShieldParam(siteName);
        appName = CleanInstallShieldParam(appName);
        isapiName = CleanInstallShieldParam(isapiName);
        filterName = CleanInstallShieldParam(filterName);
        filterPath = CleanInstallShieldParam(filterPath);
        filterFile = CleanInstallShieldParam(filterFile);

        ServerManager mgr;
        mgr = new ServerManager();
        ConfigurationSection filterSection = mgr.GetApplicationHostConfiguration().GetSection("system.webServer/isapiFilters", siteName);
        ConfigurationElementCollection filterCollection = filterSection.GetCollection();
        ConfigurationElement addFilter = filterCollection.CreateElement();
        addFilter["name"] = filterName;
        addFilter["path"] = Path.Combine(filterPath, filterFile);
        addFilter["enabled"] = "true";
        filterCollection.Add(addFilter);
        mgr.CommitChanges();

        return true;
    }

    /// <summary>
    /// Removes the ISAPI filter at the site location whose path equals strFilterLoc exactly. If
    /// several match, the last one enumerated is removed; if none does, it returns false with a
    /// stderr message and commits nothing.
    /// </summary>
    public bool RemoveISAPIFilter(string strSiteName, string strFilterLoc)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        strFilterLoc = CleanInstallShieldParam(strFilterLoc);
        ServerManager manager = new ServerManager();

        ConfigurationSection filterSection = manager.GetApplicationHostConfiguration().GetSection("system.webServer/isapiFilters", strSiteName);
        ConfigurationElementCollection filterCollection = filterSection.GetCollection();

        ConfigurationElement delFilter = null;
        foreach (ConfigurationElement item in filterCollection)
        {
            String strPath = (item.GetAttributeValue("path")).ToString();
            if (strPath == strFilterLoc)
            {
                delFilter = item;
            }
        }

        // The match is only remembered inside the loop and removed here, so the collection is not
        // changed while it is being enumerated.
        if (delFilter != null)
        {
            filterCollection.Remove(delFilter);
        }
        else
        {
            Console.Error.WriteLine(String.Format("Cannot Find Filter {0}", strFilterLoc));
            return false;
        }
        manager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Empties the ISAPI filter list at the site location; a cleared collection at a location also
    /// stops server-level filters from being inherited by that site. Returns true unless an
    /// exception is thrown.
    /// </summary>
    public bool ClearISAPIFilters(string strSiteName)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        ServerManager mgr = new ServerManager();
        ConfigurationSection filterSection = mgr.GetApplicationHostConfiguration().GetSection("system.webServer/isapiFilters", strSiteName);
        ConfigurationElementCollection filterCollection = filterSection.GetCollection();
        filterCollection.Clear();
        mgr.CommitChanges();
        return true;
    }

    /// <summary>
    /// Returns the site's Id, or -1 when no site has the cleaned name. Site.Id is a long, and the
    /// cast keeps only values within int range intact.
    /// </summary>
    public int GetWebsiteID(string siteName)
    {
        ServerManager manager = new ServerManager();

        siteName = CleanInstallShieldParam(siteName);

        if (manager.Sites[siteName] == null)
        {
            return -1;
        }

        return (int)manager.Sites[siteName].Id;
    }

    /// <summary>
    /// Deletes the site with this Id together with every application pool its applications used,
    /// then removes the first server-wide ISAPI/CGI restriction entry whose Path ends with the DLL
    /// name below. The restriction cleanup and commit run even when no site has that Id, and the
    /// method returns true unless an exception is thrown.
    /// </summary>
    public bool RemoveWebsiteByNumber(int num)
    {
        ServerManager manager = new ServerManager();
        Configuration appHostConfig = manager.GetApplicationHostConfiguration();

        Site siteToRemove = null;
        foreach (Site obSite in manager.Sites)
        {
            if (obSite.Id == num)
            {
                siteToRemove = obSite;
                break;
            }
        }

        if (siteToRemove != null)
        {
            // The Contains check keeps each pool name once, so a pool shared by several
            // applications of this site is removed only once; the names are gathered before the
            // site object is removed from the collection.
            List<String> appPoolsToRemove = new List<String>();

            // remember the app pool names for removal later
            foreach (Application app in siteToRemove.Applications)
            {
                if (!appPoolsToRemove.Contains(app.ApplicationPoolName))
                {
                    appPoolsToRemove.Add(app.ApplicationPoolName);
                }
            }

            // remove the site
            manager.Sites.Remove(siteToRemove);

            // remove the app pool(s)
            foreach (String appPool in appPoolsToRemove)
            {
                manager.ApplicationPools.Remove(manager.ApplicationPools[appPool]);
            }
        }

        ConfigurationElementCollection iscaCollection;
        ConfigurationSection isapiCgiRestrictionSection = appHostConfig.GetSection("system.webServer/security/isapiCgiRestriction");
        iscaCollection = isapiCgiRestrictionSection.GetCollection();

        // Only the first entry ending in "ValvoVexISAPI.dll" is removed. The break also keeps the
        // foreach from continuing over a collection that was just modified.
        foreach (ConfigurationElement item in iscaCollection)
        {
            if ((item.GetAttribute("Path").Value).ToString().EndsWith("ValvoVexISAPI.dll"))
            {
                iscaCollection.Remove(item);
                break;
            }
        }

        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Removes the application at appName and the "/ValvoVexISAPI" application from the site with
    /// this ID, plus the pools they used. appName must match Application.Path exactly, including
    /// its leading slash.
    /// </summary>
    public bool RemoveWebApplicationByNumber(int num, String appName)
    {
        ServerManager manager = new ServerManager();
        Configuration appHostConfig = manager.GetApplicationHostConfiguration();
        appName = CleanInstallShieldParam(appName);
        String appPoolName = String.Empty;

        Site siteToRemove = null;
        foreach (Site obSite in manager.Sites)
        {
            if (obSite.Id == num)
            {
                siteToRemove = obSite;
                break;
            }
        }

        // The Id is compared against each site's numeric Id, so the value from GetWebsiteID can be
        // passed straight in; a missing Id skips all site-specific removals but not the
        // restriction cleanup further down.
        if (siteToRemove != null)
        {
            // clear all for this site (ok, since we have only one isapi handler per site)
            ConfigurationSection filterSection = appHostConfig.GetSection("system.webServer/isapiFilters", siteToRemove.Name);
            ConfigurationElementCollection filterCollection = filterSection.GetCollection();
            filterCollection.Clear();

            String appPoolNameUpload = String.Empty;
            Application removeappApp = null;
            Application removeUploadApp = null;

            // Matching on Application.Path is exact and case-sensitive. The two applications are
            // only recorded here and removed after the loop, so the Applications collection is not
            // modified while it is being enumerated; if both paths are the same application, one
            // Remove handles it.
            foreach (Application app in siteToRemove.Applications)
            {
                if (app.Path == appName)
                {
                    appPoolName = app.ApplicationPoolName;
                    removeappApp = app;
                }
                if (app.Path == "/ValvoVexISAPI")
                {
                    appPoolNameUpload = app.ApplicationPoolName;
                    removeUploadApp = app;
                }
            }

            if (removeappApp != null)
            {
                siteToRemove.Applications.Remove(removeappApp);
            }
            if (removeUploadApp != null)
            {
                siteToRemove.Applications.Remove(removeUploadApp);
            }

            // remove the app pool(s)
            if (appPoolName.Length > 0)
            {
                manager.ApplicationPools.Remove(manager.ApplicationPools[appPoolName]);
            }

            if (appPoolNameUpload.Length > 0)
            {
                manager.ApplicationPools.Remove(manager.ApplicationPools[appPoolNameUpload]);
            }
        }

        // As in RemoveWebsiteByNumber, this server-wide cleanup runs whether or not the site was
        // found, and the method returns true unless an exception is thrown.
        ConfigurationElementCollection iscaCollection;
        ConfigurationSection isapiCgiRestrictionSection = appHostConfig.GetSection("system.webServer/security/isapiCgiRestriction");
        iscaCollection = isapiCgiRestrictionSection.GetCollection();

        foreach (ConfigurationElement item in iscaCollection)
        {
            if ((item.GetAttribute("Path").Value).ToString().EndsWith("ValvoVexISAPI.dll"))
            {
                iscaCollection.Remove(item);
                break;
            }
        }

        manager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Returns all site names joined by semicolons in the order ServerManager lists them, e.g.
    /// sites A and B give "A;B". With no sites the loop never runs and the result is null rather
    /// than "". The counter only decides whether a separator goes before a name.
    /// </summary>
    public string GetWebsiteList()
    {
        string strRetVal = null;

        ServerManager obManager = new ServerManager();

        int i = 1;

        foreach (Site obSite in obManager.Sites)
        {
            if (i > 1)
                strRetVal = strRetVal + ";";
            strRetVal = strRetVal + obSite.Name;
            i++;
        }

        return (strRetVal);
    }

    /// <summary>
    /// Returns BindingInformation containing IP Address, Port, and Host Header for this site
    /// </summary>
    /// <param name="siteId">Site ID</param>
    public string GetBindings(int siteId)
    {
        // Returns a BindingInformation string such as "*:80:" for an http binding; when the site
        // has several, the last one enumerated wins, and a missing site or no http binding gives
        // "".
        string val = "";

        ServerManager obManager = new ServerManager();
        foreach (Site curSite in obManager.Sites)
        {
            if (curSite.Id == siteId)
            {
                foreach (Binding bind in curSite.Bindings)
                {
                    if (bind.Protocol == "http")
                    {
                        val = bind.BindingInformation;
                    }
                }
            }
        }

        return val;
    }

    /// <summary>
    /// Returns BindingInformation containing IP Address, PortCI, and Host Header for this site
    /// </summary>
    /// <param name="siteId">Site ID</param>
    public string GetSSLBindings(int siteId)
    {
        // Same search as GetBindings but for the https protocol, with "" when the site or an https
        // binding is missing.
        string val = "";

        ServerManager obManager = new ServerManager();
        foreach (Site curSite in obManager.Sites)
        {
            if (curSite.Id == siteId)
            {
                foreach (Binding bind in curSite.Bindings)
                {
                    if (bind.Protocol == "https")
                    {
                        val = bind.BindingInformation;
                    }
                }
            }
        }

        return val;
    }

    /// <summary>
    /// Adds a virtual directory to an application, returning false without changes when the site or
    /// application is missing or a directory of that name already exists. Names are normalised to a
    /// leading slash, so "images" and "/images" are treated alike; an empty strVDirName makes
    /// AddSlashPrefix throw.
    /// </summary>
    public bool AddVirtualDirectory(String strSiteName, String strAppName, String strVDirName, String strVDirPath)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        strAppName = CleanInstallShieldParam(strAppName);
        strVDirName = CleanInstallShieldParam(strVDirName);
        strVDirPath = CleanInstallShieldParam(strVDirPath);

        ServerManager serverManager = new ServerManager();
        Site curSite = serverManager.Sites[strSiteName];
        strVDirName = AddSlashPrefix(strVDirName);
        if (curSite == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", strSiteName));
            return false;
        }

        Application curApp;
        if (string.IsNullOrEmpty(strAppName))
        {
            // we'll consider blank app name to get the root application of the site
            curApp = curSite.Applications[0];
        }
        else
        {
            strAppName = AddSlashPrefix(strAppName);
            curApp = curSite.Applications[strAppName];
        }

        if (curApp == null)
        {
            Console.Error.WriteLine(String.Format("Application {0} does not exist", strAppName));
            return false;
        }

        // don't like replacing files yet..
        VirtualDirectory curVDir = curApp.VirtualDirectories[strVDirName];
        // Returning false here leaves an existing directory and its physical path untouched; only
        // a new name reaches Add and the commit.
        if (curVDir != null)
        {
            return false;
        }

        // add will tell me it exists already when it does..
        curApp.VirtualDirectories.Add(strVDirName, strVDirPath);
        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Uses the same site and application lookups as AddVirtualDirectory and returns false with a
    /// stderr message when the site, application or virtual directory is missing; only an existing
    /// directory is removed and committed.
    /// </summary>
    public bool RemoveVirtualDirectory(string strSiteName, string strAppName, string strVDirName)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        strAppName = CleanInstallShieldParam(strAppName);
        strVDirName = CleanInstallShieldParam(strVDirName);
        ServerManager serverManager = new ServerManager();
        Site curSite = serverManager.Sites[strSiteName];
        strVDirName = AddSlashPrefix(strVDirName);

        if (curSite == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", strSiteName));
            return false;
        }

        Application curApp;
        if (string.IsNullOrEmpty(strAppName))
        {
            // we'll consider blank app name to get the root application of the site
            curApp = curSite.Applications[0];
        }
        else
        {
            strAppName = AddSlashPrefix(strAppName);
            curApp = curSite.Applications[strAppName];
        }

        if (curApp == null)
        {
            Console.Error.WriteLine(String.Format("Application {0} does not exist", strAppName));
            return false;
        }

        // dont bother removing it if it doesn't exist..
        VirtualDirectory curVDir = curApp.VirtualDirectories[strVDirName];
        if (curVDir == null)
        {
            Console.Error.WriteLine(String.Format("Virtual Directory {0} does not exist", strVDirName));
            return false;
        }

        curApp.VirtualDirectories.Remove(curVDir);
        serverManager.CommitChanges();
        return true;
    }

    /// <summary>
    /// Deletes the pool with the cleaned name; returns false with a stderr message when it does not
    /// exist.
    /// </summary>
    public bool RemoveApplicationPool(string strPoolName)
    {
        ServerManager serverManager = new ServerManager();
        strPoolName = CleanInstallShieldParam(strPoolName);
        ApplicationPool curAppPool = serverManager.ApplicationPools[strPoolName];

        if (curAppPool == null)
        {
            Console.Error.WriteLine(String.Format("Application Pool {0} does not exist", strPoolName));
            return false;
        }

        serverManager.ApplicationPools.Remove(curAppPool);
        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Returns the name of the first site, in ServerManager order, that has an application whose
    /// path equals the slash-prefixed name: "app" and "/app" both look for "/app", compared
    /// case-sensitively. Returns null when none matches; an empty name makes AddSlashPrefix throw.
    /// </summary>
    public string FindSiteByAppName(string strAppName)
    {
        strAppName = CleanInstallShieldParam(strAppName);
        ServerManager serverManager = new ServerManager();
        strAppName = AddSlashPrefix(strAppName);

        foreach (Site curSite in serverManager.Sites)
        {
            foreach (Application curApp in curSite.Applications)
            {
                if (curApp.Path == strAppName)
                {
                    return curSite.Name;
                }
            }
        }

        return null;
    }

    /// <summary>
    /// Returns the path, without its leading slash, of the first application on the site that uses
    /// the pool: "/app" gives "app" and the root "/" gives "". null means either no such site (with
    /// a stderr message) or no application on that pool.
    /// </summary>
    public string FindAppByPoolName(string strSiteName, string strAppPoolName)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        strAppPoolName = CleanInstallShieldParam(strAppPoolName);
        ServerManager serverManager = new ServerManager();
        Site curSite = serverManager.Sites[strSiteName];

        if (curSite == null)
        {
            Console.Error.WriteLine(String.Format("Website {0} does not exist", strSiteName));
            return null;
        }

        foreach (Application curApp in curSite.Applications)
        {
            if (curApp.ApplicationPoolName == strAppPoolName)
            {
                return RemoveSlashPrefix(curApp.Path);
            }
        }

        return null;
    }

    /// <summary>
    /// Appends a server-wide ISAPI/CGI restriction entry with the given path, allowed flag, group
    /// id and description. The arguments are used as given, without CleanInstallShieldParam, and no
    /// existing entry is checked; the using block disposes the ServerManager after the commit.
    /// </summary>
    public void AddISAPIandCGIExtension(String strPath, Boolean bAllowed, String strGroupID, String strDescription)
    {
        using (ServerManager mgr = new ServerManager())
        {
            ConfigurationElementCollection iscaCollection;
            ConfigurationSection isapiCgiRestrictionSection = mgr.GetApplicationHostConfiguration().GetSection("system.webServer/security/isapiCgiRestriction");
            iscaCollection = isapiCgiRestrictionSection.GetCollection();

            ConfigurationElement isapiItem;
            isapiItem = iscaCollection.CreateElement("add");
            // Concatenating with the empty string turns a null strPath into "" before it becomes
            // the attribute value.
            isapiItem["path"] = @"" + strPath;
            isapiItem["allowed"] = bAllowed;
            isapiItem["groupId"] = strGroupID;
            isapiItem["description"] = strDescription;
            iscaCollection.Add(isapiItem);

            mgr.CommitChanges();
        }
    }

    /// <summary>
    /// Removes the restriction entry whose path equals strExtLoc exactly and case-sensitively, the
    /// last one found if several match. Returns false with a stderr message and no commit when none
    /// matches; the argument is not cleaned.
    /// </summary>
    public Boolean RemoveISAPIandCGIExtension(String strExtLoc)
    {
        using (ServerManager mgr = new ServerManager())
        {
            ConfigurationElementCollection iscaCollection;
            ConfigurationSection isapiCgiRestrictionSection = mgr.GetApplicationHostConfiguration().GetSection("system.webServer/security/isapiCgiRestriction");
            iscaCollection = isapiCgiRestrictionSection.GetCollection();

            ConfigurationElement delisapiItem = null;
            foreach (ConfigurationElement item in iscaCollection)
            {
                String strPath = (item.GetAttributeValue("path")).ToString();
                if (strPath == strExtLoc)
                {
                    delisapiItem = item;
                }
            }

            if (delisapiItem != null)
            {
                iscaCollection.Remove(delisapiItem);
            }
            else
            {
                Console.Error.WriteLine(String.Format("Cannot Find Extension {0}", strExtLoc));
                return false;
            }
            mgr.CommitChanges();

            return true;
        }
    }

    /// <summary>
    /// Sets handler accessPolicy at the cleaned location to Execute only, which removes Read and
    /// Script there. Returns false when no handlers section is returned for that location.
    /// </summary>
    public Boolean ModHandlerMappingsAllowExecute(string strLocation)
    {
        strLocation = CleanInstallShieldParam(strLocation);
        ServerManager mgr;
        mgr = new ServerManager();

        ConfigurationSection handlersSection = mgr.GetApplicationHostConfiguration().GetSection("system.webServer/handlers", strLocation);

        if (handlersSection == null)
        {
            return false;
        }
        else
        {
            handlersSection["accessPolicy"] = "Execute";
        }
        mgr.CommitChanges();
        return true;
    }

    /// <summary>
    /// Starts the named site and returns true; returns false with nothing changed when no site has
    /// the cleaned name.
    /// </summary>
    public Boolean StartSite(string strSiteName)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        ServerManager serverManager = new ServerManager();
        Site curSite = serverManager.Sites[strSiteName];

        if (curSite != null)
        {
            curSite.Start();
        }
        else
        {
            return false;
        }

        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Stops the named site and returns true; returns false with nothing changed when no site has
    /// the cleaned name.
    /// </summary>
    public Boolean StopSite(string strSiteName)
    {
        strSiteName = CleanInstallShieldParam(strSiteName);
        ServerManager serverManager = new ServerManager();
        Site curSite = serverManager.Sites[strSiteName];

        if (curSite != null)
        {
            curSite.Stop();
        }
        else
        {
            return false;
        }

        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Stops and then starts the site, each through its own ServerManager; if the stop fails
    /// because the site is missing, the start is not attempted, so true means both steps succeeded.
    /// </summary>
    public Boolean RestartSite(string strSiteName)
    {
        if (!StopSite(strSiteName))
        {
            return false;
        }

        if (!StartSite(strSiteName))
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Starts the pool with the cleaned name; returns false when it does not exist.
    /// </summary>
    public Boolean StartAppPool(string strPoolName)
    {
        strPoolName = CleanInstallShieldParam(strPoolName);
        ServerManager serverManager = new ServerManager();
        ApplicationPool curAppPool = serverManager.ApplicationPools[strPoolName];

        if (curAppPool != null)
        {
            curAppPool.Start();
        }
        else
        {
            return false;
        }
        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Stops the pool with the cleaned name; returns false when it does not exist.
    /// </summary>
    public Boolean StopAppPool(string strPoolName)
    {
        strPoolName = CleanInstallShieldParam(strPoolName);
        ServerManager serverManager = new ServerManager();
        ApplicationPool curAppPool = serverManager.ApplicationPools[strPoolName];

        if (curAppPool != null)
        {
            curAppPool.Stop();
        }
        else
        {
            return false;
        }
        serverManager.CommitChanges();

        return true;
    }

    /// <summary>
    /// Same stop-then-start sequence as RestartSite, applied to an application pool, with false as
    /// soon as either step fails.
    /// </summary>
    public Boolean RestartAppPool(string strPoolName)
    {
        if (!StopAppPool(strPoolName))
        {
            return false;
        }

        if (!StartAppPool(strPoolName))
        {
            return false;
        }

        return true;
    }

    /// <summary>
    /// Prefixes "/" when missing: "app" becomes "/app" and "/app" is returned unchanged. The
    /// argument must be non-empty, since indexing [0] on "" throws IndexOutOfRangeException and on
    /// null throws NullReferenceException.
    /// </summary>
    private static string AddSlashPrefix(string strToPrefix)
    {
        if (strToPrefix[0] != '/')
        {
            strToPrefix = "/" + strToPrefix;
        }
        return strToPrefix;
    }

    /// <summary>
    /// Strips exactly one leading "/": "/app" gives "app", "//app" gives "/app" and "/" gives "".
    /// An empty argument throws at the [0] index.
    /// </summary>
    private static string RemoveSlashPrefix(string strRemovePrefix)
    {
        if (strRemovePrefix[0] == '/')
        {
            strRemovePrefix = strRemovePrefix.Substring(1);
        }
        return strRemovePrefix;
    }

    /// <summary>
    /// Tests whether a local TCP port is free: the TcpClient constructor taking a local endpoint
    /// binds a socket to that port on all addresses, and disposing it releases the port again. A
    /// SocketException, for example when the port is already bound, gives false; a port outside
    /// 0–65535 makes the IPEndPoint constructor throw ArgumentOutOfRangeException, which is not
    /// caught.
    /// </summary>
    public bool CheckPort(int nPort)
    {
        try
        {
            using (System.Net.Sockets.TcpClient scanSocket = new System.Net.Sockets.TcpClient(new System.Net.IPEndPoint(System.Net.IPAddress.Any, nPort)))
            {
                return true;
            }
        }
        catch (System.Net.Sockets.SocketException)
        {
            return false;
        }
    }

    /// <summary>
    /// Runs the full web.config update for website and virtualPath: a batch of module, handler,
    /// limit and runtime settings written through IISConfig2 and committed once, then five
    /// follow-up steps, each run only while every earlier step succeeded. On failure it returns
    /// false and errMsg carries the failing step's message, starting with the section it was
    /// working on.
    /// </summary>
    public bool UpdateWebConfig(string website, string virtualPath, ref string errMsg)
    {
        bool result = true;
        errMsg = "";
        string sectionName = "";
        try
        {
            List<IIS7MkWebsite.NameValuePair> setToList = new List<NameValuePair>();
            IIS7MkWebsite.IISConfig2 manager = new IIS7MkWebsite.IISConfig2(website, virtualPath);

            // add blowery http compression module on all pages
            setToList.Add(new NameValuePair("name", "CompressionModule"));
            setToList.Add(new NameValuePair("type", "blowery.Web.HttpCompress.HttpModule, blowery.web.HttpCompress"));
            setToList.Add(new NameValuePair("preCondition", "managedHandler"));
            // sectionName is set before each write so that, if that write throws, the catch
            // reports exactly which section failed.
            sectionName = "system.webServer/modules";
            manager.SetSection(sectionName, "add", false, setToList);

            // add handler for unknown extension *.* for mobile clients
            setToList = new List<NameValuePair>();
            // The "*." path matches request paths with no file extension, and under integrated
            // mode on runtime v4.0 they are passed to TransferRequestHandler so the managed
            // pipeline handles them.
            setToList.Add(new NameValuePair("name", "ExtensionlessUrl-Integrated-4.0"));
            setToList.Add(new NameValuePair("path", "*."));
            setToList.Add(new NameValuePair("verb", "GET,POST,DELETE,PUT,PATCH,OPTIONS"));
            setToList.Add(new NameValuePair("type", "System.Web.Handlers.TransferRequestHandler"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode,runtimeVersionv4.0"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add handler to support APILink on website - classic for Cassini
            setToList = new List<NameValuePair>();
            // Each endpoint below is registered up to three ways: in system.web/httpHandlers, as a
            // classicMode entry in system.webServer/handlers that routes through the
            // aspnet_isapi.dll ISAPI module, and as an integratedMode entry naming the managed
            // type. IIS uses only entries whose preCondition matches the pool's pipeline mode, so
            // the same URL is served in either mode.
            setToList.Add(new NameValuePair("name", "APILinkHandler_Classic"));
            setToList.Add(new NameValuePair("path", @"apilink.aspx"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add handler to support APILink on website - integrated for IIS7
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "APILinkHandler_Integrated"));
            setToList.Add(new NameValuePair("path", @"apilink.aspx"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.APILinkHandler.ValvoVexApiLinkHandler,ValvoVex.DMZ.APILinkHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // make sure Web application will not attempt to run in classic mode.
            sectionName = "system.webServer/validation";
            // Turning this validation off stops IIS from rejecting requests in integrated mode
            // because of the system.web httpModules and httpHandlers entries written further down.
            manager.SetSectionBoolean(sectionName, "validateIntegratedModeConfiguration", false);

            // add http compression handler for gzip and deflate
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "CompressionModule"));
            setToList.Add(new NameValuePair("type", "blowery.Web.HttpCompress.HttpModule, blowery.web.HttpCompress"));
            sectionName = "system.web/httpModules";
            manager.SetSection(sectionName, "add", false, setToList);

            // add handler to support APILink
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"apilink.aspx"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.APILinkHandler.ValvoVexApiLinkHandler,ValvoVex.DMZ.APILinkHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // change compressionmod to httpcompress setting (blowery)
            sectionName = "blowery.web";
            // Declares the compression section under the name "httpCompressionModule";
            // UpdateBloweryNames later renames that declaration and its element to "httpCompress",
            // so the two steps must keep this order.
            manager.ChangeConfigSectionGroup(sectionName, "httpCompressionModule", "blowery.Web.HttpCompress.SectionHandler, blowery.Web.HttpCompress");

            // SAML handlers.  These are called out of the main proxy dmzsvc app which cannont host the handlers.

            // add SAML metadata handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"*/SAML/Metadata.xml"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.Metadata.MetadataHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add SAML metadata handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Classic_Metadata"));
            setToList.Add(new NameValuePair("path", @"*/SAML/Metadata.xml"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Integrated_Metadata"));
            setToList.Add(new NameValuePair("path", @"*/SAML/Metadata.xml"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.Metadata.MetadataHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add SAML SSO HTTP-Post binding handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleSignon.HttpPostBindingHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Classic_SSO_HTTPPost"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Integrated_SSO_HTTPPost"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleSignon.HttpPostBindingHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add SAML HTTP-Artifact binding handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Artifact"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleSignon.HttpArtifactBindingHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Classic_SSO_HTTPArtifact"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Artifact"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Integrated_SSO_HTTPArtifact"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SSO/HTTP-Artifact"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleSignon.HttpArtifactBindingHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add SAML SLO HTTP-Post binding handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleLogout.HttpPostBindingHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Classic_SLO_HTTPPost"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Integrated_SLO_HTTPPost"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Post"));
            setToList.Add(new NameValuePair("verb", "POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleLogout.HttpPostBindingHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // add SAML SLO HTTP-Redirect binding handler
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Redirect"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleLogout.HttpRedirectBindingHandler"));
            sectionName = "system.web/httpHandlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Classic_SLO_HTTPRedirect"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Redirect"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("modules", "IsapiModule"));
            setToList.Add(new NameValuePair("scriptProcessor", @"%windir%\Microsoft.NET\Framework\v2.0.50727\aspnet_isapi.dll"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "classicMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "SAMLHandler_Integrated_SLO_HTTPRedirect"));
            setToList.Add(new NameValuePair("path", @"*/SAML/SLO/HTTP-Redirect"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Authentication.Federated.SAML.SingleLogout.HttpRedirectBindingHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            //add Monitor handler to support monitor page on website - integrated
            setToList = new List<NameValuePair>();
            // The monitor and download handlers get only an integratedMode entry, unlike the SAML
            // routes, so they have no classic-pipeline mapping.
            setToList.Add(new NameValuePair("name", "Monitor_Integrated"));
            setToList.Add(new NameValuePair("path", @"monitor"));
            setToList.Add(new NameValuePair("verb", "GET"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.Monitor.MonitorHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            //add Download handler to support rest download and default download - integrated
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("name", "Download_Integrated"));
            setToList.Add(new NameValuePair("path", @"download"));
            setToList.Add(new NameValuePair("verb", "GET,POST"));
            setToList.Add(new NameValuePair("type", @"ValvoVex.DMZ.WebApp.DownloadHandler"));
            setToList.Add(new NameValuePair("resourceType", "Unspecified"));
            setToList.Add(new NameValuePair("preCondition", "integratedMode"));
            sectionName = "system.webServer/handlers";
            manager.SetSection(sectionName, "add", true, setToList);

            // raise max length for query string, full URL and upload size
            // kind of hacky, but writing out xml for requestLimits tag
            // adjusting from 2000 to 6000 to allow up-to 10 providers in a MILogin workflow
            setToList = new List<NameValuePair>();
            setToList.Add(new NameValuePair("maxQueryString", 6000));
            setToList.Add(new NameValuePair("maxUrl", 6000));
            // The same constant is later written to maxUploadChunkSize by
            // UpdateWebApiSettingsConfig, so a request of one full chunk fits under this
            // request-filtering limit.
            setToList.Add(new NameValuePair("maxAllowedContentLength", WebApiMaxUploadChunkSize));
            sectionName = "system.webServer/security/requestFiltering";
            manager.CreateOrUpdateElement(sectionName, "requestLimits", setToList);

            // raise max size of asp.net form posts, blame SAML stuff for large responses in signed and encrypted content
            sectionName = "system.web/httpRuntime";
            // With "2.0", ASP.NET applies request validation only to pages rather than to every
            // request.
            manager.SetSectionAttribute(sectionName, "requestValidationMode", "2.0"); // matches ValvoVex InstallsCPL default
			
			// All IISConfig2 changes above are written here at once; the XML steps below reload
			// the file from disk, so they must run after this commit or they would edit the
			// earlier content.
			manager.Commit();

        }
        catch (Exception e)
        {
            result = false;
            errMsg = "Updating section " + sectionName + ": " + e.Message;
            // The full exception goes to standard output, while errMsg keeps only the section name
            // and exception message for the caller.
            System.Console.WriteLine("Error updating web config: {0}", e.ToString());
        }

        // Each step runs only when every earlier one returned true; the steps catch their own
        // exceptions and turn them into false plus their own errMsg text, so the first failing
        // step's message is what the caller sees.
        if (result == true)
        {
            result = AddJsonMimetype(website, virtualPath, ref errMsg);
        }

        if (result == true)
        {
            result = UpdateBloweryNames(website, virtualPath, ref errMsg);
        }

        if (result == true)
        {
            result = UpdateBloweryConfig(website, virtualPath, ref errMsg);
        }

        if (result == true)
        {
            // This step takes errMsg as an out parameter and clears it on entry.
            result = UpdateWebApiSettingsConfig(website, virtualPath, out errMsg);
        }

        if (result == true)
        {
            result = UpdateRuntimeSection(website, virtualPath, ref errMsg);
        }

        return result;
    }

    /// <summary>
    /// Adds a ".json" to "Application/Json" static MIME mapping for website + virtualPath unless
    /// the effective staticContent collection there already has a ".json" entry. The existence
    /// check through ServerManager is outside the try, so a failure there propagates as an
    /// exception, while a failure during the write gives false and errMsg.
    /// </summary>
    public bool AddJsonMimetype(string website, string virtualPath, ref string errMsg)
    {
        website = CleanInstallShieldParam(website);
        virtualPath = CleanInstallShieldParam(virtualPath);

        bool result = true;
        errMsg = "";
        string sectionName = "system.webServer/staticContent";

        string locationPath = website + virtualPath;
        ServerManager manager = new ServerManager();

        Configuration appHostConfig = manager.GetApplicationHostConfiguration();
        ConfigurationSection staticContentSection = appHostConfig.GetSection(sectionName, locationPath);
        ConfigurationElementCollection mimeMapCollection = staticContentSection.GetCollection();

        bool found = false;
        foreach (ConfigurationElement item in mimeMapCollection)
        {
            string extstr = (item.GetAttribute("fileExtension").Value).ToString();
            // The comparison is exact and case-sensitive, so an existing ".JSON" entry would not
            // count as found.
            if (extstr == ".json")
            {
                found = true;
                break;
            }
        }
        if (!found)
        {
            try
            {
                List<NameValuePair> setToList = new List<NameValuePair>();
                IIS7MkWebsite.IISConfig2 iisConfig = new IIS7MkWebsite.IISConfig2(website, virtualPath);

                setToList = new List<NameValuePair>();
                setToList.Add(new NameValuePair("fileExtension", ".json"));
                setToList.Add(new NameValuePair("mimeType", "Application/Json"));
                // The mapping is written through IISConfig2 and its own Commit; the ServerManager
                // opened above is only read and never committed.
                iisConfig.SetSection(sectionName, "mimeMap", false /* key required */, setToList);

                iisConfig.Commit();
            }
            catch (Exception e)
            {
                result = false;
                errMsg = "Updating section " + sectionName + ": " + e.Message;
            }
        }
        return result;
    }

    /// <summary>
    /// Renames the compression configuration from "httpCompressionModule" to "httpCompress"
    /// directly in web.config: the section declaration in the first configSections/sectionGroup and
    /// the configured element under blowery.web. Returns true after saving whenever the file path
    /// is known, even if neither node exists; false on an empty path or an exception, with errMsg
    /// set only for the exception.
    /// </summary>
    private bool UpdateBloweryNames(string website, string virtualPath, ref string errMsg)
    {
        try
        {
            string webConfigFilePath = GetWebConfigFilePath(website, virtualPath);
            if (String.IsNullOrEmpty(webConfigFilePath) == false)
            {
                //
                // due to a name conflict with IIS, rename new proxy specific blowery config name to httpCompress everywhere
                //
                XmlDocument doc = new XmlDocument();
                doc.Load(webConfigFilePath);
                XPathNavigator rootNavigator = doc.DocumentElement.CreateNavigator();
                // SelectSingleNode takes only the first sectionGroup; sections declared in later
                // groups are not examined.
                XPathNavigator nav = rootNavigator.SelectSingleNode("/configuration/configSections/sectionGroup");
                if (nav != null)
                {
                    foreach (XPathNavigator node in nav.SelectChildren("section", ""))
                    {
                        if (node.GetAttribute("name", "") == "httpCompressionModule")
                        {
                            ((XmlNode)node.UnderlyingObject).Attributes["name"].Value = "httpCompress";
                        }
                    }
                }

                XPathNavigator compressSectionNav = rootNavigator.SelectSingleNode("/configuration/blowery.web/httpCompressionModule");
                if (compressSectionNav != null)
                {
                    // The element is renamed by text replacement on its outer XML:
                    // <httpCompressionModule preferredAlgorithm="gzip"/> becomes <httpCompress
                    // preferredAlgorithm="gzip"/>, and any attribute value containing the old name
                    // is rewritten as well.
                    string strCompressConfig = ((XmlNode)compressSectionNav.UnderlyingObject).OuterXml;
                    strCompressConfig = strCompressConfig.Replace("httpCompressionModule", "httpCompress");
                    // After DeleteSelf the navigator sits on the deleted node's parent, so
                    // PrependChild inserts the rewritten XML as the first child of blowery.web
                    // rather than at the old element's position.
                    compressSectionNav.DeleteSelf();
                    compressSectionNav.PrependChild(strCompressConfig);
                }
                doc.Save(webConfigFilePath);
                return true;
            }
        }
        catch (Exception e)
        {
            errMsg = "Updating section blowery.Web: " + e.Message;
        }

        return false;
    }

    /// <summary>
    /// Replaces everything inside blowery.web with a fixed httpCompress element: gzip at high
    /// level, application/octet-stream excluded, and seven paths excluded from compression. The
    /// file is saved only when blowery.web exists, but any known file path yields true; false means
    /// an empty path or an exception.
    /// </summary>
    private bool UpdateBloweryConfig(string website, string virtualPath, ref string errMsg)
    {
        try
        {
            string webConfigFilePath = GetWebConfigFilePath(website, virtualPath);
            if (String.IsNullOrEmpty(webConfigFilePath) == false)
            {
                //
                // insert httpCompress and burst handling settings based on building type
                //
                XmlDocument doc = new XmlDocument();
                doc.Load(webConfigFilePath);

                XmlNode bloweryNode = doc.DocumentElement.SelectSingleNode("/configuration/blowery.web");
                if (bloweryNode != null)
                {
                    // RemoveAll drops every child element and attribute of blowery.web, including
                    // the element UpdateBloweryNames just renamed, so the settings built here are
                    // the only ones left.
                    bloweryNode.RemoveAll();
                    XmlElement httpCompressElement = doc.CreateElement("httpCompress");
                    httpCompressElement.SetAttribute("preferredAlgorithm", "gzip");
                    httpCompressElement.SetAttribute("compressionLevel", "high");

                    XmlElement excludedMimeElement = doc.CreateElement("excludedMimeTypes");

                    XmlElement octetElement = doc.CreateElement("add");
                    octetElement.SetAttribute("type", "application/octet-stream");
                    excludedMimeElement.AppendChild(octetElement);
                    httpCompressElement.AppendChild(excludedMimeElement);

                    XmlElement excludedPathElement = doc.CreateElement("excludedPaths");

                    // Each call appends one <add path="..."/> to excludedPaths, giving for example
                    // <add path="download"/> followed by the six other paths in this order.
                    AddPathExclusion(doc, excludedPathElement, "download");

                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/index");
                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/swagger-ui-css");
                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/swagger-ui-standalone-preset-js");
                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/swagger-ui-bundle-js");
                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/favicon-32x32-png");
                    AddPathExclusion(doc, excludedPathElement, "swagger/ui/favicon-16x16-png");

                    httpCompressElement.AppendChild(excludedPathElement);
                    bloweryNode.AppendChild(httpCompressElement);

                    doc.Save(webConfigFilePath);

                }
                return true;
            }
        }
        catch (Exception e)
        {
            errMsg = "Updating section blowery.Web: " + e.Message;
        }

        return false;
    }

    /// <summary>
    /// Sets the value of an existing &lt;add key="maxUploadChunkSize"&gt; under WebApiSettings to
    /// "104857600". It never creates the section or the key; when either is missing the file is
    /// left unsaved and true is still returned. false means an empty path or an exception.
    /// </summary>
    private bool UpdateWebApiSettingsConfig(string website, string virtualPath, out string errMsg)
    {
        errMsg = string.Empty;
        try
        {
            string webConfigFilePath = GetWebConfigFilePath(website, virtualPath);
            if (string.IsNullOrEmpty(webConfigFilePath) == false)
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(webConfigFilePath);
                XmlNode webApiSettingsNode = doc.DocumentElement.SelectSingleNode("/configuration/WebApiSettings");
                if (webApiSettingsNode != null)
                {
                    // Update [WebApiSettings] :: maxUploadChunkSize
                    XmlElement maxUploadChunkSizeNode = webApiSettingsNode.SelectSingleNode("add[@key='maxUploadChunkSize']") as XmlElement;
                    if (maxUploadChunkSizeNode != null)
                    {
                        maxUploadChunkSizeNode.SetAttribute("value", WebApiMaxUploadChunkSize.ToString());
                        doc.Save(webConfigFilePath);
                    }
                }

                return true;
            }
        }
        catch (Exception e)
        {
            errMsg = "Updating section WebApiSettings: " + e.Message;
        }

        return false;
    }

    /// <summary>
    /// Appends &lt;add path="..."/&gt; under parent; the element is created by xmldoc, the document
    /// parent belongs to, as AppendChild requires.
    /// </summary>
    private static void AddPathExclusion(XmlDocument xmldoc, XmlElement parent, string path)
    {
        XmlElement newpath = xmldoc.CreateElement("add");
        newpath.SetAttribute("path", path);
        parent.AppendChild(newpath);
    }

    private bool UpdateRuntimeSection(string website, string virtualPath, ref string errMsg)
    {
        // Define assembly redirects
        var assemblyRedirects = new List<Dictionary<string, string>>
        {
            new Dictionary<string, string> { {"name", "Newtonsoft.Json"}, {"publicKeyToken", "30ad4fe6b2a6aeed"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "12.0.0.0"} },
            new Dictionary<string, string> { {"name", "Microsoft.Owin"}, {"publicKeyToken", "31bf3856ad364e35"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "4.1.0.0"} },
            new Dictionary<string, string> { {"name", "SimpleInjector"}, {"publicKeyToken", "984cb50dea722e99"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "4.9.1.0"} },
            new Dictionary<string, string> { {"name", "System.Web.Http"}, {"publicKeyToken", "31bf3856ad364e35"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "5.2.7.0"} },
            new Dictionary<string, string> { {"name", "System.Net.Http.Formatting"}, {"publicKeyToken", "31bf3856ad364e35"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "5.2.7.0"} },
            new Dictionary<string, string> { {"name", "System.Web.Cors"}, {"publicKeyToken", "31bf3856ad364e35"}, {"minVersion", "0.0.0.0"}, {"redirectVersion", "5.2.7.0"} },
        };

        try
        {
            string webConfigFilePath = GetWebConfigFilePath(website, virtualPath);
            if (!string.IsNullOrEmpty(webConfigFilePath))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(webConfigFilePath);

                // Get or create the <runtime> section
                XmlElement rootElement = doc.DocumentElement;
                // The search is relative to the root configuration element and has no namespace,
                // so it finds a direct <runtime> child only.
                XmlNode runtimeNode = rootElement.SelectSingleNode("runtime");
                if (runtimeNode == null)
                {
                    // Create <runtime> element if it doesn't exist
                    runtimeNode = doc.CreateElement("runtime");
                    rootElement.AppendChild(runtimeNode);
                }

                // Setup namespace manager for XmlDocument
                XmlNamespaceManager nsmgr = new XmlNamespaceManager(doc.NameTable);
                // assemblyBinding lives in the asm.v1 namespace; an unprefixed XPath name would
                // match only elements without a namespace and miss the existing element.
                nsmgr.AddNamespace("x", "urn:schemas-microsoft-com:asm.v1");

                // Get or create the <assemblyBinding> section
                XmlNode assemblyBindingNode = runtimeNode.SelectSingleNode("x:assemblyBinding", nsmgr);
                // Only the first assemblyBinding is used; whether found or created, it is then
                // emptied by RemoveAll (children and attributes), so after each run it contains
                // only the six entries added below.
                if (assemblyBindingNode == null)
                {
                    // Create <assemblyBinding> element with proper namespace
                    assemblyBindingNode = doc.CreateElement("assemblyBinding", "urn:schemas-microsoft-com:asm.v1");
                    runtimeNode.AppendChild(assemblyBindingNode);
                }

                // Clear existing <dependentAssembly> elements if they exist
                assemblyBindingNode.RemoveAll();

                // Add assembly redirects
                foreach (var redirect in assemblyRedirects)
                {
                    // Each child is created in its parent's namespace; without it the serialiser
                    // would write xmlns="" on the child and the runtime would not treat it as a
                    // binding element.
                    XmlElement dependentAssembly = doc.CreateElement("dependentAssembly", "urn:schemas-microsoft-com:asm.v1");

                    // Create <assemblyIdentity>
                    XmlElement assemblyIdentity = doc.CreateElement("assemblyIdentity", "urn:schemas-microsoft-com:asm.v1");
                    assemblyIdentity.SetAttribute("name", redirect["name"]);
                    assemblyIdentity.SetAttribute("publicKeyToken", redirect["publicKeyToken"]);
                    assemblyIdentity.SetAttribute("culture", "neutral");
                    dependentAssembly.AppendChild(assemblyIdentity);

                    // Create <bindingRedirect>
                    XmlElement bindingRedirect = doc.CreateElement("bindingRedirect", "urn:schemas-microsoft-com:asm.v1");
                    string minVersion = redirect["minVersion"];
                    string redirectVersion = redirect["redirectVersion"];
                    bindingRedirect.SetAttribute("oldVersion", $"{minVersion}-{redirectVersion}");
                    bindingRedirect.SetAttribute("newVersion", redirectVersion);
                    dependentAssembly.AppendChild(bindingRedirect);

                    // Append <dependentAssembly> to <assemblyBinding>
                    assemblyBindingNode.AppendChild(dependentAssembly);
                }

                // Save the XML document
                doc.Save(webConfigFilePath);

                return true;
            }
        }
        catch (Exception e)
        {
            errMsg = $"Updating section runtime: {e.Message}";
        }

        return false;
    }


    /// <summary>
    /// Maps a site name and virtual path to the physical path of the web.config at that level
    /// through WebConfigurationManager.OpenWebConfiguration; an empty or null virtualPath means the
    /// site root "/". Every XML step in UpdateWebConfig edits the file this returns.
    /// </summary>
    private string GetWebConfigFilePath(string website, string virtualPath)
    {
        if (String.IsNullOrEmpty(virtualPath))
        {
            virtualPath = "/";
        }
        System.Configuration.Configuration configuration = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration(virtualPath, website);
        return configuration.FilePath;
    }

    }
}
