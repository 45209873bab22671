/*
 * Lets Web API's multipart reader hand the choice of stream for each body part to an upload
 * handler. For every part, GetStream reads the form field name and file name from
 * Content-Disposition. It then asks the handler for the stream that part will be written to,
 * passing the same request object each time.
 */
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    internal class FileUploadMultipartStreamProvider<TRequest, TResult> : MultipartStreamProvider
        where TRequest : IRequest
        where TResult : IResult
    {
        private readonly TRequest _request;
        private readonly IFileUploadRequestHandler<TRequest, TResult> _handler;

        public FileUploadMultipartStreamProvider(TRequest request, IFileUploadRequestHandler<TRequest, TResult> handler)
        {
            _request = request;
            _handler = handler;
        }

        public override Stream GetStream(HttpContent parent, HttpContentHeaders headers)
        {
            var contentDisposition = headers.ContentDisposition;
            // Quotes are trimmed because Content-Disposition values may arrive quoted, so "file"
            // becomes file; a missing name or file name stays null.
            var name = contentDisposition.Name?.Trim('"');
            var fileName = contentDisposition.FileName?.Trim('"');

            return _handler.GetUploadStream(_request, name, fileName);
        }
    }
}
