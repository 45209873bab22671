// Stand-in for IIS on this machine (xsp4 from Debian fails at start on this Mono): serves one
// physical site folder through System.Web.Hosting.ApplicationHost and an HttpListener on a loopback
// port. Usage: mono AspNetHost.exe <port> <site folder> [virtual path, default /] [--https]
// The site's bin/ must hold AspNetHost.exe too (the ASP.NET domain loads the host type from there);
// it is copied in at start when missing or older. With --https the port speaks TLS with the
// certificate Mono's HttpListener takes from ~/.config/.mono/httplistener/<port>.cer/.pvk; a
// self-signed one for CN=localhost is made there with Mono's makecert when none is there, and made
// again while its key is one that Mono's TLS (btls) cannot use.
// The listener asks the client for its certificate; the one given reaches the page as IIS hands it on
// (Request.ClientCertificate: the worker request's GetClientCertificate and the CERT_* server variables).

using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace AspNetHost
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            bool https = args.Contains("--https");
            args = args.Where(a => a != "--https").ToArray();
            if (args.Length < 2 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: mono AspNetHost.exe <port> <site folder> [virtual path] [--https]");
                return 2;
            }

            string physicalDir = Path.GetFullPath(args[1]);
            string virtualDir = args.Length > 2 ? args[2] : "/";
            if (https && !EnsureCertificate(port))
            {
                return 1;
            }
            if (!physicalDir.EndsWith("/")) physicalDir += "/";

            string self = typeof(Program).Assembly.Location;
            string binDir = Path.Combine(physicalDir, "bin");
            string inBin = Path.Combine(binDir, Path.GetFileName(self));
            Directory.CreateDirectory(binDir);
            if (!File.Exists(inBin) || File.GetLastWriteTimeUtc(inBin) < File.GetLastWriteTimeUtc(self))
            {
                File.Copy(self, inBin, true);
            }

            var site = (SiteHost)ApplicationHost.CreateApplicationHost(typeof(SiteHost), virtualDir, physicalDir);
            site.Run(https ? "https" : "http", port, virtualDir);
            return 0;
        }

        private static bool EnsureCertificate(int port)
        {
            string dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener");
            string cer = Path.Combine(dir, port + ".cer");
            string pvk = Path.Combine(dir, port + ".pvk");
            if (File.Exists(cer) && File.Exists(pvk) && KeyServesTls(pvk))
            {
                return true;
            }

            Directory.CreateDirectory(dir);
            for (int attempt = 0; attempt < 10; attempt++)
            {
                if (MakeCertificate(cer, pvk) && KeyServesTls(pvk))
                {
                    Console.WriteLine("Made a self-signed certificate for CN=localhost: " + cer);
                    return true;
                }
            }
            Console.Error.WriteLine("makecert could not make " + cer);
            return false;
        }

        private static bool MakeCertificate(string cer, string pvk)
        {
            File.Delete(pvk); // makecert takes the key in a .pvk that is there
            var start = new ProcessStartInfo("makecert", "-r -n CN=localhost -sv \"" + pvk + "\" \"" + cer + "\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            using (Process makecert = Process.Start(start))
            {
                makecert.StandardOutput.ReadToEnd();
                makecert.WaitForExit();
                return makecert.ExitCode == 0 && File.Exists(cer) && File.Exists(pvk);
            }
        }

        /// <summary>
        /// Whether Mono's TLS can serve with the key: the listener hands its values on zero-padded to
        /// their full length, and btls drops every handshake with a key whose private exponent or CRT
        /// value is shorter than that (a few keys in a hundred). Read with Mono.Security, as the listener reads it.
        /// </summary>
        private static bool KeyServesTls(string pvk)
        {
            Type privateKey = Type.GetType("Mono.Security.Authenticode.PrivateKey, Mono.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", true);
            object key = privateKey.GetMethod("CreateFromFile", new[] { typeof(string) }).Invoke(null, new object[] { pvk });
            var rsa = (RSA)privateKey.GetProperty("RSA").GetValue(key);
            RSAParameters p = rsa.ExportParameters(true);
            return new[] { p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ }.All(value => value[0] != 0);
        }
    }

    /// <summary>
    /// Lives in the ASP.NET application domain: accepts requests with the synchronous GetContext
    /// (BeginGetContext ends the process on this Mono) and hands each one to HttpRuntime.
    /// </summary>
    public class SiteHost : MarshalByRefObject
    {
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void Run(string scheme, int port, string virtualDir)
        {
            string prefixPath = virtualDir.EndsWith("/") ? virtualDir : virtualDir + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add(scheme + "://127.0.0.1:" + port + prefixPath);
            listener.Prefixes.Add(scheme + "://localhost:" + port + prefixPath);
            listener.Start();
            // Said once the port is listening: callers wait for this line before their first request.
            Console.WriteLine("Serving {0} at {1}://127.0.0.1:{2}{3}", HttpRuntime.AppDomainAppPath, scheme, port, virtualDir);
            while (listener.IsListening)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        private static void Serve(HttpListenerContext context)
        {
            try
            {
                var request = new ListenerWorkerRequest(context);
                HttpRuntime.ProcessRequest(request);
                request.WaitForEnd();
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                try
                {
                    context.Response.StatusCode = 500;
                }
                catch (Exception)
                {
                }
            }
            finally
            {
                try
                {
                    context.Response.Close();
                }
                catch (Exception)
                {
                }
            }
        }
    }
}
