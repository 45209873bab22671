// Stand-in for Microsoft.Web.Administration: ServerManager and the sites, applications, virtual
// directories and application pools of applicationHost.config. The file is taken from the
// MWA_APPLICATIONHOST_CONFIG environment variable, else from IIS's own place on Windows, else
// /etc/iis/applicationHost.config. Sites' run state (Start/Stop) is kept in memory only: there is
// no web server behind this stand-in.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml;

namespace Microsoft.Web.Administration
{
    public enum ObjectState { Starting = 0, Started = 1, Stopping = 2, Stopped = 3, Unknown = 4 }

    public enum ManagedPipelineMode { Integrated = 0, Classic = 1 }

    public enum ProcessModelIdentityType { LocalSystem = 0, LocalService = 1, NetworkService = 2, SpecificUser = 3, ApplicationPoolIdentity = 4 }

    public enum AuthenticationLogonMethod { Interactive = 0, Batch = 1, Network = 2, ClearText = 3 }

    public sealed class ServerManager : IDisposable
    {
        internal static readonly ConcurrentDictionary<string, ObjectState> RunStates = new ConcurrentDictionary<string, ObjectState>(StringComparer.OrdinalIgnoreCase);

        private readonly Configuration appHost;
        private readonly Dictionary<string, Configuration> webConfigs = new Dictionary<string, Configuration>(StringComparer.OrdinalIgnoreCase);

        public ServerManager() : this(DefaultApplicationHostPath())
        {
        }

        public ServerManager(string applicationHostConfigurationPath)
        {
            string path = applicationHostConfigurationPath;
            appHost = new Configuration(() => new ConfigFile(path));
        }

