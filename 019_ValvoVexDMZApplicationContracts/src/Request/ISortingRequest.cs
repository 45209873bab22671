/*
 * Request contract carrying the sort field name and the direction, both as plain strings rather
 * than SortDirectionEnum.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Request
{
    public interface ISortingRequest : IRequest
    {
        string SortField { get; set; }
        string SortDirection { get; set; }
    }
}
