// Stand-in for SimpleInjector.Integration.Web (not served for Simple Injector 4): the scoped
// lifestyle of one ASP.NET request. The scope is kept in the request's HttpContext.Items and
// disposed at the end of the request by SimpleInjectorHttpModule. Written from 067's
// SimpleInjectorContainer (DefaultScopedLifestyle = new WebRequestLifestyle()).
//
// On Mono, HttpContext.Current is not carried across an await (it lives in the illogical call
// context), so the request's HttpContext also flows, from the start of the request, with the
// asynchronous calls the request makes (as ASP.NET's synchronization context under IIS gives it
// back to them): a scoped service resolved after an await still belongs to its own request.

using System;
using System.Threading;
using System.Web;

[assembly: PreApplicationStartMethod(typeof(SimpleInjector.Integration.Web.SimpleInjectorHttpModule), "Initialize")]

namespace SimpleInjector.Integration.Web
{
    public sealed class WebRequestLifestyle : ScopedLifestyle
    {
        private static readonly object ScopeKey = new object();
        private static readonly AsyncLocal<HttpContext> FlowingContext = new AsyncLocal<HttpContext>();

        public WebRequestLifestyle() : base("Web Request")
        {
        }

        protected override Func<Scope> CreateCurrentScopeProvider(Container container)
        {
            return () => GetOrCreateScope(container);
        }

        protected override Scope GetCurrentScopeCore(Container container)
        {
            return GetOrCreateScope(container);
        }

        /// <summary>
        /// The request's HttpContext flows with all the request's calls (the module calls this at
        /// BeginRequest), also those that resume after an await.
        /// </summary>
        internal static void FlowWebRequest(HttpContext context)
        {
            FlowingContext.Value = context;
        }

        /// <summary>
        /// Ends the scope of the given request (the module calls this at EndRequest).
        /// </summary>
        internal static void CleanUpWebRequest(HttpContext context)
        {
            if (context?.Items[ScopeKey] is Scope scope)
            {
                context.Items.Remove(ScopeKey);
                scope.Dispose();
            }
        }

        private static Scope GetOrCreateScope(Container container)
        {
            HttpContext context = HttpContext.Current;
            if (context == null)
            {
                context = FlowingContext.Value;
                if (context == null)
                {
                    // Outside a web request there is no scope.
                    return null;
                }
            }
            else if (FlowingContext.Value != context)
            {
                FlowingContext.Value = context;
            }

            var scope = (Scope)context.Items[ScopeKey];
            if (scope == null)
            {
                scope = new Scope(container);
                context.Items[ScopeKey] = scope;
            }
            return scope;
        }
    }

    /// <summary>
    /// Disposes the request's scope when the request ends.
    /// </summary>
    public sealed class SimpleInjectorHttpModule : IHttpModule
    {
        private static bool _registered;

        public static void Initialize()
        {
            if (_registered)
            {
                return;
            }
            _registered = true;
            HttpApplication.RegisterModule(typeof(SimpleInjectorHttpModule));
        }

        public void Init(HttpApplication context)
        {
            context.BeginRequest += (sender, e) => WebRequestLifestyle.FlowWebRequest(((HttpApplication)sender).Context);
            context.EndRequest += (sender, e) => WebRequestLifestyle.CleanUpWebRequest(((HttpApplication)sender).Context);
        }

        public void Dispose()
        {
        }
    }
}
