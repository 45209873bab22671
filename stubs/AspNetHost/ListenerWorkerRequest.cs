using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Web;
using System.Web.Hosting;
using System.Xml;

namespace AspNetHost
{
    /// <summary>
    /// One HttpListener request as ASP.NET sees it: request line, headers and body read from the
    /// listener, status, headers and body written back to it.
    /// </summary>
    internal class ListenerWorkerRequest : HttpWorkerRequest
    {
        private static string[] _handlerNames;

        private readonly HttpListenerContext _context;
        private readonly HttpListenerRequest _request;
        private readonly HttpListenerResponse _response;
        private readonly ManualResetEvent _ended = new ManualResetEvent(false);
        private readonly string _appPath;
        private readonly string _appPhysicalPath;
        private readonly string _filePath;
        private readonly string _pathInfo;
        private readonly string _queryString;
        private bool _headersSent;
        private X509Certificate2 _clientCertificate;

        public ListenerWorkerRequest(HttpListenerContext context)
        {
            _context = context;
            _request = context.Request;
            _response = context.Response;
            _appPath = HttpRuntime.AppDomainAppVirtualPath;
            _appPhysicalPath = HttpRuntime.AppDomainAppPath;

            string rawUrl = _request.RawUrl;
            int q = rawUrl.IndexOf('?');
            string path = Uri.UnescapeDataString(q >= 0 ? rawUrl.Substring(0, q) : rawUrl);
            _queryString = q >= 0 ? rawUrl.Substring(q + 1) : string.Empty;
            SplitPath(path, out _filePath, out _pathInfo);
        }

        public void WaitForEnd()
        {
            _ended.WaitOne();
        }

        /// <summary>
        /// The file path ends at the first segment that is a file on disk, has an extension, or is
        /// the name of a handler mapped in web.config (as "download" or "monitor"); the rest of the
        /// URL is PathInfo, as IIS splits it.
        /// </summary>
        private void SplitPath(string path, out string filePath, out string pathInfo)
        {
            string[] handlerNames = HandlerNames(_appPhysicalPath);
            int start = _appPath.Length;
            if (!path.StartsWith(_appPath, StringComparison.OrdinalIgnoreCase))
            {
                start = 0;
            }

            int pos = start;
            while (pos < path.Length)
            {
                int next = path.IndexOf('/', pos + 1);
                if (next < 0)
                {
                    break;
                }

                string prefix = path.Substring(0, next);
                string segment = prefix.Substring(prefix.LastIndexOf('/') + 1);
                string physical = MapPath(prefix);
                bool isFile = File.Exists(physical);
                bool isDirectory = Directory.Exists(physical);
                bool isHandler = Array.Exists(handlerNames, n => string.Equals(n, segment, StringComparison.OrdinalIgnoreCase));
                if (isFile || (!isDirectory && (segment.Contains(".") || isHandler)))
                {
                    filePath = prefix;
                    pathInfo = path.Substring(next);
                    return;
                }

                pos = next;
            }

            filePath = path;
            pathInfo = string.Empty;
        }

        private static string[] HandlerNames(string physicalDir)
        {
            if (_handlerNames != null)
            {
                return _handlerNames;
            }

            var names = new List<string>();
            string config = Path.Combine(physicalDir, "web.config");
            if (File.Exists(config))
            {
                try
                {
                    var doc = new XmlDocument();
                    doc.Load(config);
                    foreach (XmlElement add in doc.SelectNodes("/configuration/system.web/httpHandlers/add|/configuration/system.webServer/handlers/add"))
                    {
                        string p = add.GetAttribute("path");
                        if (p.Length > 0 && p.IndexOf('*') < 0 && p.IndexOf('/') < 0)
                        {
                            names.Add(p);
                        }
                    }
                }
                catch (XmlException)
                {
                }
            }

            _handlerNames = names.ToArray();
            return _handlerNames;
        }

        public override string GetUriPath()
        {
            return _filePath + _pathInfo;
        }

        public override string GetQueryString()
        {
            return _queryString;
        }

        public override byte[] GetQueryStringRawBytes()
        {
            return System.Text.Encoding.UTF8.GetBytes(_queryString);
        }

