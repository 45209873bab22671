/*
 * Wires up the IoC container for the web API at startup. RegisterDependencies creates one
 * DefaultConfigurationProvider and runs the registration groups in a fixed order. It passes that
 * provider to the infrastructure step, so the logger, the file system choice and injected
 * consumers share one instance. Most legacy services are not built directly; they are read at
 * resolution time from a SILGlobals object obtained through a scoped IGlobsFactory, so each
 * lifestyle below controls how often that lookup runs. Request handlers are found by scanning an
 * assembly for implementations of four open generic interfaces rather than being listed one by
 * one.
 */
using System;
using System.Reflection;
using System.IO.Abstractions;
using System.Web;
using ValvoVex.DMZ.Application;
using ValvoVex.DMZ.Application.Contracts;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Files.Scanning;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Contracts.Infrastructure;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.IoC;
using ValvoVex.DMZ.Application.Contracts.KeyManagement.Service;
using ValvoVex.DMZ.Application.Contracts.ServerInfo;
using ValvoVex.DMZ.Application.Contracts.TransferStatus.Service;
using ValvoVex.DMZ.Application.Contracts.WebFarm;
using ValvoVex.DMZ.Application.Files.Scanning;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.Application.Folders.Acls;
using ValvoVex.DMZ.Application.ServerInfo;
using ValvoVex.DMZ.Application.TransferStatus.Service;
using ValvoVex.DMZ.Application.WebFarm;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Core.Session;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.WebApi.Auth;
using ValvoVex.DMZ.WebApi.Auth.Otp;
using ValvoVex.DMZ.WebApi.Auth.Revoke;
using ValvoVex.DMZ.WebApi.Auth.Session;
using ValvoVex.DMZ.WebApi.Auth.Signon;
using ValvoVex.DMZ.WebApi.Auth.Tokens;
using ValvoVex.DMZ.WebApi.Infrastructure;
using ValvoVex.DMZ.WebApi.Infrastructure.ConfigSettings;
using ValvoVex.DMZ.WebApi.Infrastructure.Hypermedia;
using ValvoVex.DMZ.WebApi.Infrastructure.IoC;
using ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder;

namespace ValvoVex.DMZ.WebApi
{
    public static class DependencyRegistration
    {
        public static void RegisterDependencies(IIocContainer container)
        {
            var configProvider = new DefaultConfigurationProvider();

            RegisterLegacyObjects(container);
            RegisterInfrastructure(container, configProvider);
            RegisterRequestHandlers(container);
            RegisterMiscObjects(container);
            RegisterTransferObjects(container);
        }

        private static void RegisterInfrastructure(IIocContainer container, IConfigurationProvider configProvider)
        {
            // One FileLogger instance serves both IApplicationLogger and ILogger, so both
            // interfaces write through the same object.
            var logger = new FileLogger("DMZ_WebApi", configProvider);

            container.RegisterSingleton<IApplicationLogger>(logger);
            container.RegisterSingleton<ILogger>(logger);

            // Type-mapped singletons are created by the container once and shared by all requests,
            // so these types must not keep per-request state.
            container.RegisterSingleton<ISessionConfigurationProvider, AspNetSessionConfigurationProvider>();
            container.RegisterSingleton<ISessionStorage, WebApiSessionStorage>();
            container.RegisterSingleton<IWebApiConfigurationProvider, WebApiConfigurationProvider>();
            container.RegisterSingleton<IResumableUploadConfigurationProvider, ResumableUploadConfigurationProvider>();

            container.RegisterSingleton<IValvoVexTicketTokenConverterFactory, ValvoVexTicketTokenConverterFactory>();
            container.RegisterSingleton<IMfaAccessTokenStorage, MfaAccessTokenStorage>();
            container.RegisterSingleton<IRefreshTokenStorage, RefreshTokenDbStorage>();

            container.RegisterSingleton<IRegistryService, RegUtilityServiceWrapper>();
            container.RegisterSingleton<IOrgKeyProvider, OrgKeyRegistryProvider>();
            container.RegisterSingleton<IKeyManagementServiceClient, KeyManagementServiceClient.KeyManagementServiceClient>();

            // The cast requires the container behind IIocContainer to be a
            // SimpleInjectorContainer; any other implementation makes this line throw
            // InvalidCastException at startup.
            container.RegisterSingleton<ICurrentHttpRequestProvider>(new SimpleInjectorCurrentHttpRequestProvider((SimpleInjectorContainer)container));

            container.RegisterSingleton<IApiLinkBuilder, HyprlinkrApiLinkBuilder>();
            // Factories given the container itself resolve their dependencies later, on demand,
            // instead of at registration time.
            container.RegisterSingleton<IResourceOperationFactory>(new ResourceOperationFactory(container));

            // Registers the provider passed in, the same instance the logger was given above.
            container.RegisterSingleton(configProvider);
            // The delegate runs once per web request and wraps HttpContext.Current as it stands at
            // that moment, so it needs an active ASP.NET request.
            container.Register<HttpContextBase>(() => new HttpContextWrapper(HttpContext.Current), IocLifestyleEnum.WebRequest);

            // Web request lifestyle gives one instance per HTTP request, shared by everything
            // resolved during it; transient registrations below give a new one on every
            // resolution.
            container.Register<IBufferlessContentProvider, HttpContextBufferlessContentProvider>(IocLifestyleEnum.WebRequest);

            container.Register<IRevokeTokenManager, RevokeTokenManager>(IocLifestyleEnum.WebRequest);
            container.Register<ISendOtpManager, SendOtpManager>(IocLifestyleEnum.Transient);
            container.Register<IFolderAclsIdManager, FolderAclsIdManager>(IocLifestyleEnum.Transient);
            container.Register<IHandlerAccessChecker, HandlerAccessChecker>(IocLifestyleEnum.Transient);
            container.Register<ISignonManager, SignonManager>(IocLifestyleEnum.Transient);

            container.RegisterSingleton<IRequestResultConverter, RequestResultConverter>();

            container.RegisterSingleton<IFeatureDiscoveryService, FeatureDiscoveryService>();
            container.RegisterSingleton<IServerInfoService, ServerInfoService>();

            ConfigureFileSystem(container, configProvider);
        }

