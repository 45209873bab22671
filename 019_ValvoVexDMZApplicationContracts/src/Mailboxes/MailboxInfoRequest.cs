using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Mailboxes
{
    /// <summary>
    /// Request to retrieve information about a given mailbox
    /// </summary>
    public class MailboxInfoRequest : IIdRequest<string>
    {
        /// <summary>
        /// Id names the mailbox whose details are to be returned.
        /// </summary>
        public string Id { get; set; }
    }
}
