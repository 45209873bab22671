/*
 * Runs the key management process: the constructor builds a SimpleInjector container of
 * infrastructure services and sets up AutoMapper maps from rotation state to API response types,
 * and Start runs the startup sequence on a background task. That sequence waits for MySQL when it
 * is the configured engine, opens the database globals, initializes the key rotation service, then
 * starts the API server on a further task whose failure terminates the process. Stop cancels and
 * waits for startup, then shuts down the API server, the rotation service and the database globals
 * in that order.
 */
using AutoMapper;
using ValvoVex.DMZ.Application.Contracts.FileSystem;
using ValvoVex.DMZ.Application.Contracts.Infrastructure;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.Data;
using ValvoVex.DMZ.Application.Contracts.KeyManagement;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Core.Data;
using ValvoVex.DMZ.Core.FileSystem.Azure;
using ValvoVex.DMZ.Core.FileSystem.Local;
using ValvoVex.DMZ.Cryptography.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.KeyManagementService.Api;
using ValvoVex.DMZ.KeyManagementService.Common;
using ValvoVex.DMZ.KeyManagementService.Estimation;
using ValvoVex.DMZ.KeyManagementService.Rotation;
using ValvoVex.DMZ.KeyManagementService.Scheduler;
using ValvoVex.DMZ.KeyManagementService.State;
using ValvoVex.Net.Mail;
using SimpleInjector;
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using System.Threading.Tasks;
using IConfigurationProvider = ValvoVex.DMZ.Crosscutting.Contracts.IConfigurationProvider;

namespace ValvoVex.DMZ.KeyManagementService
{
    public class ServiceManager
    {
        public const string SERVICE_NAME = "ValvoVexKeyManagementService";
        public const string SERVICE_DISPLAY_NAME = "ValvoVex Transfer Key Management Service";
        public const string SERVICE_DESCRIPTION = "Manages ValvoVex Transfer organization encryption keys";
        /// <summary>
        /// Registers every map on the static AutoMapper Mapper and then validates them;
        /// mapStateToThriftResponse uses the schedule map registered here, so it cannot run before
        /// this method has.
        /// </summary>
        public static void ConfigureAutoMapper()
        {
            Mapper.Initialize(config =>
            {
                // The estimate is converted by hand, and TimeStarted is encoded with
                // DateTime.ToBinary, which keeps the DateTimeKind, whereas the rotation details
                // below send raw Ticks.
                config.CreateMap<KeyRotationEstimateState, KeyRotationResponseEstimateDetails>()
                    .ConvertUsing((source, destination) =>
                    {
                        // A missing estimate maps to null instead of an empty details object.
                        if (source == null)
                        {
                            return null;
                        }
                        var dest = new KeyRotationResponseEstimateDetails(
                            timeStarted: source.TimeStarted.ToBinary(),
                            estimatedSeconds: source.EstimatedSeconds,
                            totalEncryptedFiles: source.TotalEncryptedFiles,
                            totalEncryptedFileBytes: source.TotalEncryptedFileBytes,
                            totalEncryptedDatabaseFields: source.TotalEncryptedDatabaseFields);
                        return dest;
                    });

                // Conversion is delegated so that the null handling and list building live in one
                // place.
                config.CreateMap<KeyRotationRotationState, KeyRotationResponseRotationDetails>()
                    .ConvertUsing((source, destination) => mapStateToThriftResponse(source));

                // The nested members reuse the two converters above; __isset has no source member,
                // so it is ignored to let AssertConfigurationIsValid pass.
                config.CreateMap<KeyRotationStateContainer, KeyRotationResponse>()
                    .ForMember(d => d.EstimateDetails, m => m.MapFrom(s => s.EstimateState))
                    .ForMember(d => d.RotationDetails, m => m.MapFrom(s => s.RotationState))
                    .ForMember(d => d.__isset, m => m.Ignore());

                // Members are matched by name convention, so the two day types must keep matching
                // member names for validation to succeed.
                config.CreateMap<Application.Contracts.KeyManagement.RotationScheduleDay, Api.RotationScheduleDay>()
                    ;
                config.CreateMap<Application.Contracts.KeyManagement.KeyRotationSchedule, Api.KeyRotationSchedule>()
                    .ForMember(d => d.__isset, m => m.Ignore());
            });

            // Throws at construction if any destination member is unmapped, so map mistakes show
            // up at service start and not on the first API call.
            Mapper.AssertConfigurationIsValid();
        }

