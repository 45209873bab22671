/*
 * Request with no fields, so it carries no filter or paging.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    public class GetMailboxListRequest : IRequest
    {
    }
}
