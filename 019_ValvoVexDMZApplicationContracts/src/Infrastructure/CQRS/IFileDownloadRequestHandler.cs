/*
 * Download handler contract: an IRequestHandler that can also turn an exception into a log string
 * through LogResult.
 */
using System;

using ValvoVex.DMZ.Application.Contracts.Result;


namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    public interface IFileDownloadRequestHandler<in TRequest, out TResponse> : IRequestHandler<TRequest, TResponse>
        where TRequest : IRequest
        where TResponse : IResult
    {
        string LogResult(Exception ex);
    }
}
