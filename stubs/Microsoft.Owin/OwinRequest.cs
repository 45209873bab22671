using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Principal;
using System.Text;
using System.Threading.Tasks;

namespace Microsoft.Owin
{
    public interface IOwinRequest
    {
        IDictionary<string, object> Environment { get; }
        IOwinContext Context { get; }
        string Method { get; set; }
        string Scheme { get; set; }
        bool IsSecure { get; }
        HostString Host { get; set; }
        PathString PathBase { get; set; }
        PathString Path { get; set; }
        QueryString QueryString { get; set; }
        IReadableStringCollection Query { get; }
        Uri Uri { get; }
        string Protocol { get; set; }
        IHeaderDictionary Headers { get; }
        RequestCookieCollection Cookies { get; }
        string ContentType { get; set; }
        Stream Body { get; set; }
        IPrincipal User { get; set; }
        string RemoteIpAddress { get; set; }
        Task<IFormCollection> ReadFormAsync();
        T Get<T>(string key);
        IOwinRequest Set<T>(string key, T value);
    }

    /// <summary>
    /// The request half of an OWIN environment (owin.Request* keys, server.User).
    /// </summary>
    public class OwinRequest : IOwinRequest
    {
        private const string FormKey = "Microsoft.Owin.Form#collection";

        public OwinRequest(IDictionary<string, object> environment)
        {
            Environment = environment;
        }

        public IDictionary<string, object> Environment { get; }
        public IOwinContext Context => new OwinContext(Environment);

        public string Method
        {
            get => Get<string>("owin.RequestMethod");
            set => Set("owin.RequestMethod", value);
        }

        public string Scheme
        {
            get => Get<string>("owin.RequestScheme");
            set => Set("owin.RequestScheme", value);
        }

        public bool IsSecure => string.Equals(Scheme, "https", StringComparison.OrdinalIgnoreCase);

        public HostString Host
        {
            get => new HostString(Headers.Get("Host") ?? Get<string>("server.LocalIpAddress") ?? "localhost");
            set => Headers.Set("Host", value.Value);
        }

        public PathString PathBase
        {
            get => new PathString(Get<string>("owin.RequestPathBase") ?? string.Empty);
            set => Set("owin.RequestPathBase", value.Value ?? string.Empty);
        }

        public PathString Path
        {
            get => new PathString(Get<string>("owin.RequestPath") ?? string.Empty);
            set => Set("owin.RequestPath", value.Value ?? string.Empty);
        }

        public QueryString QueryString
        {
            get => new QueryString(Get<string>("owin.RequestQueryString") ?? string.Empty);
            set => Set("owin.RequestQueryString", value.Value ?? string.Empty);
        }

        public IReadableStringCollection Query => ReadableStringCollection.Parse(QueryString.Value);

        public Uri Uri => new Uri(Scheme + "://" + Host.Value + PathBase.Add(Path).Value + QueryString.ToString());

        public string Protocol
        {
            get => Get<string>("owin.RequestProtocol");
            set => Set("owin.RequestProtocol", value);
        }

        public IHeaderDictionary Headers
        {
            get
            {
                var raw = Get<IDictionary<string, string[]>>("owin.RequestHeaders");
                if (raw == null)
                {
                    raw = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase);
                    Set("owin.RequestHeaders", raw);
                }
                return new HeaderDictionary(raw);
            }
        }

        public RequestCookieCollection Cookies => new RequestCookieCollection(Headers.GetValues("Cookie"));

        public string ContentType
        {
            get => Headers.Get("Content-Type");
            set => Headers.Set("Content-Type", value);
        }

        public Stream Body
        {
            get => Get<Stream>("owin.RequestBody");
            set => Set("owin.RequestBody", value);
        }

        public IPrincipal User
        {
            get => Get<IPrincipal>("server.User");
            set => Set("server.User", value);
        }

        public string RemoteIpAddress
        {
            get => Get<string>("server.RemoteIpAddress");
            set => Set("server.RemoteIpAddress", value);
        }

        /// <summary>
        /// Reads an application/x-www-form-urlencoded body once and keeps the result in the
        /// environment; the body is rewound where it can be, so later readers see it whole.
        /// </summary>
        public async Task<IFormCollection> ReadFormAsync()
        {
            var form = Get<IFormCollection>(FormKey);
            if (form != null)
            {
                return form;
            }

            string text = string.Empty;
            Stream body = Body;
            if (body != null)
            {
                if (body.CanSeek)
                {
                    body.Position = 0;
                }
                var reader = new StreamReader(body, Encoding.UTF8, true, 4096, true);
                text = await reader.ReadToEndAsync();
                if (body.CanSeek)
                {
                    body.Position = 0;
                }
            }

            form = new FormCollection(ReadableStringCollection.ParseValues(text));
            Set(FormKey, form);
            return form;
        }

        public T Get<T>(string key)
        {
            return Environment.TryGetValue(key, out object value) && value is T typed ? typed : default(T);
        }

        public IOwinRequest Set<T>(string key, T value)
        {
            Environment[key] = value;
            return this;
        }
    }
}
