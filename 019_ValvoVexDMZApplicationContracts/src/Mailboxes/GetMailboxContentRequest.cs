/*
 * Request identified only by a string Id, exposed through IIdRequest<string>.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    public class GetMailboxContentRequest : IIdRequest<string>
    {
        public string Id { get; set; }
    }
}
