/*
 * Adapts a Simple Injector container to the application's IIocContainer interface. Registrations
 * translate the application's lifestyle enum into Simple Injector lifestyles, with scoped services
 * tied to the current web request. Resolution methods pass straight through to the container.
 * RunAsync opens an async scope so scoped and hybrid services resolve outside a request. The
 * internal helpers wire the container into Web API for controllers and request-message tracking,
 * while GetResolver supplies the dependency resolver.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Dependencies;
using ValvoVex.DMZ.Application.Contracts.IoC;
using SimpleInjector;
using SimpleInjector.Integration.Web;
using SimpleInjector.Integration.WebApi;
using SimpleInjector.Lifestyles;

namespace ValvoVex.DMZ.WebApi.Infrastructure.IoC
{
    public class SimpleInjectorContainer : IIocContainer
    {
        private readonly Container _container;

        public SimpleInjectorContainer()
        {
            _container = new Container();
            // Makes Lifestyle.Scoped mean one instance per web request; set in the constructor so
            // it is in place before any scoped registration.
            _container.Options.DefaultScopedLifestyle = new WebRequestLifestyle();
        }

        public void Register<TContract, TImpl>(IocLifestyleEnum iocLifestyle = IocLifestyleEnum.Transient)
            where TContract : class
            where TImpl : class, TContract
        {
            // Transient unless a lifestyle is given, so each resolve creates a new instance.
            _container.Register<TContract, TImpl>(MapIocLifestyle(iocLifestyle));
        }

        public void Register<TInstance>(Func<TInstance> instanceCreator, IocLifestyleEnum lifestyle = IocLifestyleEnum.Transient)
            where TInstance : class
        {
            // The delegate is called whenever the lifestyle needs a new instance.
            _container.Register(instanceCreator, MapIocLifestyle(lifestyle));
        }

        public void Register(Type openGenericServiceType, IEnumerable<Assembly> assemblies, IocLifestyleEnum lifestyle = IocLifestyleEnum.Transient)
        {
            // Batch registration: closed implementations of the open generic type found in the
            // given assemblies are registered with one lifestyle.
            _container.Register(openGenericServiceType, assemblies, MapIocLifestyle(lifestyle));
        }

        public void RegisterSingleton<TContract>(TContract implementation) where TContract : class
        {
            // The given object itself is returned on every resolve.
            _container.RegisterInstance(implementation);
        }

        public void RegisterSingleton<TContract, TImpl>()
            where TContract : class
            where TImpl : class, TContract
        {
            _container.RegisterSingleton<TContract, TImpl>();
        }

        public void RegisterSingleton<TContract>(Type implementationType) where TContract : class
        {
            // Non-generic form for when the implementation type is known only at run time.
            _container.RegisterSingleton(typeof(TContract), implementationType);
        }

        public TService GetInstance<TService>() where TService : class
        {
            return _container.GetInstance<TService>();
        }

        /// <summary>
        /// Returns false without resolving when GetRegistration finds nothing for the type;
        /// otherwise it resolves, and a failure there still throws.
        /// </summary>
        public bool TryGetInstance<TService>(out TService instance) where TService : class
        {
            instance = null;

            if (_container.GetRegistration(typeof(TService)) == null)
            {
                return false;
            }
            
            instance = GetInstance<TService>();
            return true;
        }

        public object GetInstance(Type serviceType)
        {
            return _container.GetInstance(serviceType);
        }

        public void Verify()
        {
            // Verify builds and checks every registration and throws on configuration errors, so
            // call it after all registrations.
            _container.Verify();
        }

        public async Task RunAsync(Action a)
        {
            // The async scope gives Hybrid and scoped registrations a scope inside the delegate
            // even without a web request, and it ends once the task completes.
            using (AsyncScopedLifestyle.BeginScope(_container))
            {
                await Task.Run(a);
            }
        }

        public async Task RunAsync(Func<Task> a)
        {
            // Task.Run unwraps the returned task, so the scope lasts until the async work itself
            // finishes.
            using (AsyncScopedLifestyle.BeginScope(_container))
            {
                await Task.Run(a);
            }
        }

        public IDependencyResolver GetResolver()
        {
            // Each call wraps the same container in a new Web API resolver, which controllers and
            // filters such as the hypermedia enhancer then use.
            return new SimpleInjectorWebApiDependencyResolver(_container);
        }

        internal HttpRequestMessage GetCurrentHttpRequestMessage()
        {
            // Depends on EnableHttpMessageTracking having been applied to the configuration first.
            return _container.GetCurrentHttpRequestMessage();
        }

        internal void EnableHttpMessageTracking(HttpConfiguration config)
        {
            _container.EnableHttpRequestMessageTracking(config);
        }

        internal void RegisterWebApiControllers(HttpConfiguration config)
        {
            _container.RegisterWebApiControllers(config);
        }

        private Lifestyle MapIocLifestyle(IocLifestyleEnum iocLifestyle)
        {
            switch (iocLifestyle)
            {
                case IocLifestyleEnum.Scoped:
                    return Lifestyle.Scoped;
                case IocLifestyleEnum.Transient:
                    return Lifestyle.Transient;
                case IocLifestyleEnum.Singleton:
                    return Lifestyle.Singleton;
                case IocLifestyleEnum.Hybrid:
                    // Per-request scope while a web request is active, otherwise an async scope
                    // such as the one RunAsync opens.
                    return Lifestyle.CreateHybrid(Lifestyle.Scoped, new AsyncScopedLifestyle());
                default:
                    // An enum value not handled above fails at registration time.
                    throw new ArgumentException("Unknown lifestyle type");
            }
        }
    }

}