        /// <summary>
        /// Builds rotation details field by field; a null state yields null, and null failure lists
        /// become empty lists, so callers always receive non-null lists.
        /// </summary>
        private static KeyRotationResponseRotationDetails mapStateToThriftResponse(KeyRotationRotationState source)
        {
            if (source == null)
            {
                return null;
            }

            // Depends on the schedule map registered in ConfigureAutoMapper.
            var schedule = Mapper.Map<Application.Contracts.KeyManagement.KeyRotationSchedule, Api.KeyRotationSchedule>(source.Schedule);

            // The null-conditional makes the whole expression null when the source list is null,
            // which the check below replaces with an empty list.
            var failedEncryptedFileList = source.FailedEncryptedFiles
                ?.Select(file => new Api.FailedEncryptedFile(file.FileId, file.FolderId, file.FileName, file.FolderPath, file.ErrorMessage))
                .ToList();
            if (failedEncryptedFileList == null)
            {
                failedEncryptedFileList = new List<Api.FailedEncryptedFile>();
            }

            // IdColumnValues must hold a List<KeyValuePair<string, object>> at runtime for this
            // cast; each value is turned into text with ToString, so an id of 42 is sent as "42".
            var failedEncryptedFieldList = source.FailedEncryptedFields
                ?.Select(field => new Api.FailedEncryptedField(
                    field.TableName,
                    ((List<KeyValuePair<string, object>>)field.IdColumnValues)
                    .Select(kvp => new IdColumnValue() { Name = kvp.Key, Value = kvp.Value.ToString() })
                    .ToList(),
                    field.EncryptedColumn,
                    field.ErrorMessage))
                .ToList();
            if (failedEncryptedFieldList == null)
            {
                failedEncryptedFieldList = new List<Api.FailedEncryptedField>();
            }

            // EstimatedSecondsRemaining is truncated by the int cast, for example 12.9 becomes 12,
            // and CurrentStep is cast by numeric value, so the two step enums must keep the same
            // numbering.
            var stateResult = new KeyRotationResponseRotationDetails(
                    timeStarted: source.TimeStarted.Ticks,
                    completedEncryptedFiles: source.CompletedEncryptedFiles,
                    totalEncryptedFiles: source.TotalEncryptedFiles,
                    completedEncryptedFileBytes: source.CompletedEncryptedFileBytes,
                    totalEncryptedFileBytes: source.TotalEncryptedFileBytes,
                    completedEncryptedDatabaseFields: source.CompletedEncryptedDatabaseFields,
                    totalEncryptedDatabaseFields: source.TotalEncryptedDatabaseFields,
                    runtimeSeconds: source.RuntimeSeconds,
                    estimatedSecondsRemaining: (int)source.EstimatedSecondsRemaining,
                    currentStep: (RotationResponseStep)source.CurrentStep,
                    failedEncryptedFiles: failedEncryptedFileList,
                    failedEncryptedFields: failedEncryptedFieldList,
                    schedule: schedule);

            // NextScheduledEvent is assigned only when present, so the response field is otherwise
            // left unset.
            if (source.NextScheduledEvent.HasValue)
            {
                stateResult.NextScheduledEvent = source.NextScheduledEvent.Value.ToBinary();
            }

            return stateResult;
        }

        private readonly SILGlobals _globals;
        private readonly ILogger _logger;
        private readonly IConfigurationProvider _configProvider;
        private readonly Container _container;

        /// <summary>
        /// Stays null until DoStartup resolves it; Stop checks for null so that it can run after a
        /// partial startup.
        /// </summary>
        private IKeyRotationService _keyRotationService;

        /// <summary>
        /// Stays null until DoStartup reaches the API stage.
        /// </summary>
        private KeyManagementApiServer _apiServer;
        /// <summary>
        /// Created by Start; Stop cancels it to end startup between stages.
        /// </summary>
        private CancellationTokenSource _startupCancelTokenSource;
        private Task _startupTask;

