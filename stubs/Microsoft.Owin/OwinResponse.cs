using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Microsoft.Owin
{
    public interface IOwinResponse
    {
        IDictionary<string, object> Environment { get; }
        IOwinContext Context { get; }
        int StatusCode { get; set; }
        string ReasonPhrase { get; set; }
        IHeaderDictionary Headers { get; }
        string ContentType { get; set; }
        long? ContentLength { get; set; }
        Stream Body { get; set; }
        void Write(string text);
        void Write(byte[] data);
        Task WriteAsync(string text);
        Task WriteAsync(string text, CancellationToken token);
        Task WriteAsync(byte[] data);
        Task WriteAsync(byte[] data, CancellationToken token);
        T Get<T>(string key);
        IOwinResponse Set<T>(string key, T value);
    }

    /// <summary>
    /// The response half of an OWIN environment (owin.Response* keys).
    /// </summary>
    public class OwinResponse : IOwinResponse
    {
        public OwinResponse(IDictionary<string, object> environment)
        {
            Environment = environment;
        }

        public IDictionary<string, object> Environment { get; }
        public IOwinContext Context => new OwinContext(Environment);

        public int StatusCode
        {
            get => Environment.TryGetValue("owin.ResponseStatusCode", out object value) && value is int code ? code : 200;
            set => Set("owin.ResponseStatusCode", value);
        }

        public string ReasonPhrase
        {
            get => Get<string>("owin.ResponseReasonPhrase");
            set => Set("owin.ResponseReasonPhrase", value);
        }

        public IHeaderDictionary Headers
        {
            get
            {
                var raw = Get<IDictionary<string, string[]>>("owin.ResponseHeaders");
                if (raw == null)
                {
                    raw = new Dictionary<string, string[]>(System.StringComparer.OrdinalIgnoreCase);
                    Set("owin.ResponseHeaders", raw);
                }
                return new HeaderDictionary(raw);
            }
        }

        public string ContentType
        {
            get => Headers.Get("Content-Type");
            set => Headers.Set("Content-Type", value);
        }

        public long? ContentLength
        {
            get => long.TryParse(Headers.Get("Content-Length"), out long length) ? length : (long?)null;
            set
            {
                if (value.HasValue)
                {
                    Headers.Set("Content-Length", value.Value.ToString());
                }
                else
                {
                    Headers.Remove("Content-Length");
                }
            }
        }

        public Stream Body
        {
            get => Get<Stream>("owin.ResponseBody");
            set => Set("owin.ResponseBody", value);
        }

        public void Write(string text)
        {
            Write(Encoding.UTF8.GetBytes(text));
        }

        public void Write(byte[] data)
        {
            Body.Write(data, 0, data.Length);
        }

        public Task WriteAsync(string text)
        {
            return WriteAsync(text, CancellationToken.None);
        }

        public Task WriteAsync(string text, CancellationToken token)
        {
            return WriteAsync(Encoding.UTF8.GetBytes(text), token);
        }

        public Task WriteAsync(byte[] data)
        {
            return WriteAsync(data, CancellationToken.None);
        }

        public Task WriteAsync(byte[] data, CancellationToken token)
        {
            return Body.WriteAsync(data, 0, data.Length, token);
        }

        public T Get<T>(string key)
        {
            return Environment.TryGetValue(key, out object value) && value is T typed ? typed : default(T);
        }

        public IOwinResponse Set<T>(string key, T value)
        {
            Environment[key] = value;
            return this;
        }
    }
}
