using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.Application.Contracts.IoC
{
    /// <summary>
    /// Numbers are fixed; Transient is the default for registrations.
    /// </summary>
    public enum IocLifestyleEnum
    {
        Transient = 0,
        PerWebRequest,
        Singleton,
        PerWebRequestOrAsync,

        // Names other parts use for the same values.
        WebRequest = PerWebRequest,
        // 067 registers its globals factory as Scope and resolves it inside RunAsync, where only
        // the hybrid (web request or async scope) lifestyle has a scope.
        Scope = PerWebRequestOrAsync,
        Scoped = PerWebRequest,
        Hybrid = PerWebRequestOrAsync
    }

    /// <summary>
    /// Container wrapper used to register and resolve services.
    /// </summary>
    public interface IIocContainer
    {
        void Register<TContract, TImpl>(IocLifestyleEnum iocLifestyle = IocLifestyleEnum.Transient) where TContract : class where TImpl : class, TContract;

        void Register<TInstance>(Func<TInstance> instanceCreator, IocLifestyleEnum lifestyle = IocLifestyleEnum.Transient) where TInstance : class;

        /// <summary>
        /// Registers every implementation of an open generic type found in the given assemblies.
        /// </summary>
        void Register(Type openGenericServiceType, IEnumerable<Assembly> assemblies, IocLifestyleEnum lifestyle = IocLifestyleEnum.Transient);

        void RegisterSingleton<TContract>(TContract instance) where TContract : class;

        void RegisterSingleton<TContract, TImpl>() where TContract : class where TImpl : class, TContract;

        void RegisterSingleton<TContract>(Type implementationType) where TContract : class;

        TService GetInstance<TService>() where TService : class;

        /// <summary>
        /// Returns false instead of throwing when the service is not registered.
        /// </summary>
        bool TryGetInstance<TService>(out TService instance) where TService : class;

        object GetInstance(Type serviceType);

        /// <summary>
        /// Checks that every registration can be built, so errors show at startup.
        /// </summary>
        void Verify();

        /// <summary>
        /// Runs the action in an async scope so per-request or async services resolve there.
        /// </summary>
        Task RunAsync(Action a);

        /// <summary>The form of RunAsync an async lambda binds to: its scope ends when the whole action has.</summary>
        Task RunAsync(Func<Task> a);
    }
}