        public override string GetRawUrl()
        {
            return _request.RawUrl;
        }

        public override string GetHttpVerbName()
        {
            return _request.HttpMethod;
        }

        public override string GetHttpVersion()
        {
            return "HTTP/" + _request.ProtocolVersion;
        }

        public override string GetProtocol()
        {
            return "http";
        }

        public override bool IsSecure()
        {
            return _request.IsSecureConnection;
        }

        public override string GetRemoteAddress()
        {
            return _request.RemoteEndPoint.Address.ToString();
        }

        public override int GetRemotePort()
        {
            return _request.RemoteEndPoint.Port;
        }

        public override string GetLocalAddress()
        {
            return _request.LocalEndPoint.Address.ToString();
        }

        public override int GetLocalPort()
        {
            return _request.LocalEndPoint.Port;
        }

        public override string GetServerName()
        {
            return _request.Url.Host;
        }

        public override string GetAppPath()
        {
            return _appPath;
        }

        public override string GetAppPathTranslated()
        {
            return _appPhysicalPath;
        }

        public override string GetFilePath()
        {
            return _filePath;
        }

        public override string GetFilePathTranslated()
        {
            return MapPath(_filePath);
        }

        public override string GetPathInfo()
        {
            return _pathInfo;
        }

        public override string MapPath(string virtualPath)
        {
            string rest = virtualPath;
            if (rest.StartsWith(_appPath, StringComparison.OrdinalIgnoreCase))
            {
                rest = rest.Substring(_appPath.Length);
            }
            rest = rest.TrimStart('/').Replace('/', Path.DirectorySeparatorChar);
            return Path.Combine(_appPhysicalPath, rest);
        }

        public override string GetServerVariable(string name)
        {
            switch (name)
            {
                case "SERVER_PROTOCOL":
                    return GetHttpVersion();
                case "HTTPS":
                    return IsSecure() ? "on" : "off";
                case "SERVER_SOFTWARE":
                    return "AspNetHost";
                case "GATEWAY_INTERFACE":
                    // As IIS answers; System.Web then leaves chunking a body of unknown length to the listener alone.
                    return "CGI/1.1";
                case "HTTP_HOST":
                    return _request.Headers["Host"];
                case "CERT_FLAGS":
                    // As IIS: 1 a client certificate is present, 2 its issuer is not trusted.
                    return ClientCertificate == null ? "0" : _request.ClientCertificateError == 0 ? "1" : "3";
                case "CERT_SUBJECT":
                    return ClientCertificate?.Subject;
                case "CERT_ISSUER":
                    return ClientCertificate?.Issuer;
                case "CERT_SERIALNUMBER":
                    return ClientCertificate?.SerialNumber;
                case "CERT_COOKIE":
                    return ClientCertificate?.Thumbprint;
                default:
                    return null;
            }
        }

        /// <summary>
        /// The certificate the client gave in the TLS handshake (the listener asks for one), or null. Mono's
        /// HttpListenerRequest.GetClientCertificate gives a copy the TLS layer has disposed of already, so it
        /// is read from the connection's SslStream (internal members of Mono's listener).
        /// </summary>
        private X509Certificate2 ClientCertificate
        {
            get
            {
                if (_clientCertificate == null && _request.IsSecureConnection)
                {
                    const BindingFlags internals = BindingFlags.NonPublic | BindingFlags.Instance;
                    object connection = typeof(HttpListenerContext).GetProperty("Connection", internals)?.GetValue(_context);
                    var ssl = connection?.GetType().GetProperty("SslStream", internals)?.GetValue(connection) as SslStream;
                    X509Certificate cert = ssl?.RemoteCertificate;
                    _clientCertificate = cert == null ? null : new X509Certificate2(cert.GetRawCertData());
                }
                return _clientCertificate;
            }
        }

        public override byte[] GetClientCertificate()
        {
            return ClientCertificate?.RawData ?? new byte[0];
        }

        public override DateTime GetClientCertificateValidFrom()
        {
            return ClientCertificate?.NotBefore ?? DateTime.Now;
        }

