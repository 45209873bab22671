using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.Crosscutting.Contracts.Settings;
using ValvoVex.Net.Icap;
using ValvoVex.Net.Mail;
using ValvoVex.Net.Syslog;
using Xunit;

namespace ValvoVex.Net.Tests
{
    // Needs the hosts that setup.sh starts on loopback: c-icap (echo service) on 1344, an SMTP sink
    // on 2525 writing to smtp.log, rsyslogd on UDP 5514 writing to syslog.log and on TLS 16514
    // (self-signed certificate) writing to syslog-tls.log.
    public class NetTests
    {
        private const string Host = "127.0.0.1";
        private const string Dir = "/tmp/valvovex-net-tests";

        private class ListLogger : ILogger
        {
            public readonly List<string> Lines = new List<string>();
            public LogLev Level { get; set; }
            public void LogMessage(LogLev level, string message) { lock (Lines) Lines.Add(level + " " + message); }
        }

        private static bool WaitForText(string file, string text)
        {
            for (var i = 0; i < 100; i++)
            {
                if (File.Exists(file))
                {
                    using (var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    {
                        if (reader.ReadToEnd().Contains(text)) return true;
                    }
                }
                Thread.Sleep(100);
            }
            return false;
        }

        private static string LineWith(string file, string text)
        {
            Assert.True(WaitForText(file, text));
            return Array.Find(File.ReadAllLines(file), l => l.Contains(text));
        }

        [Fact]
        public void RespModScanWithZeroPreviewGetsTheBodyBackFromTheIcapServer()
        {
            var body = Encoding.ASCII.GetBytes("content to scan " + Guid.NewGuid());
            using (var client = new IcapClientFactory().GetClient(new Uri("icap://" + Host + ":1344/echo")))
            {
                client.AllowNoContentResult = false;
                client.Connect();
                client.IsPreview = true;
                client.PreviewCount = 0;
                var stream = client.RespMod("GET /file.txt HTTP/1.1\r\nHost: " + Host,
                    "HTTP/1.1 200 OK\r\nTransfer-Encoding: chunked\r\nContent-Type: application/octet-stream", true);
                stream.Write(new byte[0], 0, 0);
                Assert.True(client.GetResponse().IsContinue);
                stream.Write(body, 0, body.Length);
                stream.Dispose();

                var response = client.GetResponse();
                Assert.Equal(200, response.StatusCode);
                Assert.False(string.IsNullOrEmpty(response.Headers["ISTag"]));
                Assert.True(response.HasEncapsulatedResponse);
                Assert.Equal(body, response.EncapsulatedBody);
            }
        }

        [Fact]
        public void AlertNotificationReachesTheSmtpServer()
        {
            var logger = new ListLogger();
            var subject = "Alert " + Guid.NewGuid();
            var service = new SmtpNotificationServiceFactory().GetService(logger);
            service.Initialize(new EmailNotificationSettings
            {
                SmtpServer = Host,
                SmtpPort = 2525,
                SmtpConnectionTimeoutSeconds = 10,
                AlertNotificationToAddress = "admin@example.test",
                AlertNotificationFromAddress = "alerts@example.test"
            });

            service.SendAlertNotificationMessage(subject, "The gateway tunnel is down.");

            Assert.DoesNotContain(logger.Lines, l => l.Contains("Error sending"));
            Assert.True(WaitForText(Path.Combine(Dir, "smtp.log"), subject));
        }

        [Fact]
        public void BsdAndIetfSyslogMessagesReachTheSyslogServer()
        {
            var bsdText = "bsd message " + Guid.NewGuid();
            var ietfText = "ietf message " + Guid.NewGuid();
            var bsd = new BsdSyslogSender(Host, 5514, Facility.User, "ValvoVexTests");
            bsd.SendMessage(Severity.Warning, bsdText);
            bsd.Close();
            var ietf = new UdpIetfSyslogSender(Host, 5514, Facility.User, "ValvoVexTests");
            ietf.SendMessage(Severity.Notice, ietfText);
            ietf.Close();

            Assert.True(WaitForText(Path.Combine(Dir, "syslog.log"), bsdText));
            Assert.True(WaitForText(Path.Combine(Dir, "syslog.log"), ietfText));
        }

        [Fact]
        public void SyslogTimestampsSentUnderAFinnishCultureAreReadByTheSyslogServer()
        {
            var time = new DateTime(2024, 3, 5, 14, 7, 9, DateTimeKind.Local);
            var bsdText = "bsd fi message " + Guid.NewGuid();
            var ietfText = "ietf fi message " + Guid.NewGuid();
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("fi-FI");
            try
            {
                var bsd = new BsdSyslogSender(Host, 5514, Facility.User, "ValvoVexTests");
                bsd.SendMessage(Severity.Warning, time, bsdText);
                bsd.Close();
                var ietf = new UdpIetfSyslogSender(Host, 5514, Facility.User, "ValvoVexTests");
                ietf.SendMessage(Severity.Notice, time, ietfText);
                ietf.Close();
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }

            // The server writes the message's own time when it can read it.
            Assert.Contains("-03-05T14:07:09", LineWith(Path.Combine(Dir, "syslog.log"), bsdText));
            Assert.Contains("-03-05T14:07:09", LineWith(Path.Combine(Dir, "syslog.log"), ietfText));
        }

        [Fact]
        public void IetfSyslogMessageReachesTheSyslogServerOverTls()
        {
            var text = "tls message " + Guid.NewGuid();
            var second = "second tls message " + Guid.NewGuid();
            // The server's certificate is self-signed: the sender is told to accept it.
            var tls = new TlsIetfSyslogSender(Host, 16514, Facility.User, "ValvoVexTests", true);
            tls.SendMessage(Severity.Notice, text);
            tls.SendMessage(Severity.Notice, second);
            tls.Close();

            // Each message of the connection is logged on its own.
            Assert.DoesNotContain(second, LineWith(Path.Combine(Dir, "syslog-tls.log"), text));
            Assert.True(WaitForText(Path.Combine(Dir, "syslog-tls.log"), second));
        }
    }
}