        /// <summary>
        /// The configuration provider has to exist before RegisterDependencies, which registers it
        /// and reads settings from it.
        /// </summary>
        public ServiceManager(SILGlobals globals, ILogger logger)
        {
            _globals = globals;
            _logger = logger;
            _configProvider = new DefaultConfigurationProvider();

            _container = RegisterDependencies();

            ConfigureAutoMapper();
        }

        /// <summary>
        /// Returns at once; startup runs on the thread pool, and its exceptions surface only when
        /// Stop waits on the task.
        /// </summary>
        public void Start()
        {
            _startupCancelTokenSource = new CancellationTokenSource();
            _startupTask = Task.Run(() => DoStartup(_startupCancelTokenSource.Token));
        }

        /// <summary>
        /// Cancellation is checked between stages, so a Stop request ends startup before the next
        /// stage begins; a stage already running is not interrupted, apart from the database wait
        /// loop, which checks the token on each attempt.
        /// </summary>
        private void DoStartup(CancellationToken cancelToken)
        {
            cancelToken.ThrowIfCancellationRequested();

            _logger.Info("ServiceManager.Start: Opening primary database connection...");
            OpenDatabaseConnection(cancelToken);

            cancelToken.ThrowIfCancellationRequested();

            _logger.Info("ServiceManager.Start: Initializing key rotation service...");
            // Resolving from the container also constructs the singleton dependencies that the
            // rotation service needs.
            _keyRotationService = _container.GetInstance<IKeyRotationService>();
            _keyRotationService.Initialize();

            cancelToken.ThrowIfCancellationRequested();

            _logger.Info("ServiceManager.Start: Starting API server...");
            _apiServer = _container.GetInstance<KeyManagementApiServer>();
            // Returns without waiting for the server, which runs on its own task.
            StartKeyManagementApiServer();

            _logger.Info("ServiceManager.Start: Started");
        }

        /// <summary>
        /// Waits for startup to finish before tearing anything down, so shutdown never runs
        /// alongside startup. If startup was cancelled or failed, Wait throws AggregateException
        /// and the remaining shutdown steps in the block are skipped.
        /// </summary>
        public void Stop()
        {
            try
            {
                // Cancel comes before Wait so a long database wait can end early.
                _startupCancelTokenSource?.Cancel();
                _startupTask?.Wait();

                _startupCancelTokenSource?.Dispose();

                // The API server stops first, then the rotation service, and the database globals
                // are cleaned up last.
                if (_apiServer != null)
                {
                    _logger.Info("ServiceManager.Stop: Stopping API server...");
                    _apiServer.Stop();
                }

                if (_keyRotationService != null)
                {
                    _logger.Info("ServiceManager.Stop: Stopping key rotation service...");
                    _keyRotationService.Shutdown();
                }

                _logger.Info("ServiceManager.Stop: Closing database connection...");
                _globals.CleanupVariables();

                _logger.Info("ServiceManager.Stop: Stopped");
            }
            catch (AggregateException ex) when (ex.InnerException is OperationCanceledException)
            {
                // normal. just continue
            }
            catch (Exception ex)
            {
                _logger.Exception(nameof(ServiceManager) + "." + nameof(Stop), ex);
            }
        }

        /// <summary>
        /// The database has to be reachable before the globals open their connection, so the wait
        /// comes first.
        /// </summary>
        private void OpenDatabaseConnection(CancellationToken cancelToken)
        {
            WaitForDatabaseStart(cancelToken);

            _globals.InitVariables(true);
            _globals.objUser.ActAsAutomation(0);
        }

