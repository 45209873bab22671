using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Core.Win32;
using ValvoVex.DMZ.Crosscutting.Contracts;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.Licensing;
using ValvoVex.Net.Mail;
using ValvoVex.Net.Ssh.GatewayTunnel;
using ValvoVex.Net.Ssh.GatewayTunnel.IPWorksSSH;
using Xunit;

namespace ValvoVex.DMZ.GatewayTunnelService.Tests
{
    /// <summary>
    /// The gateway is a one-connection OpenSSH server (sshd -d) on 127.0.0.1:22222 that each test
    /// starts and kills itself, from the config setup.sh writes; alerts go to the SMTP sink on 2526.
    /// </summary>
    public class ServiceManagerTests
    {
        private const string Dir = "/tmp/vvgatewaytest";
        private const int GatewaySshPort = 22222;
        private const int GatewayForwardedPort = 22283;

        private class ListLogger : ILogger
        {
            public readonly List<string> Lines = new List<string>();
            public LogLev Level { get; set; } = LogLev.AllDebug;
            public void LogMessage(LogLev level, string message) { lock (Lines) Lines.Add(message); }
        }

        /// <summary>The test's own licence stand-in: the gateway feature is licensed.</summary>
        private class GatewayLicence : ILicDecoder
        {
            public string ErrorCodeToDesc(int errCode) => errCode.ToString();
            public int CheckFeature(int feature, ref int limit, ref int daysLeft, ref bool production, ref string serial) => feature == 13 ? 0 : 1;
            public int CheckFeature(int feature, ref int limit, ref int daysLeft) => feature == 13 ? 0 : 1;
        }

        private class Settings : IConfigurationProvider
        {
            public readonly GatewaySettings Gateway = new GatewaySettings
            {
                Enabled = true,
                GatewayHosts = new[] { new GatewayHostSettings { HostName = "127.0.0.1" } },
                GatewaySshPort = GatewaySshPort,
                GatewaySshPrivateKey = File.ReadAllText(Dir + "/client_key"),
                SshPortForward = new GatewayForwardedPortSettings { Enabled = true, RemotePort = GatewayForwardedPort, LocalPort = 22221 },
            };
            public int Saved;
            public T GetConfiguration<T>() where T : class
            {
                if (typeof(T) == typeof(GatewaySettings)) return Gateway as T;
                return new EmailNotificationSettings
                {
                    SmtpServer = "127.0.0.1", SmtpPort = 2526, SmtpConnectionTimeoutSeconds = 10,
                    AlertNotificationToAddress = "admin@example.test", AlertNotificationFromAddress = "gateway@example.test"
                } as T;
            }
            public void SetConfiguration<T>(T newConfiguration) where T : class { Saved++; }
        }

        /// <summary>Hands the retry timer to the test, which runs its ticks by hand.</summary>
        private class ManualTimers : ITimerProvider, ITimer
        {
            public Action Tick;
            public bool Running;
            public ITimer CreateTimer(Action action, TimeSpan dueTime) { Tick = action; return this; }
            public ITimer CreateTimer(Action action, TimeSpan dueTime, TimeSpan period) { Tick = action; return this; }
            public IStopwatch CreateStopwatch() => throw new NotSupportedException();
            public ISleeper CreateSleeper() => throw new NotSupportedException();
            public void Start() { Running = true; }
            public bool IsRunning() => Running;
            public void Stop() { Running = false; }
        }

        private class CountingFactory : IGatewayTunnelConnectorFactory
        {
            public int Calls;
            public IGatewayTunnelConnector GetConnector(ILogger logger) { Calls++; return new IPWorksSSHGatewayTunnelConnectorFactory().GetConnector(logger); }
        }

        private static Process StartGateway()
        {
            // In its own process group, so that the session process it forks goes down with it.
            var sshd = Process.Start(new ProcessStartInfo("/usr/bin/setsid", $"/usr/sbin/sshd -d -f {Dir}/sshd_config -p {GatewaySshPort} -o PidFile={Dir}/sshd-d.pid")
            {
                UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true
            });
            // sshd -d serves one connection only, so it is watched for listening, not probed.
            bool listening = false;
            sshd.ErrorDataReceived += (s, e) => { if (e.Data != null && e.Data.Contains("Server listening")) listening = true; };
            sshd.BeginErrorReadLine();
            Assert.True(WaitFor(() => listening), "sshd -d did not start");
            return sshd;
        }

        private static void StopGateway(Process sshd)
        {
            if (sshd.HasExited) return;
            Process.Start("/bin/kill", "-KILL -- -" + sshd.Id).WaitForExit();
            sshd.WaitForExit(5000);
        }

        private static bool CanConnect(int port)
        {
            try { using (new TcpClient("127.0.0.1", port)) return true; }
            catch (SocketException) { return false; }
        }

        private static bool WaitFor(Func<bool> condition)
        {
            for (int i = 0; i < 100; i++)
            {
                if (condition()) return true;
                Thread.Sleep(100);
            }
            return false;
        }

        private static string MailSince(long offset)
        {
            using (var stream = new FileStream(Dir + "/smtp.log", FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                stream.Seek(offset, SeekOrigin.Begin);
                return new StreamReader(stream).ReadToEnd();
            }
        }

        [Fact]
        public void LostTunnelIsRetriedAlertedOnSecondTryAndRestored()
        {
            long mailOffset = new FileInfo(Dir + "/smtp.log").Length;
            var settings = new Settings();
            var timers = new ManualTimers();
            var manager = new ServiceManager(new GatewayLicence(), new ListLogger(), settings, timers,
                new IPWorksSSHGatewayTunnelConnectorFactory(), new SmtpNotificationServiceFactory());
            var gateway = StartGateway();
            try
            {
                manager.Start();
                Assert.True(WaitFor(() => settings.Saved == 1), "new host key not saved");
                Assert.NotNull(settings.Gateway.GatewayHosts[0].HostKeyFingerprint);
                // The gateway's forwarded port leads back to a local port (here the first sshd).
                Assert.True(WaitFor(() => CanConnect(GatewayForwardedPort)), "tunnel not open");

                StopGateway(gateway);
                Assert.True(WaitFor(() => timers.Running), "retry timer not started after the tunnel went down");

                timers.Tick();
                Thread.Sleep(500);
                Assert.DoesNotContain("connection down", MailSince(mailOffset));
                timers.Tick();
                Assert.True(WaitFor(() => MailSince(mailOffset).Contains("ValvoVex Gateway connection down")), "no down alert on the second try");

                gateway = StartGateway();
                timers.Tick();
                Assert.False(timers.Running);
                Assert.True(WaitFor(() => MailSince(mailOffset).Contains("ValvoVex Gateway connection restored")), "no restored alert");
                Assert.True(WaitFor(() => CanConnect(GatewayForwardedPort)), "tunnel not reopened");
            }
            finally
            {
                manager.Stop();
                StopGateway(gateway);
            }
        }

        [Fact]
        public void WithoutLicenceNoTunnelIsOpened()
        {
            var logger = new ListLogger();
            var decoder = new LicenseKeyDecoder();
            decoder.LoadKey("", 1);
            var factory = new CountingFactory();
            var manager = new ServiceManager(decoder, logger, new Settings(), new ManualTimers(), factory, new SmtpNotificationServiceFactory());

            manager.Start();
            manager.Stop();

            Assert.Equal(0, factory.Calls);
            Assert.Contains(logger.Lines, l => l.Contains("Gateway is not licensed"));
        }
    }
}
