// Stand-in for IIS on this machine (xsp4 from Debian fails at start on this Mono): serves one
// physical site folder through System.Web.Hosting.ApplicationHost and an HttpListener on a loopback
// port. Usage: mono AspNetHost.exe <port> <site folder> [virtual path, default /]
// The site's bin/ must hold AspNetHost.exe too (the ASP.NET domain loads the host type from there);
// it is copied in at start when missing or older.

using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Web;
using System.Web.Hosting;

namespace AspNetHost
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: mono AspNetHost.exe <port> <site folder> [virtual path]");
                return 2;
            }

            string physicalDir = Path.GetFullPath(args[1]);
            string virtualDir = args.Length > 2 ? args[2] : "/";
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
            Console.WriteLine("Serving {0} at http://127.0.0.1:{1}{2}", physicalDir, port, virtualDir);
            site.Run(port, virtualDir);
            return 0;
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

        public void Run(int port, string virtualDir)
        {
            string prefixPath = virtualDir.EndsWith("/") ? virtualDir : virtualDir + "/";
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + prefixPath);
            listener.Prefixes.Add("http://localhost:" + port + prefixPath);
            listener.Start();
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
