using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.WebApi.Controllers
{
	/// <summary>
	/// A http based multipart file upload implementation that utilizes a handler register in a <see cref="HandlerChain{TRequest, TReply}"/> implementation
	/// to get the target stream to receive the path for file upload for a folder
	/// </summary>
	/// <typeparam name="TRequest">Type of request that holds a target folder id</typeparam>
	/// <typeparam name="TResult">Type of result being expected</typeparam>
	class FolderUploadFileMultipartStreamProvider<TRequest, TResult> : MultipartStreamProvider where TRequest : IRequest
		where TResult : IResult
	{
		private readonly TRequest _request;
		private readonly IFileUploadRequestHandler<TRequest, TResult> _handler;

		/// <summary>
		/// Initializes a new instance of the <see cref="FolderUploadFileMultipartStreamProvider{TRequest,TResult}"/> class.
		/// </summary>
		/// <param name="request">Request that holds a target folder id value</param>
		/// <param name="handler">Handler used to target be populated by a request handler chain.</param>
		public FolderUploadFileMultipartStreamProvider(TRequest request, IFileUploadRequestHandler<TRequest, TResult> handler)
		{
			this._request = request;
			this._handler = handler;
		}

		/// <summary>
		/// Gets the output stream for the incoming mutlipart data.
		/// </summary>
		/// <param name="parent">The parent http content</param>
		/// <param name="headers">The http content headers</param>
		/// <returns>The stream to receive the out file content.</returns>
		public override Stream GetStream(HttpContent parent, HttpContentHeaders headers)
		{
			// A part without a Content-Disposition header leaves this null, and the next line then
			// throws.
			ContentDispositionHeaderValue contentDisposition = headers.ContentDisposition;
			// Quotes are trimmed from both ends because clients often send quoted names such as
			// "\"file\"" and the handler should get file.
			string name = contentDisposition.Name?.Trim('\"');
			// A null file name is passed through as is, so the handler must accept null for parts
			// that are not files.
			string fileName = contentDisposition.FileName?.Trim('\"');

			// Called once per part, in order; each part, including plain form fields, is written
			// to whatever stream the handler returns.
			return _handler.GetUploadStream(_request, name, fileName);
		}
	}
}
