/*
 * Update request contract that reports whether any fields are set to change.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Request
{
    public interface IUpdateRequest : IRequest
    {
        bool HasFieldsToUpdate();
    }
}
