/*
 * Runs a Windows service that builds a ServiceManager from a license decoder chosen by a registry
 * setting, a file logger, default configuration and timer providers, an SSH tunnel connector
 * factory and an SMTP notification factory. OnStart and OnStop pass straight through to that
 * manager.
 */
using System;
using System.ComponentModel;
using System.ServiceProcess;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.Licensing;
using ValvoVex.Net.Mail;
using ValvoVex.Net.Ssh.GatewayTunnel.IPWorksSSH;

namespace ValvoVex.DMZ.GatewayTunnelService
{
    public class GatewayTunnelService : ServiceBase
    {
        /// <summary>
        /// Set only in the constructor, and OnStart and OnStop depend on it being present.
        /// </summary>
        private readonly ServiceManager _serviceManager;
        private IContainer components;

        public GatewayTunnelService()
        {
            InitializeComponent();

            var licDecoder = GetLicenseDecoder();
            var logger = new FileLogger("GatewayTunnelService");
            var configProvider = new DefaultConfigurationProvider();
            var timerProvider = new DefaultTimerProvider();
            var connectorFactory = new IPWorksSSHGatewayTunnelConnectorFactory();
            var notificationFactory = new SmtpNotificationServiceFactory();

            // Only ServiceManager construction is wrapped here: its exception is logged under the
            // service name and rethrown, so creating the service still fails.
            try
            {
                _serviceManager = new ServiceManager(licDecoder, logger, configProvider, timerProvider, connectorFactory, notificationFactory);
            }
            catch (Exception ex)
            {
                logger.Exception("GatewayTunnelService", ex);
                throw;
            }
        }

        protected override void OnStart(string[] args)
        {
            _serviceManager.Start();
        }

        protected override void OnStop()
        {
            _serviceManager.Stop();
        }

        private static ILicDecoder GetLicenseDecoder()
        {
            // The LicenseType registry value picks the decoder: 1 loads a key string, 2 loads a
            // license file, and any other value throws NotSupportedException, which makes service
            // construction fail.
            var licType = RegUtility.GetSILRegIntValue("LicenseType", 1);

            switch (licType)
            {
                case 1:
                    var decoder = new LicenseKeyDecoder();
                    decoder.LoadKey(RegUtility.GetSILRegValue("LicenseKey"), 1);

                    return decoder;
                case 2:
                    var fileDecoder = new LicenseFileDecoder();
                    fileDecoder.LoadFile(RegUtility.GetSILRegValue("LicenseFile"));

                    return fileDecoder;
                default:
                    throw new NotSupportedException($"License type {licType} is not supported");
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();

            base.Dispose(disposing);
        }

        /// <summary>
        /// The service name comes from the manager's display-name constant.
        /// </summary>
        private void InitializeComponent()
        {
            ServiceName = ServiceManager.SERVICE_DISPLAY_NAME;
        }
    }
}