        private static void ConfigureFileSystem(IIocContainer container, IConfigurationProvider configProvider)
        {
            Type filesystemFactoryType = typeof(LocalFileSystemFactory);

            // The Azure setting is read once at startup; when IsEnabled is false the local file
            // system factory stays registered, and a change to the setting takes effect only after
            // a restart.
            if (configProvider.GetConfiguration<AzureBlobSettings>().IsEnabled)
            {
                filesystemFactoryType = typeof(AzureFileSystemFactory);
            }

            container.RegisterSingleton<IFileSystemFactory>(filesystemFactoryType);
            // Binds the abstraction to System.IO.Abstractions' FileSystem, the wrapper over the
            // real disk, new on each resolution.
            container.Register<System.IO.Abstractions.IFileSystem, FileSystem>(IocLifestyleEnum.Transient);
        }

        private static void RegisterLegacyObjects(IIocContainer container)
        {
            // Scoped, so there is one globals factory per container scope; every SILGlobals lookup
            // below goes through it.
            container.Register<IGlobsFactory, WebApiGlobsFactory>(IocLifestyleEnum.Scope);
            // Transient, so each resolution of SILGlobals, directly or through the lambdas below,
            // calls GetGlobals(true) again; whether that returns a new or a cached object is up to
            // the factory.
            container.Register<SILGlobals>(() => container.GetInstance<IGlobsFactory>().GetGlobals(true), IocLifestyleEnum.Transient);
            // These registrations build nothing; they hand out fields of the current SILGlobals,
            // so their lifetime follows whatever GetGlobals returns.
            container.Register<SILEngine>(() => container.GetInstance<SILGlobals>().objEngine, IocLifestyleEnum.Transient);
            container.Register<SILCurrentUser>(() => container.GetInstance<SILGlobals>().objUser, IocLifestyleEnum.Transient);
            container.Register<SILDBWrap>(() => container.GetInstance<SILGlobals>().objWrap, IocLifestyleEnum.Transient);
            container.Register<IQueryFormatter>(() => container.GetInstance<SILGlobals>().objWrap.Connection, IocLifestyleEnum.Transient);
            container.Register<IQueryExecuter>(() => container.GetInstance<SILGlobals>().objWrap.Connection, IocLifestyleEnum.Transient);
            container.Register<IRecordsetFactory>(() => container.GetInstance<SILGlobals>().objWrap.Connection, IocLifestyleEnum.Transient);
            container.Register<ISession>(() => container.GetInstance<SILGlobals>().objSession, IocLifestyleEnum.Transient);
            container.RegisterSingleton<IDbWrapFactory>(new WebApiDbWrapFactory(container));
            container.RegisterSingleton<ISilEngineFactory>(new SilEngineFactory(container));
            container.Register<SILGetMsg>(() => container.GetInstance<SILGlobals>().objI11N, IocLifestyleEnum.Transient);
            container.Register<SILUtility>(() => container.GetInstance<SILGlobals>().objUtility, IocLifestyleEnum.Transient);
            container.Register<SILLargeXfer>(() =>
            {
                SILGlobals silGlobals = container.GetInstance<SILGlobals>();
                // The constructor takes the globals by ref; the ref points at this local variable,
                // so any reassignment inside the constructor changes only the local, which is then
                // discarded.
                return new SILLargeXfer(ref silGlobals);
            }
            , IocLifestyleEnum.Transient);
            container.Register<SILDebug>(() => container.GetInstance<SILGlobals>().objDebug, IocLifestyleEnum.Transient);

            // Several engine interfaces map to sub-objects of objEngine; IGlobalEngine and
            // SILEngine both resolve to objEngine itself.
            container.Register<IGlobalEngine>(() => container.GetInstance<SILGlobals>().objEngine, IocLifestyleEnum.Transient);
            container.Register<IPublicLinkEngine>(() => container.GetInstance<SILGlobals>().objEngine.publicLinkEngine, IocLifestyleEnum.Transient);
            container.Register<IUserEngine>(() => container.GetInstance<SILGlobals>().objEngine.userEngine, IocLifestyleEnum.Transient);
            container.Register<IOrgEngine>(() => container.GetInstance<SILGlobals>().objEngine.orgEngine, IocLifestyleEnum.Transient);
            container.Register<IUserGroupEngine>(() => container.GetInstance<SILGlobals>().objEngine.userGroupEngine, IocLifestyleEnum.Transient);
            container.Register<IMsgEngine>(() => container.GetInstance<SILGlobals>().objEngine.msgEngine, IocLifestyleEnum.Transient);
            container.Register<IFolderEngine>(() => container.GetInstance<SILGlobals>().objEngine.folderEngine, IocLifestyleEnum.Transient);
            container.Register<IFileEngine>(() => container.GetInstance<SILGlobals>().objEngine.fileEngine, IocLifestyleEnum.Transient);
            container.Register<IReportEngine>(() => container.GetInstance<SILGlobals>().objEngine.reportEngine, IocLifestyleEnum.Transient);
            container.Register<ICurrentUser>(() => container.GetInstance<SILGlobals>().objUser, IocLifestyleEnum.Transient);
            container.Register<IFileUploadDownloadEngine>(() => container.GetInstance<SILGlobals>().objEngine.fileUploadDownloadEngine, IocLifestyleEnum.Transient);
            // Unlike its neighbours, this engine is constructed new each time from two SILGlobals
            // lookups: one passed whole and one whose objEngine is cast to IGlobalEngine, which
            // throws if objEngine does not implement it.
            container.Register<IExpirationPolicyEngine>(
                () => new ExpirationPolicyEngine(
                    container.GetInstance<SILGlobals>(),
                    (IGlobalEngine)container.GetInstance<SILGlobals>().objEngine),
                    IocLifestyleEnum.Transient);
            container.Register<IPasswordAgingPolicyEngine>(() => container.GetInstance<SILGlobals>().objEngine.passwordAgingPolicyEngine, IocLifestyleEnum.Transient);
            // The method-group registration reuses the transient SILGetMsg delegate but caches its
            // result once per web request, so all ISILGetMsg consumers in a request share one
            // message object.
            container.Register<ISILGetMsg>(container.GetInstance<SILGetMsg>, IocLifestyleEnum.WebRequest);
        }

