/*
 * Request contract carrying a page number and page size, with no range enforced here.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Request
{
    public interface IPagingRequest : IRequest
    {
        int Page { get; set; }
        int PerPage { get; set; }
    }
}
