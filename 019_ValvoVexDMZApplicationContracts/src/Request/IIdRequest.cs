/*
 * Request contract carrying a single identifier of generic type T.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Request
{
    public interface IIdRequest<T> : IRequest
    {
        T Id { get; set; }
    }
}
