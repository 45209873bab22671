/*
 * Controls the transfer status server's lifetime. OnStart reads registry settings, creates perf
 * counters, builds a SimpleInjector container, configures AutoMapper and initializes the transfers
 * manager. It then launches the update and reporting Thrift servers, each on its own task. The
 * order matters: the node number read from settings picks which transfers manager is registered,
 * and the perf counter field must be set before the container is verified. The server fields are
 * assigned inside the tasks, so OnStop can run while they are still null.
 */
using Thrift.Server;
using AutoMapper;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Contracts;
using ValvoVex.XferStatusServer.StatusApi;
using SimpleInjector;
using System;
using System.ServiceProcess;
using System.Threading.Tasks;

namespace ValvoVex.DMZ.XferStatusServer
{
    public sealed class ServiceManager
    {
        public const string SERVICE_NAME = "XferStatusService";
        public const string SERVICE_DISPLAY_NAME = "ValvoVexXferStatusServer";
        public const string SERVICE_DESCRIPTION = "Collects and reports data about active file transfers";

        /// <summary>
        /// Registry value name for the DB update interval. It is passed to the transfers manager in
        /// milliseconds, 2000 when absent or unparsable.
        /// </summary>
        private const string DB_UPDATE_INTERVAL_MS_VALUE = "XferStatusModuleToServerUpdateMS";
        private const int DB_UPDATE_INTERVAL_DEFAULT_MS = 2000;

        /// <summary>
        /// Seconds without an update before a transfer counts as stalled, and below, seconds before
        /// a stalled one counts as failed. Both are converted to ticks in InitTransfersManager.
        /// </summary>
        private const string XFERSTATUS_IS_STALLED_SECS_VALUE = "XferStatusIsStalledSecs";
        private const int XFER_STALLED_THRESHOLD_SECS = 30;

        private const string XFERSTATUS_STALLED_TO_FAILED_SECS_VALUE = "XferStatusStalledToFailedSecs";
        private const int XFER_STALLED_TO_FAILED_THRESHOLD_SECS = 60;

        private readonly IApplicationLogger _logger;
        private PerfCounters.PerfCtrs _perfCounters;

        private int _updateApiPort;
        private int _reportingApiPort;
        private int _nodeNum;
        private int _dbUpdateInterval;

        private StatusUpdateAPIServer _statusUpdateApiServer;
        private StatusReportingAPIServer _statusReportingApiServer;
        private int _stalledEntryAgeSecs;
        private int _stalledToFailedAgeSecs;

        public ServiceManager()
        {
            _logger = new FileLogger("DMZ_XferStatusServer");
            _logger.Info("ServiceManager.ctor");
        }

        public void Initialize()
        {
            _logger.Info("ServiceManager.Init");
        }

        public void OnStart()
        {
            try
            {
                _logger.Info("ServiceManager.OnStart");
                // Must come first: RegisterDependencies reads _nodeNum to choose the manager, and
                // the ports and thresholds are used later in this method.
                ReadSettings();

                // Created before the container because the IPerfCtrs registration returns this
                // field, and Verify resolves it while the container is built.
                _perfCounters = new PerfCounters.PerfCtrs(new Infrastructure.DefaultClock(), _logger);

                Container container = RegisterDependencies();
                ConfigureAutoMapper();

                // Runs synchronously, so the manager is initialized before either API server
                // starts accepting calls.
                InitTransfersManager(container);
                StartStatusUpdateAPIServer(container);
                StartStatusReportingAPIServer(container);
            }
            catch (Exception ex)
            {
                _logger.Error("Failed starting ServiceManager.");
                _logger.Exception("OnStart", ex);
                // Rethrown after logging, so the service start itself fails.
                throw;
            }
        }

        public void OnStop()
        {
            try
            {
                _logger.Info("ServiceManager.OnStop");
                // Null-conditional because each server is assigned on its background task. If that
                // task has not reached the assignment yet, that server is simply not stopped.
                _statusUpdateApiServer?.Stop();
                _statusReportingApiServer?.Stop();
            }
            catch (Exception ex)
            {
                _logger.Error("Failed stopping ServiceManager.");
                _logger.Exception("OnStop", ex);
                throw;
            }
        }

        /// <summary>
        /// Mapper.Initialize sets AutoMapper's static global configuration. The self-map allows
        /// XferStatusDto to be copied into a new XferStatusDto.
        /// </summary>
        public static void ConfigureAutoMapper()
        {
            Mapper.Initialize(config =>
            {
                config.CreateMap<XferStatusDto, XferStatusDto>();
                MapThriftStatusToXferStatusDto(config);
            });
        }

        /// <summary>
        /// TimeStarted travels over Thrift as a long and is decoded with DateTime.FromBinary. A
        /// TotalBytes of -1 becomes null, so -1 maps to null and 1048576 maps to 1048576.
        /// </summary>
        private static void MapThriftStatusToXferStatusDto(IMapperConfigurationExpression config)
        {
            config.CreateMap<XferStatusThrift, XferStatusDto>()
                .ForMember(f => f.TimeStarted, m => m.MapFrom(t => DateTime.FromBinary(t.TimeStarted)))
                .ForMember(f => f.TotalBytes, m => m.MapFrom(t => t.TotalBytes == -1 ? null : (long?)t.TotalBytes));
        }

