using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using ValvoVex.DMZ.Application.Contracts.Files;

namespace ValvoVex.DMZ.WebApi.Controllers
{
	/// <summary>
	/// Http action result to handling downloading of single file via http get.
	/// </summary>
	public class DownloadFileHttpActionResult : IHttpActionResult
	{
		private readonly DownloadFileResult _result;
		private readonly HttpRequestMessage _request;
		private readonly Action<Exception> _onCompleteAction;

		/// <summary>
		/// Initializes a new instance of the <see cref="DownloadFileHttpActionResult"/> class.
		/// </summary>
		/// <param name="Result">Result of download</param>
		/// <param name="Request">Http request message</param>
		/// <param name="OnCompleteAction">Callback action that will be invoked after successful download. If an exception occurs while sending the file contents it will be provided to the OnCompleteAction handler.</param>
		public DownloadFileHttpActionResult(DownloadFileResult Result, HttpRequestMessage Request, Action<Exception> OnCompleteAction)
		{
			this._result = Result;
			this._request = Request;
			this._onCompleteAction = OnCompleteAction;
		}

		/// <summary>
		/// Executes this action result.
		/// </summary>
		/// <param name="cancellationToken">The cancellation token</param>
		/// <returns>The http response message</returns>
		public Task<HttpResponseMessage> ExecuteAsync(CancellationToken cancellationToken)
		{
			// The stream is read only when the response body is written, after this method
			// returns, so the file must stay open until the completion callback runs.
			var content = new StreamContentWithCompletion(_result.FileStream, this._onCompleteAction);
			content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
			// The length comes from the stored size rather than the stream, so the two must agree
			// or the body is cut short or left incomplete.
			content.Headers.ContentLength = _result.FileSize;
			AddDigestHeader(content);
			content.Headers.ContentDisposition = new ContentDispositionHeaderValue("attachment")
			{
				FileName = _result.Filename,
				FileNameStar = _result.Filename
			};

			// CreateResponse ties the response to the request, so the request must carry its
			// configuration.
			var response = _request.CreateResponse();
			response.Content = content;
			response.StatusCode = HttpStatusCode.OK;
			return Task.FromResult(response);
		}

		private void AddDigestHeader(StreamContentWithCompletion content)
		{
			if (!string.IsNullOrEmpty(_result.Hash))
			{
				// The stored hash string itself is Base64-encoded as UTF-8 text, not its decoded
				// bytes; an empty or null hash means no Digest header is sent.
				var hashval = Convert.ToBase64String(Encoding.UTF8.GetBytes(_result.Hash));
				content.Headers.Add("Digest", $"SHA={hashval}");
			}
		}
	}
}
