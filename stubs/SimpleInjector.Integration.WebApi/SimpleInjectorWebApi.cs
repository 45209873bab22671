// Stand-in for SimpleInjector.Integration.WebApi (served only for Simple Injector 3): Web API's
// dependency resolver over a container, controller registration and tracking of the current
// HttpRequestMessage. Written from 067's SimpleInjectorContainer.

using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Controllers;
using System.Web.Http.Dependencies;
using SimpleInjector.Diagnostics;
using SimpleInjector.Lifestyles;

namespace SimpleInjector.Integration.WebApi
{
    /// <summary>
    /// Resolves Web API's services and controllers from the container; each request's dependency
    /// scope is an async scope that ends with the request.
    /// </summary>
    public sealed class SimpleInjectorWebApiDependencyResolver : IDependencyResolver
    {
        private readonly Container _container;
        private readonly Scope _scope;

        public SimpleInjectorWebApiDependencyResolver(Container container)
            : this(container, null)
        {
        }

        private SimpleInjectorWebApiDependencyResolver(Container container, Scope scope)
        {
            _container = container ?? throw new ArgumentNullException(nameof(container));
            _scope = scope;
        }

        public IDependencyScope BeginScope()
        {
            return new SimpleInjectorWebApiDependencyResolver(_container, AsyncScopedLifestyle.BeginScope(_container));
        }

        public object GetService(Type serviceType)
        {
            // Controllers are always built by the container; other Web API services fall back to
            // Web API's defaults when not registered.
            if (!serviceType.IsAbstract && typeof(IHttpController).IsAssignableFrom(serviceType))
            {
                return _container.GetInstance(serviceType);
            }
            return ((IServiceProvider)_container).GetService(serviceType);
        }

        public IEnumerable<object> GetServices(Type serviceType)
        {
            Type collectionType = typeof(IEnumerable<>).MakeGenericType(serviceType);
            var services = (IEnumerable<object>)((IServiceProvider)_container).GetService(collectionType);
            return services ?? Enumerable.Empty<object>();
        }

        public void Dispose()
        {
            _scope?.Dispose();
        }
    }
}

namespace SimpleInjector
{
    using SimpleInjector.Integration.WebApi;

    public static class SimpleInjectorWebApiExtensions
    {
        private static readonly AsyncLocal<HttpRequestMessage> CurrentMessage = new AsyncLocal<HttpRequestMessage>();

        /// <summary>
        /// Registers every controller type Web API finds through the configuration's resolvers,
        /// transient (Web API disposes each controller after its request).
        /// </summary>
        public static void RegisterWebApiControllers(this Container container, HttpConfiguration configuration)
        {
            var resolver = configuration.Services.GetHttpControllerTypeResolver();
            var types = resolver.GetControllerTypes(configuration.Services.GetAssembliesResolver());
            foreach (Type type in types.Where(t => !t.IsAbstract && !t.IsGenericTypeDefinition).Distinct())
            {
                Registration registration = Lifestyle.Transient.CreateRegistration(type, container);
                if (typeof(IDisposable).IsAssignableFrom(type))
                {
                    registration.SuppressDiagnosticWarning(DiagnosticType.DisposableTransientComponent,
                        "Web API disposes controllers after each request.");
                }
                container.AddRegistration(type, registration);
            }
        }

        /// <summary>
        /// Adds a message handler that makes each request's HttpRequestMessage available through
        /// GetCurrentHttpRequestMessage for the rest of that request.
        /// </summary>
        public static void EnableHttpRequestMessageTracking(this Container container, HttpConfiguration configuration)
        {
            if (!configuration.MessageHandlers.OfType<RequestMessageTrackingHandler>().Any())
            {
                configuration.MessageHandlers.Insert(0, new RequestMessageTrackingHandler());
            }
        }

        public static HttpRequestMessage GetCurrentHttpRequestMessage(this Container container)
        {
            return CurrentMessage.Value;
        }

        private sealed class RequestMessageTrackingHandler : DelegatingHandler
        {
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
            {
                CurrentMessage.Value = request;
                return base.SendAsync(request, cancellationToken);
            }
        }
    }
}
