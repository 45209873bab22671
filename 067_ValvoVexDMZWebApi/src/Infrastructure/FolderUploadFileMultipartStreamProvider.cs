/*
 * Sends each part of a multipart upload to a stream chosen by a file-upload handler. The multipart
 * reader calls GetStream once per part, and the part's Content-Disposition name and file name are
 * passed with the stored request to the handler. The stream the handler returns receives that
 * part's content.
 */
using System.IO;
using System.Net.Http;
using System.Net.Http.Headers;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.WebApi.Infrastructure
{
    internal class FolderUploadFileMultipartStreamProvider<TRequest, TResult> : MultipartStreamProvider
        where TRequest : IRequest
        where TResult : IResult
    {
        private readonly TRequest _request;
        private readonly IFileUploadRequestHandler<TRequest, TResult> _handler;

        public FolderUploadFileMultipartStreamProvider(TRequest request, IFileUploadRequestHandler<TRequest, TResult> handler)
        {
            _request = request;
            _handler = handler;
        }


        public override Stream GetStream(HttpContent parent, HttpContentHeaders headers)
        {
            var contentDispositionHeaderValue = headers.ContentDisposition;
            // Quotes are trimmed, so a quoted "report.pdf" becomes report.pdf; absent values stay
            // null.
            var name = contentDispositionHeaderValue.Name?.Trim('"');
            var filename = contentDispositionHeaderValue.FileName?.Trim('"');

            return _handler.GetUploadStream(_request, name, filename);
        }
    }
}
