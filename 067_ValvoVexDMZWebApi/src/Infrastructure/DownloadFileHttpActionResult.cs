/*
 * Turns a DownloadFileResult into a 200 OK download response. The file stream and a completion
 * callback are wrapped together in StreamContentWithCompletion. Content type, length, an optional
 * Digest header and an attachment disposition are set on that content before the response is
 * created from the incoming request. The response is returned as an already completed task, so the
 * stream is read only later, when the host writes the body.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.Files;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    public class DownloadFileHttpActionResult : System.Web.Http.IHttpActionResult
    {
        private readonly DownloadFileResult _result;
        private readonly HttpRequestMessage _request;
        /// <summary>
        /// Handed to StreamContentWithCompletion along with the file stream; this class never
        /// invokes it itself.
        /// </summary>
        private readonly Func<Exception, string> _onCompleteAction;

        public DownloadFileHttpActionResult(DownloadFileResult result, HttpRequestMessage request, Func<Exception, string> onCompleteAction)
        {
            _result = result;
            _request = request;
            _onCompleteAction = onCompleteAction;
        }

        public Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
        {
            var content = new StreamContentWithCompletion(_result.FileStream, _onCompleteAction);
            content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            // The length comes from the stored FileSize, not from the stream, so the two must
            // agree for clients to read the body correctly.
            content.Headers.ContentLength = _result.FileSize;

            AddDigestHeader(content);

            // FileNameStar adds the RFC 5987 filename* parameter, so names with non-ASCII
            // characters are carried alongside the plain filename.
            content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
            {
                FileName = _result.Filename,
                FileNameStar = _result.Filename
            };

            var response = _request.CreateResponse();

            response.Content = content;
            response.StatusCode = HttpStatusCode.OK;

            return Task.FromResult(response);
        }

        private void AddDigestHeader(StreamContentWithCompletion content)
        {
            // When there is no hash, the Digest header is left out entirely.
            if (string.IsNullOrEmpty(_result.Hash)) return;

            // The hash text itself is UTF-8 encoded and then base64 encoded, rather than its raw
            // digest bytes; for example, a hash string "ab" is sent as "SHA=YWI=".
            var encoded = Convert.ToBase64String(Encoding.UTF8.GetBytes(_result.Hash));
            content.Headers.Add("Digest", "SHA=" + encoded);
        }
    }
}
