/*
 * Hosts the key management service as a Windows service. The constructor creates a file logger,
 * initializes the shared globals with it and installs it as the static LogUtility logger. OnStart
 * then builds a ServiceManager from those globals and starts it, and OnStop stops it. A startup
 * failure is logged and rethrown, so ServiceBase reports the start as failed instead of leaving
 * the service running without a manager.
 */
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using System;
using System.ServiceProcess;

namespace ValvoVex.DMZ.KeyManagementService
{
    public class KeyManagementService : ServiceBase
    {
        private readonly SILGlobals _globals;
        private readonly ILogger _logger;
        private ServiceManager _serviceManager;
        private System.ComponentModel.IContainer components;

        public KeyManagementService()
        {
            InitializeComponent();
            var logger = new FileLogger("KeyManagementService");
            _globals = new SILGlobals();
            _globals.InitGlobals(logger);
            LogUtility.Logger = logger;
            _logger = logger;
        }

        protected override void OnStart(string[] args)
        {
            _logger.Debug($"{nameof(KeyManagementService)}.{nameof(OnStart)}: Starting service manager...");
            try
            {
                _serviceManager = new ServiceManager(_globals, _logger);
                _serviceManager.Start();
            }
            catch (Exception e)
            {
                _logger.Exception($"{nameof(KeyManagementService)}", e);
                throw;
            }
            _logger.Debug($"{nameof(KeyManagementService)}.{nameof(OnStart)}: Started");
        }

        protected override void OnStop()
        {
            _logger.Debug($"{nameof(KeyManagementService)}.{nameof(OnStop)}: Stopping service manager...");
            _serviceManager.Stop();
            _logger.Debug($"{nameof(KeyManagementService)}.{nameof(OnStop)}: Stopped");
        }

        /// <summary>
        /// This is the standard component disposal pattern: the component container is disposed
        /// only when Dispose is called explicitly, not from a finalizer.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the component container and sets ServiceName, the name by which the service
        /// control manager identifies this service.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            ServiceName = "ValvoVex Transfer Key Management Service";
        }
    }
}