        private static void RegisterRequestHandlers(IIocContainer container)
        {
            // Handler implementations are discovered only in the assembly that contains
            // GetFolderListHandler.
            var assemblies = new[]
            {
                typeof(GetFolderListHandler).Assembly,
                typeof(GetFolderListHandler).Assembly
            };

            // Open generic registration: each concrete class found that implements a closed form
            // of the interface becomes resolvable by that closed type, with a new instance per
            // resolution.
            container.Register(typeof(IRequestHandler<,>), assemblies, IocLifestyleEnum.Transient);
            container.Register(typeof(IFileUploadRequestHandler<,>), assemblies, IocLifestyleEnum.Transient);
            container.Register(typeof(IFileDownloadRequestHandler<,>), assemblies, IocLifestyleEnum.Transient);
            container.Register(typeof(IResumableFileUploadRequestHandler<,>), assemblies, IocLifestyleEnum.Transient);
        }

        private static void RegisterTransferObjects(IIocContainer container)
        {
            // Transfer status and audit services are new on each resolution, while the active
            // transfers updater is shared within one web request.
            container.Register<ITransferStatusService, TransferStatusService>(IocLifestyleEnum.Transient);
            container.Register<IActiveTransfersUpdateService, ActiveTransfersUpdateService>(IocLifestyleEnum.WebRequest);
            container.Register<IChangeAuditService, ChangeAuditService>(IocLifestyleEnum.Transient);
        }

        private static void RegisterMiscObjects(IIocContainer container)
        {
            // Builds a fresh scanner collection factory on each resolution.
            container.Register<IFileScannerCollectionFactory, FileScannerCollectionFactory>(IocLifestyleEnum.Transient);
        }
    }
}
