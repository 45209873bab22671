/*
 * Replaces a request's content with a stream read directly from the ASP.NET request without
 * buffering, and copies the original content headers so that type and length are kept.
 */
using System.Net.Http;
using System.Web;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public class HttpContextBufferlessContentProvider : IBufferlessContentProvider
    {
        private readonly HttpContextBase _context;

        public HttpContextBufferlessContentProvider(HttpContextBase context)
        {
            _context = context;
        }

        public HttpContent GetContent(HttpRequestMessage request)
        {
            // Passing true to GetBufferlessInputStream disables the configured maximum request
            // length for this stream.
            var bufferlessContent = new StreamContent(_context.Request.GetBufferlessInputStream(true));

            foreach (var h in request.Content.Headers)
            {
                // TryAddWithoutValidation keeps each header value exactly as received, without
                // re-parsing it.
                bufferlessContent.Headers.TryAddWithoutValidation(h.Key, h.Value);
            }

            return bufferlessContent;
        }
    }
}
