/*
 * Upload handler contract: GetUploadStream supplies a Stream for a given field and file name, and
 * GetResult yields the TResponse. Unlike the download contract, it does not extend
 * IRequestHandler.
 */
using System.IO;

using ValvoVex.DMZ.Application.Contracts.Result;


namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    public interface IFileUploadRequestHandler<in TRequest, out TResponse>
        where TRequest : IRequest
        where TResponse : IResult
    {
        Stream GetUploadStream(TRequest Request, string FieldName, string FileName);

        TResponse GetResult();
    }
}