        /// <summary>
        /// Waits only when the configured engine is MySQL. Any other exception is logged and
        /// retried every 5 seconds with no limit, until WaitForMySqlStart returns or startup is
        /// cancelled.
        /// </summary>
        private void WaitForDatabaseStart(CancellationToken cancelToken)
        {
            if (SystemSettings.DatabaseSettings()["Engine"] != "MySQL")
            {
                _logger.Debug($"KeyManagementService.{nameof(WaitForDatabaseStart)}: Not using MySQL database, skipping wait");
                return;
            }

            var attempts = 0;
            while (true)
            {
                try
                {
                    cancelToken.ThrowIfCancellationRequested();
                    WaitForMySqlStart();
                    break;
                }
                catch (OperationCanceledException)
                {
                    // Rethrown so that cancellation is not caught by the retry handler below.
                    throw;
                }
                catch (Exception ex)
                {
                    attempts += 1;
                    _logger.Warning($"KeyManagementService.{nameof(WaitForDatabaseStart)}: caught exception on try {attempts} while waiting for MySQL database to start");
                    _logger.Exception("KeyManagementService." + nameof(WaitForDatabaseStart), ex);
                    // This sleep does not watch the token, so a cancel can take up to 5 seconds to
                    // be seen.
                    Thread.Sleep(5000);
                }
            }
        }

        /// <summary>
        /// Returns without waiting when no MySQL service is installed or its start mode is not
        /// Automatic. A service that still is not running after the wait only logs a warning, so
        /// startup goes on.
        /// </summary>
        private void WaitForMySqlStart()
        {
            string mysqlServiceName = DMZManagementUtility.GetServiceName(DMZServices.MySQL);
            ServiceController mysqlService = ServiceUtility.QueryServiceByName(mysqlServiceName);
            if (mysqlService == null)
            {
                _logger.Debug($"KeyManagementService.{nameof(WaitForMySqlStart)}: No MySQL service found, skipping wait");
                return;
            }

            if (ServiceUtility.GetServiceStartMode(mysqlServiceName) == ServiceUtility.ServiceStartMode.Automatic)
            {
                _logger.Debug($"KeyManagementService.{nameof(WaitForMySqlStart)}: Waiting for MySQL service to start...");
                ServiceUtility.WaitForServiceStatus(mysqlService, ServiceControllerStatus.Running);

                if (ServiceUtility.IsServiceRunning(mysqlService))
                {
                    _logger.Debug($"KeyManagementService.{nameof(WaitForMySqlStart)}: MySQL service started");
                }
                else
                {
                    _logger.Warning($"KeyManagementService.{nameof(WaitForMySqlStart)}: MySQL service did not start");
                }
            }
            else
            {
                _logger.Debug($"KeyManagementService.{nameof(WaitForMySqlStart)}: MySQL is not set for automatic start");
            }
        }

        /// <summary>
        /// Most services are built right away and registered as instances. The registry service is
        /// registered through a delegate, so _globals.objWrap.Connection is read only when that
        /// service is first resolved, not at registration time.
        /// </summary>
        private Container RegisterDependencies()
        {
            var cnt = new Container();

            cnt.RegisterInstance(_globals);
            cnt.RegisterInstance<IGlobalEngine>(_globals.objEngine);
            cnt.RegisterInstance(_logger);

            // register config provider
            cnt.RegisterInstance(_configProvider);

            // register data connection factory
            IDataConnectionFactory dataConnFactory = GetDataConnectionFactory(_configProvider);
            cnt.RegisterInstance(dataConnFactory);

            // register filesystem factory
            IFileSystemFactory fsFactory = GetFilesystemFactory(_configProvider, _logger);
            cnt.RegisterInstance(fsFactory);

            // register email notification service
            IEmailNotificationService notificationService = GetNotificationService(_configProvider, _logger);
            cnt.RegisterInstance(notificationService);

            // register Encrypted Database Fields Service
            IEncryptedDatabaseFieldsService encryptedDatabaseFieldsService = GetEncryptedDatabaseFieldsService(_logger);
            cnt.RegisterInstance(encryptedDatabaseFieldsService);

            // register registry service
            cnt.RegisterSingleton<IRegistryService>(() => GetRegistryService(_configProvider, _globals.objWrap.Connection, _logger));

            cnt.RegisterSingleton<IOrgKeyProvider, OrgKeyRegistryProvider>();
            // The file system is created once from the registered factory, on first resolution.
            cnt.RegisterSingleton<IFileSystem>(() => cnt.GetInstance<IFileSystemFactory>().Create());
            cnt.RegisterSingleton<IDateTimeProvider, DefaultDateTimeProvider>();
            cnt.RegisterSingleton<ITimerProvider, DefaultTimerProvider>();
            cnt.RegisterSingleton<IRotationSchedulerFactory, RotationSchedulerFactory>();
            cnt.RegisterSingleton<IEstimatorFactory, EstimatorFactory>();
            cnt.RegisterSingleton<IRotationActionFactory, RotationActionFactory>();
            cnt.RegisterSingleton<IStateManager, StateManager>();

            // Singleton registrations are resolved through constructor injection from the
            // registrations above.
            cnt.RegisterSingleton<IKeyRotationService, KeyRotationService>();
            cnt.RegisterSingleton<KeyManagementApi.Iface, KeyManagementApiHandler>();

            // Registered as a concrete type, so DoStartup resolves it directly by class.
            cnt.RegisterSingleton<KeyManagementApiServer>();

            return cnt;
        }

