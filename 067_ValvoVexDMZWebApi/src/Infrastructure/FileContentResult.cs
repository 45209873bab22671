using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    /// <summary>
    /// Answers 200 with the given bytes as the body, sent with the given media type.
    /// </summary>
    public class FileContentResult : IHttpActionResult
    {
        private readonly byte[] _content;
        private readonly string _mediaType;

        public FileContentResult(byte[] content, string mediaType)
        {
            _content = content ?? new byte[0];
            _mediaType = mediaType;
        }

        public Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
        {
            var response = new HttpResponseMessage(HttpStatusCode.OK)
            {
                Content = new ByteArrayContent(_content)
            };
            response.Content.Headers.ContentType = new MediaTypeHeaderValue(_mediaType);
            return Task.FromResult(response);
        }
    }
}