        /// <summary>
        /// The thresholds are multiplied by TicksPerSecond (10,000,000), so the default 30 s
        /// becomes 300,000,000 ticks. The DB interval is passed unconverted, in milliseconds.
        /// </summary>
        private void InitTransfersManager(Container container)
        {
            container.GetInstance<ITransfersManager>().Init(_nodeNum, _dbUpdateInterval,
                _stalledEntryAgeSecs * TimeSpan.TicksPerSecond,
                _stalledToFailedAgeSecs * TimeSpan.TicksPerSecond);
        }

        /// <summary>
        /// Start blocks inside Serve, so it runs on a separate task. Any exception is logged and
        /// rethrown, which faults the task, and FailFastOnException then terminates the whole
        /// process.
        /// </summary>
        private void StartStatusUpdateAPIServer(Container container)
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    _statusUpdateApiServer = container.GetInstance<StatusUpdateAPIServer>();
                    _statusUpdateApiServer.Start(_updateApiPort);
                }
                catch (Exception ex)
                {
                    _logger.Error("StatusUpdateAPIServer threw an exception and XferStatusServer will be terminated");
                    _logger.Exception("StartStatusUpdateAPIServer", ex);
                    throw;
                }
            }).FailFastOnException("StatusUpdateAPIServer threw an exception and XferStatusServer will be terminated");
        }

        /// <summary>
        /// Same pattern as the update server. A failure in either server kills the process, not
        /// just that listener.
        /// </summary>
        private void StartStatusReportingAPIServer(Container container)
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    _statusReportingApiServer = container.GetInstance<StatusReportingAPIServer>();
                    _statusReportingApiServer.Start(_reportingApiPort);
                }
                catch (Exception ex)
                {
                    _logger.Error("StatusReportingAPIServer threw an exception and XferStatusServer will be terminated");
                    _logger.Exception("StartStatusReportingAPIServer", ex);
                    throw;
                }
            }).FailFastOnException("StatusReportingAPIServer threw an exception and XferStatusServer will be terminated");
        }

        /// <summary>
        /// Builds the container that the API servers and their handlers are resolved from.
        /// SimpleInjector's Verify creates the registered instances, so a broken registration
        /// throws here and OnStart fails.
        /// </summary>
        private Container RegisterDependencies()
        {
            var container = new Container();

            container.RegisterInstance<IApplicationLogger>(_logger);
            container.RegisterInstance<ILogger>(_logger);
            
            // register for taking advantage of legacy logging subsystem code we know works..
            container.Register<SILGlobals>(() => GetGlobals());
            // SILGlobals uses SimpleInjector's default transient lifestyle, so each resolution
            // runs GetGlobals again. The SILDBWrap singleton keeps the objWrap of the first
            // instance that was resolved.
            container.RegisterSingleton<SILDBWrap>(() => container.GetInstance<SILGlobals>().objWrap);

            container.RegisterSingleton<Infrastructure.IClock, Infrastructure.DefaultClock>();
            // The lambda reads _perfCounters when it is resolved, not when it is registered.
            container.RegisterSingleton<Infrastructure.IPerfCtrs>(() => _perfCounters);

            // A positive node number selects the web farm manager. Zero or a negative number
            // selects the standalone one.
            if (IsWebFarmNode())
            {
                container.RegisterSingleton<ITransfersManager, WebFarmTransfersManager>();
            }
            else
            {
                container.RegisterSingleton<ITransfersManager, TransfersManager>();
            }

            container.RegisterSingleton<IXferStatusDao, XferStatusDao>();

            container.RegisterSingleton<XferStatusUpdateAPI.Iface, Handlers.XferStatusUpdateApiHandler>();
            container.RegisterSingleton<XferStatusReportingAPI.Iface, Handlers.XferReportingApiHandler>();
            container.Verify();

            return container;
        }

        private SILGlobals GetGlobals()
        {
            var globals = new SILGlobals();
            globals.InitGlobals(_logger);
            globals.InitVariables(true);
            globals.GetOrgID(""); // populate cache if it's not already ready
            return globals;
        }

        private void ReadSettings()
        {
            // Defaults are 3491 for updates and 3492 for reporting. Both servers bind only to
            // loopback.
            _updateApiPort = GetRegistryValue("XferStatusServerUpdateAPIPort", 3491);
            _reportingApiPort = GetRegistryValue("XferStatusServerReportingAPIPort", 3492);
            _dbUpdateInterval = GetRegistryValue(DB_UPDATE_INTERVAL_MS_VALUE, DB_UPDATE_INTERVAL_DEFAULT_MS);
            _stalledEntryAgeSecs = GetRegistryValue(XFERSTATUS_IS_STALLED_SECS_VALUE, XFER_STALLED_THRESHOLD_SECS);
            _stalledToFailedAgeSecs = GetRegistryValue(XFERSTATUS_STALLED_TO_FAILED_SECS_VALUE, XFER_STALLED_TO_FAILED_THRESHOLD_SECS);
            _nodeNum = GetNodeNumber();
        }

        private bool IsWebFarmNode()
        {
            return _nodeNum > 0;
        }

        private int GetNodeNumber()
        {
            return SystemSettings.NodeID;
        }

        /// <summary>
        /// Passes the default as a string to the registry helper and parses the result. A stored
        /// value such as "abc" that isn't an integer falls back to defaultValue.
        /// </summary>
        private int GetRegistryValue(string key, int defaultValue)
        {
            string value = RegUtility.GetSILRegValueDef(key, defaultValue.ToString());

            if (!int.TryParse(value, out int intValue))
            {
                intValue = defaultValue;
            }

            return intValue;
        }
    }
}