        public override DateTime GetClientCertificateValidUntil()
        {
            return ClientCertificate?.NotAfter ?? DateTime.Now;
        }

        public override byte[] GetClientCertificatePublicKey()
        {
            return ClientCertificate?.GetPublicKey() ?? new byte[0];
        }

        public override string GetKnownRequestHeader(int index)
        {
            return _request.Headers[GetKnownRequestHeaderName(index)];
        }

        public override string GetUnknownRequestHeader(string name)
        {
            return _request.Headers[name];
        }

        public override string[][] GetUnknownRequestHeaders()
        {
            var list = new List<string[]>();
            foreach (string name in _request.Headers.AllKeys)
            {
                if (GetKnownRequestHeaderIndex(name) < 0)
                {
                    list.Add(new[] { name, _request.Headers[name] });
                }
            }
            return list.ToArray();
        }

        public override byte[] GetPreloadedEntityBody()
        {
            return null;
        }

        public override bool IsEntireEntityBodyIsPreloaded()
        {
            return false;
        }

        public override int ReadEntityBody(byte[] buffer, int size)
        {
            return _request.HasEntityBody ? _request.InputStream.Read(buffer, 0, size) : 0;
        }

        public override int ReadEntityBody(byte[] buffer, int offset, int size)
        {
            return _request.HasEntityBody ? _request.InputStream.Read(buffer, offset, size) : 0;
        }

        public override void SendStatus(int statusCode, string statusDescription)
        {
            _response.StatusCode = statusCode;
            _response.StatusDescription = statusDescription;
        }

        public override void SendKnownResponseHeader(int index, string value)
        {
            SendUnknownResponseHeader(GetKnownResponseHeaderName(index), value);
        }

        public override void SendUnknownResponseHeader(string name, string value)
        {
            if (_headersSent)
            {
                return;
            }

            switch (name.ToLowerInvariant())
            {
                case "content-length":
                    _response.ContentLength64 = long.Parse(value);
                    break;
                case "content-type":
                    _response.ContentType = value;
                    break;
                case "location":
                    _response.RedirectLocation = value;
                    break;
                case "transfer-encoding":
                    _response.SendChunked = value.IndexOf("chunked", StringComparison.OrdinalIgnoreCase) >= 0;
                    break;
                case "connection":
                    _response.KeepAlive = value.IndexOf("close", StringComparison.OrdinalIgnoreCase) < 0;
                    break;
                case "keep-alive":
                case "date":
                case "server":
                    break;
                default:
                    _response.Headers.Add(name, value);
                    break;
            }
        }

        public override bool HeadersSent()
        {
            return _headersSent;
        }

        public override void SendResponseFromMemory(byte[] data, int length)
        {
            if (length > 0)
            {
                _headersSent = true;
                _response.OutputStream.Write(data, 0, length);
            }
        }

        public override void SendResponseFromFile(string filename, long offset, long length)
        {
            using (var file = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                SendFromStream(file, offset, length);
            }
        }

        public override void SendResponseFromFile(IntPtr handle, long offset, long length)
        {
            using (var file = new FileStream(new Microsoft.Win32.SafeHandles.SafeFileHandle(handle, false), FileAccess.Read))
            {
                SendFromStream(file, offset, length);
            }
        }

        private void SendFromStream(Stream stream, long offset, long length)
        {
            if (length < 0)
            {
                length = stream.Length - offset;
            }
            stream.Seek(offset, SeekOrigin.Begin);
            var buffer = new byte[64 * 1024];
            while (length > 0)
            {
                int read = stream.Read(buffer, 0, (int)Math.Min(buffer.Length, length));
                if (read <= 0)
                {
                    break;
                }
                SendResponseFromMemory(buffer, read);
                length -= read;
            }
        }

        public override void FlushResponse(bool finalFlush)
        {
            _response.OutputStream.Flush();
        }

        public override bool IsClientConnected()
        {
            return true;
        }

        public override void CloseConnection()
        {
            _response.KeepAlive = false;
        }

        public override void EndOfRequest()
        {
            _ended.Set();
        }
    }
}
