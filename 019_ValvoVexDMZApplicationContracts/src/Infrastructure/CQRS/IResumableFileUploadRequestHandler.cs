/*
 * Resumable upload contract: it takes one Stream per request rather than per field. It also has a
 * result getter and an asynchronous ScanAsync step that returns a Task.
 */
using System.IO;
using System.Threading.Tasks;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    public interface IResumableFileUploadRequestHandler<in TRequest, out TResponse>
        where TRequest : IRequest
        where TResponse : IResult
    {
        Stream GetUploadStream(TRequest request);

        TResponse GetResult();

        Task ScanAsync();
    }
}
