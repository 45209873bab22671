using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using Xunit;

namespace Priveren.InstallUtilsNoUI.Tests
{
    public class WebUtilsTests : IDisposable
    {
        private readonly string file = Path.Combine(Path.GetTempPath(), "webutils-034-" + Guid.NewGuid().ToString("N") + ".txt");

        public void Dispose()
        {
            File.Delete(file);
        }

        [Fact]
        public void DownloadFileRefusesAnHttpsServerWhoseCertificateIsNotTrusted()
        {
            X509Certificate2 cert = SelfSignedCertificate();
            TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Thread server = new Thread(() =>
            {
                try
                {
                    using (TcpClient client = listener.AcceptTcpClient())
                    using (SslStream ssl = new SslStream(client.GetStream()))
                    {
                        ssl.AuthenticateAsServer(cert);
                        StreamReader reader = new StreamReader(ssl);
                        while (!String.IsNullOrEmpty(reader.ReadLine()))
                        {
                        }
                        byte[] answer = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK\r\nContent-Length: 5\r\nConnection: close\r\n\r\nhello");
                        ssl.Write(answer);
                    }
                }
                catch (Exception)
                {
                    // The client refused the certificate.
                }
            });
            server.Start();
            string err = "";

            int ret = new WebUtils().DownloadFile("https://localhost:" + ((IPEndPoint)listener.LocalEndpoint).Port + "/file.txt", "", "", file, 10, 1, "", "", ref err);

            server.Join(10000);
            listener.Stop();
            Assert.Equal(5, ret);
            Assert.False(File.Exists(file) && File.ReadAllText(file) == "hello");
        }

        /// <summary>
        /// A self-signed certificate for CN=localhost made with Mono's makecert, made again while its key
        /// has a value with a leading zero byte (Mono's TLS drops every handshake with such a key).
        /// </summary>
        private X509Certificate2 SelfSignedCertificate()
        {
            string pfx = file + ".pfx", cer = file + ".cer";
            try
            {
                while (true)
                {
                    File.Delete(pfx);
                    using (Process makecert = Process.Start(new ProcessStartInfo("makecert", "-r -n CN=localhost -p12 \"" + pfx + "\" pw \"" + cer + "\"") { UseShellExecute = false, RedirectStandardOutput = true }))
                    {
                        makecert.StandardOutput.ReadToEnd();
                        makecert.WaitForExit();
                    }
                    X509Certificate2 cert = new X509Certificate2(pfx, "pw");
                    RSAParameters p = ((RSA)cert.PrivateKey).ExportParameters(true);
                    if (new[] { p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ }.All(value => value[0] != 0))
                    {
                        return cert;
                    }
                }
            }
            finally
            {
                File.Delete(pfx);
                File.Delete(cer);
            }
        }
    }
}
