using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using System.Threading;
using System.Web;

namespace Microsoft.Owin.Host.SystemWeb
{
    /// <summary>
    /// The OWIN environment of one ASP.NET request. Status code, reason phrase and server.User
    /// read and write the HttpContext itself; request headers are a copy; response headers are
    /// collected and applied to the HttpResponse once the pipeline is done with them.
    /// </summary>
    internal class SystemWebEnvironment : IDictionary<string, object>
    {
        private const string StatusCodeKey = "owin.ResponseStatusCode";
        private const string ReasonPhraseKey = "owin.ResponseReasonPhrase";
        private const string UserKey = "server.User";

        private readonly HttpContext _context;
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>(StringComparer.Ordinal);
        private readonly Dictionary<string, string[]> _responseHeaders = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
        private bool _headersApplied;

        public SystemWebEnvironment(HttpContext context)
        {
            _context = context;
            HttpRequest request = context.Request;

            var requestHeaders = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
            foreach (string name in request.Headers.AllKeys)
            {
                requestHeaders[name] = request.Headers.GetValues(name);
            }

            string rawUrl = request.RawUrl;
            int query = rawUrl.IndexOf('?');
            string appPath = request.ApplicationPath ?? "/";

            _values["owin.Version"] = "1.0";
            _values["owin.CallCancelled"] = CancellationToken.None;
            _values["owin.RequestMethod"] = request.HttpMethod;
            _values["owin.RequestScheme"] = request.IsSecureConnection ? "https" : "http";
            _values["owin.RequestPathBase"] = appPath == "/" ? string.Empty : appPath.TrimEnd('/');
            _values["owin.RequestPath"] = request.AppRelativeCurrentExecutionFilePath.Substring(1) + request.PathInfo;
            _values["owin.RequestQueryString"] = query >= 0 ? rawUrl.Substring(query + 1) : string.Empty;
            _values["owin.RequestProtocol"] = request.ServerVariables["SERVER_PROTOCOL"] ?? "HTTP/1.1";
            _values["owin.RequestHeaders"] = requestHeaders;
            _values["owin.RequestBody"] = new RequestBodyStream(request);
            _values["owin.ResponseHeaders"] = _responseHeaders;
            _values["owin.ResponseBody"] = context.Response.OutputStream;
            _values["server.RemoteIpAddress"] = request.UserHostAddress;
            _values["server.LocalIpAddress"] = request.ServerVariables["LOCAL_ADDR"];
            _values["server.IsLocal"] = request.IsLocal;
            _values["host.AppName"] = HttpRuntime.AppDomainAppId;
            _values[typeof(HttpContextBase).FullName] = new HttpContextWrapper(context);
        }

        internal object GetRaw(string key)
        {
            return _values.TryGetValue(key, out object value) ? value : null;
        }

        internal void SetRaw(string key, object value)
        {
            _values[key] = value;
        }

        /// <summary>
        /// Copies the collected response headers to the HttpResponse (once). Content-Length is left
        /// to ASP.NET, which counts the buffered body itself.
        /// </summary>
        public void ApplyResponseHeaders()
        {
            if (_headersApplied)
            {
                return;
            }
            _headersApplied = true;

            HttpResponse response = _context.Response;
            foreach (var header in _responseHeaders.ToList())
            {
                if (header.Value == null)
                {
                    continue;
                }
                if (string.Equals(header.Key, "Content-Type", StringComparison.OrdinalIgnoreCase))
                {
                    response.ContentType = header.Value.LastOrDefault();
                    continue;
                }
                if (string.Equals(header.Key, "Content-Length", StringComparison.OrdinalIgnoreCase))
                {
                    continue;
                }
                if (string.Equals(header.Key, "Cache-Control", StringComparison.OrdinalIgnoreCase))
                {
                    response.CacheControl = string.Join(",", header.Value);
                    continue;
                }
                foreach (string value in header.Value)
                {
                    // ASP.NET writes these two itself for a no-cache response.
                    if (string.Equals(response.CacheControl, "no-cache", StringComparison.OrdinalIgnoreCase)
                        && ((string.Equals(header.Key, "Pragma", StringComparison.OrdinalIgnoreCase) && value == "no-cache")
                            || (string.Equals(header.Key, "Expires", StringComparison.OrdinalIgnoreCase) && value == "-1")))
                    {
                        continue;
                    }
                    response.AppendHeader(header.Key, value);
                }
            }
        }

        public object this[string key]
        {
            get
            {
                TryGetValue(key, out object value);
                return value;
            }
            set
            {
                switch (key)
                {
                    case StatusCodeKey:
                        _context.Response.StatusCode = Convert.ToInt32(value);
                        break;
                    case ReasonPhraseKey:
                        _context.Response.StatusDescription = (string)value;
                        break;
                    case UserKey:
                        _context.User = value as IPrincipal;
                        Thread.CurrentPrincipal = value as IPrincipal;
                        break;
                    default:
                        _values[key] = value;
                        break;
                }
            }
        }

        public bool TryGetValue(string key, out object value)
        {
            switch (key)
            {
                case StatusCodeKey:
                    value = _context.Response.StatusCode;
                    return true;
                case ReasonPhraseKey:
                    value = _context.Response.StatusDescription;
                    return true;
                case UserKey:
                    value = _context.User;
                    return true;
                default:
                    return _values.TryGetValue(key, out value);
            }
        }

        private IEnumerable<KeyValuePair<string, object>> All()
        {
            yield return new KeyValuePair<string, object>(StatusCodeKey, _context.Response.StatusCode);
            yield return new KeyValuePair<string, object>(ReasonPhraseKey, _context.Response.StatusDescription);
            yield return new KeyValuePair<string, object>(UserKey, _context.User);
            foreach (var pair in _values)
            {
                yield return pair;
            }
        }

        private static bool IsLive(string key)
        {
            return key == StatusCodeKey || key == ReasonPhraseKey || key == UserKey;
        }

        public ICollection<string> Keys => All().Select(p => p.Key).ToList();
        public ICollection<object> Values => All().Select(p => p.Value).ToList();
        public int Count => _values.Count + 3;
        public bool IsReadOnly => false;
        public bool ContainsKey(string key) => IsLive(key) || _values.ContainsKey(key);
        public void Add(string key, object value) => this[key] = value;
        public void Add(KeyValuePair<string, object> item) => this[item.Key] = item.Value;
        public bool Remove(string key) => !IsLive(key) && _values.Remove(key);
        public bool Remove(KeyValuePair<string, object> item) => Remove(item.Key);
        public void Clear() => _values.Clear();
        public bool Contains(KeyValuePair<string, object> item) => TryGetValue(item.Key, out object value) && Equals(value, item.Value);
        public void CopyTo(KeyValuePair<string, object>[] array, int arrayIndex) => All().ToList().CopyTo(array, arrayIndex);
        public IEnumerator<KeyValuePair<string, object>> GetEnumerator() => All().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