        private static string DefaultApplicationHostPath()
        {
            string env = Environment.GetEnvironmentVariable("MWA_APPLICATIONHOST_CONFIG");
            if (!string.IsNullOrEmpty(env))
                return env;
            if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), "inetsrv", "config", "applicationHost.config");
            return "/etc/iis/applicationHost.config";
        }

        public Configuration GetApplicationHostConfiguration() => appHost;

        /// <summary>administration.config beside applicationHost.config.</summary>
        public Configuration GetAdministrationConfiguration() => Beside("administration.config");

        /// <summary>redirection.config beside applicationHost.config.</summary>
        public Configuration GetRedirectionConfiguration() => Beside("redirection.config");

        private Configuration Beside(string fileName)
        {
            if (!webConfigs.TryGetValue("|" + fileName, out Configuration c))
            {
                c = new Configuration(() => new ConfigFile(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(appHost.File.FilePath)), fileName)));
                webConfigs["|" + fileName] = c;
            }
            return c;
        }

        public Configuration GetWebConfiguration(string siteName) => GetWebConfiguration(siteName, "/");

        public Configuration GetWebConfiguration(string siteName, string virtualPath)
        {
            string key = siteName + "|" + virtualPath;
            if (!webConfigs.TryGetValue(key, out Configuration c))
            {
                c = new Configuration(() => new ConfigFile(Path.Combine(MapPath(siteName, virtualPath), "web.config")));
                webConfigs[key] = c;
            }
            return c;
        }

        /// <summary>Maps a site's virtual path to its folder through the site's applications and virtual directories.</summary>
        internal string MapPath(string siteName, string virtualPath)
        {
            Site site = Sites[siteName];
            if (site == null)
                throw new FileNotFoundException("Filename: the site '" + siteName + "' does not exist in " + appHost.File.FilePath);
            string vpath = "/" + (virtualPath ?? string.Empty).Replace('\\', '/').Trim('/');
            Application app = site.Applications.Items
                .Where(a => IsUnder(vpath, a.Path))
                .OrderByDescending(a => a.Path.Length).FirstOrDefault();
            if (app == null)
                throw new FileNotFoundException("No application of site '" + siteName + "' holds " + vpath);
            string rest = "/" + vpath.Substring(app.Path.TrimEnd('/').Length).Trim('/');
            VirtualDirectory vdir = app.VirtualDirectories.Items
                .Where(v => IsUnder(rest, v.Path))
                .OrderByDescending(v => v.Path.Length).FirstOrDefault();
            if (vdir == null)
                throw new FileNotFoundException("No virtual directory of site '" + siteName + "' holds " + vpath);
            string tail = rest.Substring(vdir.Path.TrimEnd('/').Length).Trim('/');
            string physical = Environment.ExpandEnvironmentVariables(vdir.PhysicalPath ?? string.Empty);
            return tail.Length == 0 ? physical : Path.Combine(physical, tail.Replace('/', Path.DirectorySeparatorChar));
        }

        private static bool IsUnder(string path, string prefix)
        {
            prefix = "/" + (prefix ?? string.Empty).Trim('/');
            if (prefix == "/")
                return true;
            return string.Equals(path, prefix, StringComparison.OrdinalIgnoreCase)
                || path.StartsWith(prefix + "/", StringComparison.OrdinalIgnoreCase);
        }

        internal ConfigurationSection AppHostSection(string path) => appHost.GetSection(path);

        public SiteCollection Sites
        {
            get
            {
                SiteCollection c = new SiteCollection();
                c.Bind(appHost, AppHostSection("system.applicationHost/sites").Xml);
                return c;
            }
        }

        public ApplicationPoolCollection ApplicationPools
        {
            get
            {
                ApplicationPoolCollection c = new ApplicationPoolCollection();
                c.Bind(appHost, AppHostSection("system.applicationHost/applicationPools").Xml);
                return c;
            }
        }

        public WorkerProcessCollection WorkerProcesses => new WorkerProcessCollection();

        public void CommitChanges()
        {
            if (appHost.IsLoaded)
                appHost.File.Save();
            foreach (Configuration c in webConfigs.Values)
                if (c.IsLoaded)
                    c.File.Save();
        }

        public void Dispose()
        {
        }
    }

    public sealed class WorkerProcess : ConfigurationElement
    {
        public int ProcessId { get; internal set; }

        public string AppPoolName { get; internal set; }

        public WorkerProcessState State { get; internal set; }
    }

    public enum WorkerProcessState { Starting = 0, Running = 1, Stopping = 2, Unknown = 3 }

    /// <summary>No worker processes run behind this stand-in, so the collection is always empty.</summary>
    public sealed class WorkerProcessCollection : IEnumerable<WorkerProcess>
    {
        private readonly List<WorkerProcess> items = new List<WorkerProcess>();

        public int Count => items.Count;

        public WorkerProcess this[int index] => items[index];

        public IEnumerator<WorkerProcess> GetEnumerator() => items.GetEnumerator();

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public sealed class Site : ConfigurationElement
    {
        public string Name
        {
            get => GetString("name");
            set => SetAttributeValue("name", value);
        }

        public long Id
        {
            get => GetLong("id", 0);
            set => SetAttributeValue("id", value);
        }

        public bool ServerAutoStart
        {
            get => GetBool("serverAutoStart", true);
            set => SetAttributeValue("serverAutoStart", value);
        }

        public BindingCollection Bindings
        {
            get
            {
                BindingCollection c = new BindingCollection();
                c.Bind(Config, File.Child(Xml, "bindings"));
                return c;
            }
        }

        public ApplicationCollection Applications
        {
            get
            {
                ApplicationCollection c = new ApplicationCollection();
                c.Bind(Config, Xml);
                return c;
            }
        }

        public SiteLogFile LogFile
        {
            get
            {
                SiteLogFile l = new SiteLogFile();
                l.Bind(Config, File.Child(Xml, "logFile"));
                return l;
            }
        }

        public ObjectState State => ServerManager.RunStates.TryGetValue("site:" + Name, out ObjectState s) ? s : (ServerAutoStart ? ObjectState.Started : ObjectState.Stopped);

        public ObjectState Start() => ServerManager.RunStates["site:" + Name] = ObjectState.Started;

        public ObjectState Stop() => ServerManager.RunStates["site:" + Name] = ObjectState.Stopped;
    }

    public sealed class SiteLogFile : ConfigurationElement
    {
        public string Directory
        {
            get => GetString("directory", @"%SystemDrive%\inetpub\logs\LogFiles");
            set => SetAttributeValue("directory", value);
        }
    }

    public sealed class SiteCollection : ConfigurationElementCollectionBase<Site>
    {
        internal override string ItemTag => "site";

        protected override Site CreateNewElement(string elementTagName) => new Site();

        public Site this[string name] => Items.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        public Site Add(string name, string physicalPath, int port) => Add(name, "http", "*:" + port + ":", physicalPath);

        public Site Add(string name, string bindingProtocol, string bindingInformation, string physicalPath)
        {
            if (this[name] != null)
                throw new ArgumentException("Cannot add duplicate collection entry of type 'site' with unique key attribute 'name' set to '" + name + "'");
            Site site = CreateElement();
            site.Name = name;
            site.Id = Items.Select(s => s.Id).DefaultIfEmpty(0).Max() + 1;
            Add(site);
            site.Bindings.Add(bindingInformation, bindingProtocol);
            site.Applications.Add("/", physicalPath);
            return site;
        }
    }

    public sealed class Binding : ConfigurationElement
    {
        public string Protocol
        {
            get => GetString("protocol");
            set => SetAttributeValue("protocol", value);
        }

        public string BindingInformation
        {
            get => GetString("bindingInformation");
            set => SetAttributeValue("bindingInformation", value);
        }

        public string Host
        {
            get
            {
                string[] parts = (BindingInformation ?? string.Empty).Split(':');
                return parts.Length > 2 ? parts[2] : string.Empty;
            }
        }

        public IPEndPoint EndPoint
        {
            get
            {
                string info = BindingInformation ?? string.Empty;
                int last = info.LastIndexOf(':');
                int first = last > 0 ? info.LastIndexOf(':', last - 1) : -1;
                if (first < 0 || !int.TryParse(info.Substring(first + 1, last - first - 1), out int port))
                    return null;
                string ip = info.Substring(0, first);
                IPAddress address = ip == "*" || ip.Length == 0 ? IPAddress.Any : IPAddress.Parse(ip.Trim('[', ']'));
                return new IPEndPoint(address, port);
            }
        }

        /// <summary>True for bindings in the IP:port:host form (http, https and ftp).</summary>
        public bool IsIPPortHostBinding
        {
            get
            {
                string[] parts = (BindingInformation ?? string.Empty).Split(':');
                return parts.Length >= 3 && int.TryParse(parts[parts.Length - 2], out int _);
            }
        }

        public byte[] CertificateHash
        {
            get
            {
                string hex = GetString("certificateHash", string.Empty);
                byte[] b = new byte[hex.Length / 2];
                for (int i = 0; i < b.Length; i++)
                    b[i] = Convert.ToByte(hex.Substring(i * 2, 2), 16);
                return b;
            }
            set => SetAttributeValue("certificateHash", value);
        }

        public string CertificateStoreName
        {
            get => GetString("certificateStoreName");
            set => SetAttributeValue("certificateStoreName", value);
        }
    }

    public sealed class BindingCollection : ConfigurationElementCollectionBase<Binding>
    {
        internal override string ItemTag => "binding";

        protected override Binding CreateNewElement(string elementTagName) => new Binding();

        public Binding Add(string bindingInformation, string bindingProtocol)
        {
            Binding b = CreateElement();
            b.Protocol = bindingProtocol;
            b.BindingInformation = bindingInformation;
            return Add(b);
        }

        public Binding Add(string bindingInformation, byte[] certificateHash, string certificateStoreName)
        {
            Binding b = Add(bindingInformation, "https");
            b.CertificateHash = certificateHash;
            b.CertificateStoreName = certificateStoreName;
            return b;
        }
    }

    public sealed class Application : ConfigurationElement
    {
        public string Path
        {
            get => GetString("path");
            set => SetAttributeValue("path", value);
        }

        public string ApplicationPoolName
        {
            get => GetString("applicationPool", "DefaultAppPool");
            set => SetAttributeValue("applicationPool", value);
        }

        public string EnabledProtocols
        {
            get => GetString("enabledProtocols", "http");
            set => SetAttributeValue("enabledProtocols", value);
        }

        public VirtualDirectoryCollection VirtualDirectories
        {
            get
            {
                VirtualDirectoryCollection c = new VirtualDirectoryCollection();
                c.Bind(Config, Xml);
                return c;
            }
        }
    }

    public sealed class ApplicationCollection : ConfigurationElementCollectionBase<Application>
    {
        internal override string ItemTag => "application";

        protected override Application CreateNewElement(string elementTagName) => new Application();

        public Application this[string path] => Items.FirstOrDefault(a => string.Equals(a.Path, path, StringComparison.OrdinalIgnoreCase));

        public Application Add(string path, string physicalPath)
        {
            if (this[path] != null)
                throw new ArgumentException("Cannot add duplicate collection entry of type 'application' with unique key attribute 'path' set to '" + path + "'");
            Application app = CreateElement();
            app.Path = path;
            Add(app);
            app.VirtualDirectories.Add("/", physicalPath);
            return app;
        }
    }

    public sealed class VirtualDirectory : ConfigurationElement
    {
        public string Path
        {
            get => GetString("path");
            set => SetAttributeValue("path", value);
        }

        public string PhysicalPath
        {
            get => GetString("physicalPath");
            set => SetAttributeValue("physicalPath", value);
        }

        public string UserName
        {
            get => GetString("userName", string.Empty);
            set => SetAttributeValue("userName", value);
        }

        public string Password
        {
            get => GetString("password", string.Empty);
            set => SetAttributeValue("password", value);
        }

        public AuthenticationLogonMethod LogonMethod
        {
            get => GetEnum("logonMethod", AuthenticationLogonMethod.ClearText);
            set => SetAttributeValue("logonMethod", value);
        }
    }

    public sealed class VirtualDirectoryCollection : ConfigurationElementCollectionBase<VirtualDirectory>
    {
        internal override string ItemTag => "virtualDirectory";

        protected override VirtualDirectory CreateNewElement(string elementTagName) => new VirtualDirectory();

        public VirtualDirectory this[string path] => Items.FirstOrDefault(v => string.Equals(v.Path, path, StringComparison.OrdinalIgnoreCase));

        public VirtualDirectory Add(string path, string physicalPath)
        {
            VirtualDirectory v = CreateElement();
            v.Path = path;
            v.PhysicalPath = physicalPath;
            return Add(v);
        }
    }

    public sealed class ApplicationPool : ConfigurationElement
    {
        public string Name
        {
            get => GetString("name");
            set => SetAttributeValue("name", value);
        }

        public bool AutoStart
        {
            get => GetBool("autoStart", true);
            set => SetAttributeValue("autoStart", value);
        }

        public bool Enable32BitAppOnWin64
        {
            get => GetBool("enable32BitAppOnWin64", false);
            set => SetAttributeValue("enable32BitAppOnWin64", value);
        }

        public string ManagedRuntimeVersion
        {
            get => GetString("managedRuntimeVersion", "v4.0");
            set => SetAttributeValue("managedRuntimeVersion", value);
        }

        public ManagedPipelineMode ManagedPipelineMode
        {
            get => GetEnum("managedPipelineMode", ManagedPipelineMode.Integrated);
            set => SetAttributeValue("managedPipelineMode", value);
        }

        public ApplicationPoolProcessModel ProcessModel
        {
            get
            {
                ApplicationPoolProcessModel p = new ApplicationPoolProcessModel();
                p.Bind(Config, File.Child(Xml, "processModel"));
                return p;
            }
        }

        public long QueueLength
        {
            get => GetLong("queueLength", 1000);
            set => SetAttributeValue("queueLength", value);
        }

        public ApplicationPoolCpu Cpu
        {
            get
            {
                ApplicationPoolCpu c = new ApplicationPoolCpu();
                c.Bind(Config, File.Child(Xml, "cpu"));
                return c;
            }
        }

        public ApplicationPoolRecycling Recycling
        {
            get
            {
                ApplicationPoolRecycling r = new ApplicationPoolRecycling();
                r.Bind(Config, File.Child(Xml, "recycling"));
                return r;
            }
        }

        public WorkerProcessCollection WorkerProcesses => new WorkerProcessCollection();

        public ObjectState State => ServerManager.RunStates.TryGetValue("pool:" + Name, out ObjectState s) ? s : (AutoStart ? ObjectState.Started : ObjectState.Stopped);

        public ObjectState Start() => ServerManager.RunStates["pool:" + Name] = ObjectState.Started;

        public ObjectState Stop() => ServerManager.RunStates["pool:" + Name] = ObjectState.Stopped;

        public ObjectState Recycle() => State;
    }

    public sealed class ApplicationPoolProcessModel : ConfigurationElement
    {
        public ProcessModelIdentityType IdentityType
        {
            get => GetEnum("identityType", ProcessModelIdentityType.ApplicationPoolIdentity);
            set => SetAttributeValue("identityType", value);
        }

        public string UserName
        {
            get => GetString("userName", string.Empty);
            set => SetAttributeValue("userName", value);
        }

        public string Password
        {
            get => GetString("password", string.Empty);
            set => SetAttributeValue("password", value);
        }
    }

    public sealed class ApplicationPoolCpu : ConfigurationElement
    {
    }

    public sealed class ApplicationPoolRecycling : ConfigurationElement
    {
        public ApplicationPoolPeriodicRestart PeriodicRestart
        {
            get
            {
                ApplicationPoolPeriodicRestart p = new ApplicationPoolPeriodicRestart();
                p.Bind(Config, File.Child(Xml, "periodicRestart"));
                return p;
            }
        }
    }

    public sealed class ApplicationPoolPeriodicRestart : ConfigurationElement
    {
        public TimeSpan Time
        {
            get => GetTimeSpan("time", TimeSpan.FromMinutes(1740));
            set => SetAttributeValue("time", value);
        }

        public long Requests
        {
            get => GetLong("requests", 0);
            set => SetAttributeValue("requests", value);
        }

        public long Memory
        {
            get => GetLong("memory", 0);
            set => SetAttributeValue("memory", value);
        }

        public long PrivateMemory
        {
            get => GetLong("privateMemory", 0);
            set => SetAttributeValue("privateMemory", value);
        }

        public ScheduleCollection Schedule
        {
            get
            {
                ScheduleCollection s = new ScheduleCollection();
                s.Bind(Config, File.Child(Xml, "schedule"));
                return s;
            }
        }
    }

    public sealed class Schedule : ConfigurationElement
    {
        public TimeSpan Time
        {
            get => GetTimeSpan("value", TimeSpan.Zero);
            set => SetAttributeValue("value", value);
        }
    }

    public sealed class ScheduleCollection : ConfigurationElementCollectionBase<Schedule>
    {
        protected override Schedule CreateNewElement(string elementTagName) => new Schedule();

        public Schedule Add(TimeSpan time)
        {
            Schedule s = CreateElement();
            s.Time = time;
            return Add(s);
        }
    }

    public sealed class ApplicationPoolCollection : ConfigurationElementCollectionBase<ApplicationPool>
    {
        protected override ApplicationPool CreateNewElement(string elementTagName) => new ApplicationPool();

        public ApplicationPool this[string name] => Items.FirstOrDefault(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));

        public ApplicationPool Add(string name)
        {
            if (this[name] != null)
                throw new ArgumentException("Cannot add duplicate collection entry of type 'add' with unique key attribute 'name' set to '" + name + "'");
            ApplicationPool p = CreateElement();
            p.Name = name;
            return Add(p);
        }
    }
}
