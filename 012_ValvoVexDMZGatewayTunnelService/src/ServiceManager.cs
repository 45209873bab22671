/*
 * Keeps SSH port-forwarding tunnels to the gateway hosts alive and sends email alerts when the
 * link goes down or comes back. The connector reports state changes through an event. An Error
 * state starts a periodic timer that calls ReestablishTunnels until a Started state stops it
 * again. If the gateway is unlicensed or disabled, the constructor stops early and leaves the
 * connector null, and Start and Stop then do nothing. Alert emails come in pairs: a restored
 * notice is sent only after a down notice.
 */
using System;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.DMZ.GatewayTunnelService.Properties;
using ValvoVex.Licensing;
using ValvoVex.Net.Mail;
using ValvoVex.Net.Ssh.GatewayTunnel;

namespace ValvoVex.DMZ.GatewayTunnelService
{
    public class ServiceManager
    {
        public const string SERVICE_NAME = "GatewayTunnelService";
        public const string SERVICE_DISPLAY_NAME = "ValvoVex Transfer Gateway Tunnel Service";
        public const string SERVICE_DESCRIPTION = "Manages SSH port forwarding tunnels between ValvoVex Transfer and ValvoVex Gateway";

        /// <summary>
        /// A zero delay makes the first retry run as soon as the timer starts; later retries come
        /// every 30 seconds.
        /// </summary>
        private const int RESET_ATTEMPT_DELAY_SECONDS = 0;
        private const int RESET_ATTEMPT_PERIOD_SECONDS = 30;

        private enum ServiceState
        {
            Starting,
            Started,
            Stopping,
            Stopped
        }

        private readonly string _hostname;
        private readonly ILicDecoder _licenseDecoder;
        private readonly ILogger _logger;
        private readonly IConfigurationProvider _configProvider;
        private readonly GatewaySettings _gatewaySettings;
        private readonly IGatewayTunnelConnector _connector;
        private readonly IEmailNotificationService _notificationService;

        private readonly ITimer _reestablishTimer;
        private int _retryCounter;
        /// <summary>
        /// Guards against a timer tick overlapping a retry that is still running.
        /// </summary>
        private bool _reestablishing;
        private ServiceState _serviceState = ServiceState.Stopped;
        /// <summary>
        /// Set when the down email goes out and cleared when the restored email goes out, so each
        /// outage gives at most one email of each kind.
        /// </summary>
        private bool _errorEmailSent;

        private Task _startupTask;
        private CancellationTokenSource _startupCancelTokenSource;

        public ServiceManager(ILicDecoder licenseDecoder, ILogger logger, IConfigurationProvider configProvider, ITimerProvider timerProvider,
            IGatewayTunnelConnectorFactory connectorFactory, IEmailNotificationServiceFactory notificationFactory)
        {
            _hostname = Dns.GetHostName();

            _licenseDecoder = licenseDecoder;
            _logger = logger;

            _configProvider = configProvider;
            _gatewaySettings = configProvider.GetConfiguration<GatewaySettings>();
            var notificationSettings = configProvider.GetConfiguration<EmailNotificationSettings>();

            _logger.Info($"{nameof(ServiceManager)}: Initializing Gateway Tunnel Service version 13.0.3.41");

            // Returning here leaves _connector, _notificationService and _reestablishTimer null;
            // every later use is reached only through the null check in Start and Stop or through
            // connector events.
            if (!IsGatewayLicensed())
            {
                _logger.Info($"{nameof(ServiceManager)}: Gateway is not licensed");
                return;
            }

            if (!_gatewaySettings.Enabled)
            {
                _logger.Info($"{nameof(ServiceManager)}: Gateway is not enabled");
                return;
            }

            _connector = connectorFactory.GetConnector(_logger);
            _connector.StateChanged += HandleConnectorStateChange;
            _connector.NewHostKeyAccepted += HandleNewHostKeyAccepted;
            _connector.Initialize(_gatewaySettings);

            _notificationService = notificationFactory.GetService(_logger);
            _notificationService.Initialize(notificationSettings);

            // Only creates the timer; it does not run until StartReestablishTimer calls Start.
            _reestablishTimer = timerProvider.CreateTimer(ReestablishTunnels, TimeSpan.FromSeconds(RESET_ATTEMPT_DELAY_SECONDS), TimeSpan.FromSeconds(RESET_ATTEMPT_PERIOD_SECONDS));
        }

        public void Start()
        {
            if (_connector == null) return;

            const string LOG_PREFIX = nameof(ServiceManager) + ".Start";

            _serviceState = ServiceState.Starting;
            _logger.Info(LOG_PREFIX + ": Service starting");
            
            _startupCancelTokenSource = new CancellationTokenSource();
            // Stores the open-tunnels task without awaiting it, so the state becomes Started while
            // the tunnels may still be opening.
            _startupTask = _connector.OpenTunnelsAsync(_startupCancelTokenSource.Token);

            _logger.Info(LOG_PREFIX + ": Service started");
            _serviceState = ServiceState.Started;
        }

