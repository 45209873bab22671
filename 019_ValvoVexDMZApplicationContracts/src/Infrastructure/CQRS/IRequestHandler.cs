/*
 * Core CQRS handler: Handle maps one TRequest to one TResponse, and the in and out variance lets
 * handlers be assigned across compatible types.
 */
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS
{
    public interface IRequestHandler<in TRequest, out TResponse>
       where TRequest : IRequest
       where TResponse : IResult
    {
        TResponse Handle(TRequest request);
    }
}
