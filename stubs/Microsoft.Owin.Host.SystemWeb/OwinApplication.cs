// Stand-in for the Microsoft.Owin.Host.SystemWeb NuGet package, which no registry here serves:
// finds the site's OWIN startup class, builds its pipeline once, and runs it inside each ASP.NET
// request (OwinHttpModule, split at the stage markers into the matching request events) or as a
// handler (OwinHttpHandler). Written from its callers (068 OwinStartup, 067 Startup and
// ValvoVexOwinExtensions: stage markers Authenticate/PreHandlerExecute, the HttpContextBase under
// its full type name in the environment).

using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Web;
using System.Web.Compilation;
using Microsoft.Owin;
using Microsoft.Owin.Extensions;
using Owin;
using Owin.Builder;

[assembly: PreApplicationStartMethod(typeof(Microsoft.Owin.Host.SystemWeb.PreApplicationStart), "Initialize")]

namespace Microsoft.Owin.Host.SystemWeb
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    /// <summary>
    /// Registers the OWIN module for every request of the site.
    /// </summary>
    public static class PreApplicationStart
    {
        private static bool _registered;

        public static void Initialize()
        {
            if (_registered)
            {
                return;
            }
            _registered = true;
            if (!string.Equals(ConfigurationManager.AppSettings["owin:AutomaticAppStartup"], "false", StringComparison.OrdinalIgnoreCase))
            {
                HttpApplication.RegisterModule(typeof(OwinHttpModule));
            }
        }
    }

    /// <summary>
    /// The site's pipeline, built once per application domain from its startup class.
    /// </summary>
    internal static class OwinApplication
    {
        private static readonly object Sync = new object();
        private static OwinAppContext _instance;

        public static OwinAppContext Instance
        {
            get
            {
                if (_instance == null)
                {
                    lock (Sync)
                    {
                        if (_instance == null)
                        {
                            _instance = Build();
                        }
                    }
                }
                return _instance;
            }
        }

        private static OwinAppContext Build()
        {
            var context = new OwinAppContext();
            var builder = new AppBuilder();
            builder.Properties["host.AppName"] = HttpRuntime.AppDomainAppId ?? "/";
            builder.Properties["owin.Version"] = "1.0";
            builder.Properties[AppBuilder.DefaultAppKey] = (AppFunc)context.Exit;
            builder.Properties["integratedpipeline.StageMarker"] = (Action<IAppBuilder, string>)context.AddStageMarker;

            Action<IAppBuilder> startup = FindStartup();
            if (startup != null)
            {
                startup(builder);
            }

            context.App = (AppFunc)builder.Build(typeof(AppFunc));
            context.CompleteStages();
            return context;
        }

        /// <summary>
        /// In order: appSettings owin:appStartup (a type name or an OwinStartup friendly name), an
        /// [assembly: OwinStartup] attribute, a class named Startup in the namespace named as its
        /// assembly or in the global namespace.
        /// </summary>
        private static Action<IAppBuilder> FindStartup()
        {
            List<Assembly> assemblies = BuildManager.GetReferencedAssemblies().Cast<Assembly>().ToList();
            var attributes = assemblies.SelectMany(a => SafeAttributes(a)).ToList();

            string configured = ConfigurationManager.AppSettings["owin:appStartup"];
            Type startupType = null;
            string methodName = null;
            if (!string.IsNullOrEmpty(configured))
            {
                var named = attributes.FirstOrDefault(a => string.Equals(a.FriendlyName, configured, StringComparison.Ordinal));
                if (named != null)
                {
                    startupType = named.StartupType;
                    methodName = named.MethodName;
                }
                else
                {
                    startupType = Type.GetType(configured, false) ?? assemblies.Select(a => a.GetType(configured, false)).FirstOrDefault(t => t != null);
                    if (startupType == null)
                    {
                        throw new InvalidOperationException("The OWIN startup class '" + configured + "' was not found.");
                    }
                }
            }
            else
            {
                var attribute = attributes.FirstOrDefault(a => string.IsNullOrEmpty(a.FriendlyName)) ?? attributes.FirstOrDefault();
                if (attribute != null)
                {
                    startupType = attribute.StartupType;
                    methodName = attribute.MethodName;
                }
                else
                {
                    startupType = assemblies
                        .Select(a => SafeGetType(a, a.GetName().Name + ".Startup") ?? SafeGetType(a, "Startup"))
                        .FirstOrDefault(t => t != null);
                }
            }

            if (startupType == null)
            {
                return null;
            }

            MethodInfo method = startupType.GetMethod(string.IsNullOrEmpty(methodName) ? "Configuration" : methodName, new[] { typeof(IAppBuilder) });
            if (method == null)
            {
                throw new InvalidOperationException(startupType + " has no Configuration(IAppBuilder) method.");
            }
            object instance = method.IsStatic ? null : Activator.CreateInstance(startupType);
            return app => method.Invoke(instance, new object[] { app });
        }

        private static IEnumerable<OwinStartupAttribute> SafeAttributes(Assembly assembly)
        {
            try
            {
                return assembly.GetCustomAttributes(typeof(OwinStartupAttribute), false).Cast<OwinStartupAttribute>().ToList();
            }
            catch (Exception)
            {
                return Enumerable.Empty<OwinStartupAttribute>();
            }
        }

        private static Type SafeGetType(Assembly assembly, string name)
        {
            try
            {
                return assembly.GetType(name, false);
            }
            catch (Exception)
            {
                return null;
            }
        }
    }

    /// <summary>
    /// The built pipeline with its stage markers. Middleware before a marker runs at that marker's
    /// stage; middleware after the last marker runs at PreHandlerExecute.
    /// </summary>
    internal class OwinAppContext
    {
        private readonly List<StageMarker> _markers = new List<StageMarker>();

        public AppFunc App { get; set; }

        public int FirstEvent { get; private set; } = RequestEvents.Index(PipelineStage.PreHandlerExecute);

        public void AddStageMarker(IAppBuilder builder, string stageName)
        {
            if (!Enum.TryParse(stageName, true, out PipelineStage stage))
            {
                throw new NotSupportedException("Unknown pipeline stage " + stageName);
            }
            var marker = new StageMarker(stage);
            _markers.Add(marker);
            builder.Use((Func<AppFunc, AppFunc>)marker.Wrap);
        }

        public void CompleteStages()
        {
            PipelineStage previous = PipelineStage.Authenticate;
            foreach (StageMarker marker in _markers)
            {
                if (marker.Stage < previous)
                {
                    marker.Stage = previous;
                }
                previous = marker.Stage;
            }
            for (int i = 0; i < _markers.Count; i++)
            {
                _markers[i].NextEvent = RequestEvents.Index(i + 1 < _markers.Count ? _markers[i + 1].Stage : PipelineStage.PreHandlerExecute);
            }
            if (_markers.Count > 0)
            {
                FirstEvent = RequestEvents.Index(_markers[0].Stage);
            }
        }

        /// <summary>
        /// The end of the pipeline: inside the request events the request goes on to its ASP.NET
        /// handler; run as a handler, nothing answered it.
        /// </summary>
        public Task Exit(IDictionary<string, object> environment)
        {
            RequestState state = RequestState.From(environment);
            if (state != null)
            {
                state.PassThrough();
            }
            else
            {
                environment["owin.ResponseStatusCode"] = 404;
            }
            return Task.FromResult(0);
        }
    }

    internal class StageMarker
    {
        public StageMarker(PipelineStage stage)
        {
            Stage = stage;
        }

        public PipelineStage Stage { get; set; }

        public int NextEvent { get; set; }

        public AppFunc Wrap(AppFunc next)
        {
            return environment =>
            {
                RequestState state = RequestState.From(environment);
                if (state == null || NextEvent <= state.CurrentEvent)
                {
                    return next(environment);
                }
                return state.PauseUntil(NextEvent, () => next(environment));
            };
        }
    }

    /// <summary>
    /// The ASP.NET request events the stages run in, in request order.
    /// </summary>
    internal static class RequestEvents
    {
        public const int Count = 10;

        public static int Index(PipelineStage stage)
        {
            switch (stage)
            {
                case PipelineStage.Authenticate: return 0;
                case PipelineStage.PostAuthenticate: return 1;
                case PipelineStage.Authorize: return 2;
                case PipelineStage.PostAuthorize: return 3;
                case PipelineStage.ResolveCache: return 4;
                case PipelineStage.PostResolveCache: return 5;
                case PipelineStage.MapHandler: return 5;
                case PipelineStage.PostMapHandler: return 6;
                case PipelineStage.AcquireState: return 7;
                case PipelineStage.PostAcquireState: return 8;
                default: return 9;
            }
        }
    }
}