        public void Stop()
        {
            if (_connector == null) return;

            const string LOG_PREFIX = nameof(ServiceManager) + ".Stop";

            _serviceState = ServiceState.Stopping;
            _logger.Info(LOG_PREFIX + ": Service stopping");

            EndReestablishTimer();

            // Cancels and waits for any unfinished startup opening before closing tunnels, so
            // CloseTunnels does not race with it.
            _startupCancelTokenSource?.Cancel();
            _startupTask?.Wait();
            _startupCancelTokenSource?.Dispose();

            _connector.CloseTunnels();

            _logger.Info(LOG_PREFIX + ": Service stopped");
            _serviceState = ServiceState.Stopped;
        }

        private void ReestablishTunnels()
        {
            if (_reestablishing)
            {
                _logger.Debug($"{nameof(ServiceManager)}.{nameof(ReestablishTunnels)}: Skipping reestablish tunnels logic because it's already running.  Currently on try #{_retryCounter}");
                return;
            }

            // Ticks that arrive while the service is starting or stopping are ignored.
            if (_serviceState != ServiceState.Started) return;

            _reestablishing = true;

            _retryCounter++;
            _logger.Info($"{nameof(ServiceManager)}.{nameof(ReestablishTunnels)}: Attempting to reestablish tunnels (try #{_retryCounter})");
            _connector.ReestablishTunnels();

            // The down email waits for the second consecutive failed retry. With delay 0 and
            // period 30, an outage that lasts about 30 seconds past the first attempt triggers it.
            // It does not repeat on try #3 or later.
            if (_connector.State == ConnectorState.Error && _retryCounter == 2)
            {
                SendConnectionDownNotification();
            }

            _reestablishing = false;
        }

        #region Events

        private void HandleConnectorStateChange(object sender, ConnectorStateChangeEventArgs e)
        {
            switch (e.NewState)
            {
                // Stops retrying on success. The restored email is sent only if a down email went
                // out.
                case ConnectorState.Started:
                    _logger.Info($"{nameof(ServiceManager)}: Tunnels established. {e.PreviousState} -> {nameof(ConnectorState.Started)}");
                    EndReestablishTimer();
                    SendConnectionRestoredNotification();
                    break;
                case ConnectorState.Error:
                    // Only the transition into Error starts the timer and resets the retry count.
                    // Repeated Error reports during retries leave the counter running.
                    if (e.PreviousState != ConnectorState.Error)
                    {
                        _logger.Error($"{nameof(ServiceManager)}: Connector is now in an error state, attempting to reestablish tunnels...");
                        StartReestablishTimer();
                    }
                    else
                    {
                        _logger.Debug($"{nameof(ServiceManager)}: Connector state now {e.NewState}");
                    }
                    break;
                default:
                    _logger.Debug($"{nameof(ServiceManager)}: Connector state now {e.NewState}");
                    break;
            }
        }

        private void HandleNewHostKeyAccepted(object sender, NewHostKeyAcceptedEventArgs e)
        {
            // Matches the reported host case-insensitively against the configured hosts; an
            // unknown host saves nothing.
            var host = _gatewaySettings.GatewayHosts.FirstOrDefault(h => h.HostName.Equals(e.Host, StringComparison.InvariantCultureIgnoreCase));

            if (host != null)
            {
                _logger.Info($"{nameof(ServiceManager)}: Saving new host key fingerprint for host {host.HostName} ({e.NewHostKeyFingerprint})");
                host.HostKeyFingerprint = e.NewHostKeyFingerprint;

                // Writes the whole shared settings object back, including the updated fingerprint.
                _configProvider.SetConfiguration(_gatewaySettings);
            }
        }

        #endregion

        private void StartReestablishTimer()
        {
            // An Error reported while the state is still Starting starts no retries.
            if (_serviceState != ServiceState.Started) return;

            _retryCounter = 0;
            _reestablishTimer.Start();
        }

        private void EndReestablishTimer()
        {
            _reestablishTimer.Stop();
            // Clears the guard so a later outage can retry, even if a retry was interrupted.
            _reestablishing = false;
        }

        private bool IsGatewayLicensed()
        {
            int daysLeft = 0, uses = 0;
            bool limited = false;
            string message = "";

            // The ref outputs are filled by the decoder but ignored; only the result code decides
            // licensing.
            var result = _licenseDecoder.CheckFeature(LicenseConst.FID_GATEWAY, ref daysLeft, ref uses, ref limited, ref message);

            return result == LicenseConst.FEATURE_RESULT_ALLOW;
        }

        private void SendConnectionDownNotification()
        {
            if (_errorEmailSent) return;

            var subject = Resources.notificationsubject_connectiondown;
            // The resource body is a format string that receives this machine's host name.
            var body = string.Format(Resources.notificationbody_connectiondown, _hostname);

            _notificationService.SendAlertNotificationMessage(subject, body);
            _errorEmailSent = true;
        }

        private void SendConnectionRestoredNotification()
        {
            if (!_errorEmailSent) return;

            var subject = Resources.notificationsubject_connectionup;
            var body = string.Format(Resources.notificationbody_connectionup, _hostname);

            _notificationService.SendAlertNotificationMessage(subject, body);
            _errorEmailSent = false;
        }
    }
}
