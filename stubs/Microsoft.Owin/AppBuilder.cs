using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Owin;

namespace Owin.Builder
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    /// <summary>
    /// Collects middleware and composes it, last to first, into one AppFunc. A middleware is an
    /// OwinMiddleware type (constructor: next, args...), a type with a constructor (AppFunc next,
    /// args...) and Invoke(environment), or a Func&lt;AppFunc, AppFunc&gt;.
    /// </summary>
    public class AppBuilder : IAppBuilder
    {
        public const string DefaultAppKey = "builder.DefaultApp";

        private readonly List<Tuple<object, object[]>> _middleware = new List<Tuple<object, object[]>>();

        public AppBuilder()
            : this(new Dictionary<string, object>(StringComparer.Ordinal))
        {
        }

        private AppBuilder(IDictionary<string, object> properties)
        {
            Properties = properties;
        }

        public IDictionary<string, object> Properties { get; }

        public IAppBuilder Use(object middleware, params object[] args)
        {
            if (middleware == null)
            {
                throw new ArgumentNullException(nameof(middleware));
            }
            _middleware.Add(Tuple.Create(middleware, args ?? new object[0]));
            return this;
        }

        public IAppBuilder New()
        {
            return new AppBuilder(Properties);
        }

        public object Build(Type returnType)
        {
            AppFunc app = Properties.TryGetValue(DefaultAppKey, out object defaultApp) && defaultApp is AppFunc given
                ? given
                : NotFound;

            for (int i = _middleware.Count - 1; i >= 0; i--)
            {
                app = Wrap(_middleware[i].Item1, _middleware[i].Item2, app);
            }

            if (returnType == null || returnType == typeof(AppFunc) || returnType == typeof(object))
            {
                return app;
            }
            throw new NotSupportedException("Only " + typeof(AppFunc) + " can be built.");
        }

        private static Task NotFound(IDictionary<string, object> environment)
        {
            environment["owin.ResponseStatusCode"] = 404;
            return Task.FromResult(0);
        }

        private static AppFunc Wrap(object middleware, object[] args, AppFunc next)
        {
            if (middleware is Func<AppFunc, AppFunc> factory)
            {
                return factory(next);
            }

            if (middleware is Type type)
            {
                if (typeof(OwinMiddleware).IsAssignableFrom(type))
                {
                    var instance = (OwinMiddleware)Activator.CreateInstance(type, Prepend(new NextMiddleware(next), args));
                    return environment => instance.Invoke(new OwinContext(environment));
                }

                object component = Activator.CreateInstance(type, Prepend(next, args));
                var invoke = type.GetMethod("Invoke", new[] { typeof(IDictionary<string, object>) });
                if (invoke == null || !typeof(Task).IsAssignableFrom(invoke.ReturnType))
                {
                    throw new NotSupportedException(type + " has no Invoke(IDictionary<string, object>) returning Task.");
                }
                return environment => (Task)invoke.Invoke(component, new object[] { environment });
            }

            throw new NotSupportedException("Middleware of type " + middleware.GetType() + " is not supported.");
        }

        private static object[] Prepend(object first, object[] rest)
        {
            var all = new object[rest.Length + 1];
            all[0] = first;
            Array.Copy(rest, 0, all, 1, rest.Length);
            return all;
        }

        /// <summary>
        /// Lets an OwinMiddleware call on into the AppFunc that follows it.
        /// </summary>
        private class NextMiddleware : OwinMiddleware
        {
            private readonly AppFunc _next;

            public NextMiddleware(AppFunc next)
                : base(null)
            {
                _next = next;
            }

            public override Task Invoke(IOwinContext context)
            {
                return _next(context.Environment);
            }
        }
    }
}

namespace Owin
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    public static class AppBuilderUseExtensions
    {
        public static IAppBuilder Use<T>(this IAppBuilder app, params object[] args)
        {
            return app.Use(typeof(T), args);
        }

        /// <summary>
        /// Inline middleware: handler gets the context and a function that runs the rest of the
        /// pipeline.
        /// </summary>
        public static IAppBuilder Use(this IAppBuilder app, Func<IOwinContext, Func<Task>, Task> handler)
        {
            Func<AppFunc, AppFunc> factory = next => environment => handler(new OwinContext(environment), () => next(environment));
            return app.Use(factory);
        }

        public static void Run(this IAppBuilder app, Func<IOwinContext, Task> handler)
        {
            Func<AppFunc, AppFunc> factory = next => environment => handler(new OwinContext(environment));
            app.Use(factory);
        }
    }

    /// <summary>
    /// Stage markers for a host that runs the pipeline inside the ASP.NET request events: the host
    /// puts an Action&lt;IAppBuilder, string&gt; under "integratedpipeline.StageMarker"; elsewhere a
    /// marker does nothing.
    /// </summary>
    public static class IntegratedPipelineExtensions
    {
        private const string IntegratedPipelineStageMarker = "integratedpipeline.StageMarker";

        public static IAppBuilder UseStageMarker(this IAppBuilder app, Microsoft.Owin.Extensions.PipelineStage stage)
        {
            return app.UseStageMarker(stage.ToString());
        }

        public static IAppBuilder UseStageMarker(this IAppBuilder app, string stageName)
        {
            if (app.Properties.TryGetValue(IntegratedPipelineStageMarker, out object value) && value is Action<IAppBuilder, string> marker)
            {
                marker(app, stageName);
            }
            return app;
        }
    }
}

namespace Microsoft.Owin.Extensions
{
    public enum PipelineStage
    {
        Authenticate,
        PostAuthenticate,
        Authorize,
        PostAuthorize,
        ResolveCache,
        PostResolveCache,
        MapHandler,
        PostMapHandler,
        AcquireState,
        PostAcquireState,
        PreHandlerExecute,
    }
}

namespace Microsoft.Owin
{
    /// <summary>
    /// Names the startup class of an assembly (Configuration(IAppBuilder) is called on it).
    /// </summary>
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class OwinStartupAttribute : Attribute
    {
        public OwinStartupAttribute(Type startupType)
            : this(string.Empty, startupType, string.Empty)
        {
        }

        public OwinStartupAttribute(string friendlyName, Type startupType)
            : this(friendlyName, startupType, string.Empty)
        {
        }

        public OwinStartupAttribute(string friendlyName, Type startupType, string methodName)
        {
            FriendlyName = friendlyName;
            StartupType = startupType;
            MethodName = methodName;
        }

        public string FriendlyName { get; }
        public Type StartupType { get; }
        public string MethodName { get; }
    }
}