        private static IRegistryService GetRegistryService(IConfigurationProvider configProvider, ValvoVex.DMZ.Application.Contracts.Infrastructure.Data.IDataConnection dataConnection, ILogger logger)
        {
            var webfarmSettings = configProvider.GetConfiguration<WebfarmSettings>();
            return new AuditingRegistryService(logger, dataConnection, webfarmSettings);
        }

        /// <summary>
        /// Uses Azure blob storage only when the Azure settings exist and are enabled; missing
        /// settings fall back to the local file system.
        /// </summary>
        private static IFileSystemFactory GetFilesystemFactory(IConfigurationProvider configProvider, ILogger logger)
        {
            var azureSettings = configProvider.GetConfiguration<AzureBlobSettings>();
            if (azureSettings != null && azureSettings.IsEnabled)
            {
                return new AzureFileSystemFactory(logger, configProvider);
            }
            else
            {
                return new LocalFileSystemFactory(logger, configProvider);
            }
        }

        private static IDataConnectionFactory GetDataConnectionFactory(IConfigurationProvider configProvider)
        {
            return new DbConnFactory(
                settings: configProvider.GetConfiguration<DatabaseSettings>());
        }

        /// <summary>
        /// The notification service is initialized with the email settings before it is registered,
        /// so every consumer receives a ready instance.
        /// </summary>
        private static IEmailNotificationService GetNotificationService(IConfigurationProvider configProvider, ILogger logger)
        {
            var notificationServiceFactory = new SmtpNotificationServiceFactory();
            var emailNotificationSettings = configProvider.GetConfiguration<EmailNotificationSettings>();
            var notificationService = notificationServiceFactory.GetService(logger);
            notificationService.Initialize(emailNotificationSettings);
            return notificationService;
        }

        /// <summary>
        /// Built from the system-wide and per-organization encrypted field lists.
        /// </summary>
        private static IEncryptedDatabaseFieldsService GetEncryptedDatabaseFieldsService(ILogger logger)
        {
            return new EncryptedDatabaseFieldsService(logger,
                EncryptedDatabaseFields.SystemOrgFields, EncryptedDatabaseFields.ByOrgFields);
        }

        /// <summary>
        /// Runs the server on a separate task. Any exception is logged and rethrown so the task
        /// faults, and the continuation then calls Environment.FailFast, which ends the process at
        /// once with that exception and without running finally blocks.
        /// </summary>
        private void StartKeyManagementApiServer()
        {
            Task keyManagementApiServerTask = Task.Run(() =>
            {
                try
                {
                    var settings = _configProvider.GetConfiguration<KeyManagementServiceSettings>();
                    _apiServer.Start(settings.ApiServerPort);
                }
                catch (Exception ex)
                {
                    _logger.Exception(nameof(StartKeyManagementApiServer), ex);
                    throw;
                }
            });

            keyManagementApiServerTask
                    .ContinueWith(
                        task =>
                        {
                            // Runs only on fault, and synchronously on the thread that completed
                            // the task.
                            Environment.FailFast("KeyManagementApiServer threw an exception and the service will now be terminated", task.Exception);
                        },
                        TaskContinuationOptions.OnlyOnFaulted | TaskContinuationOptions.NotOnCanceled | TaskContinuationOptions.ExecuteSynchronously
                    );
        }
    }
}
