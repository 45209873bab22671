using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Names a package and its mailbox. Both are strings and neither is checked here.
    /// </summary>
    public class PackageRequest : IIdRequest<string>
    {
        /// <summary>
        /// Gets or sets the identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets the mailbox identifier.
        /// </summary>
        /// <value>
        /// The mailbox identifier.
        /// </value>
        public string MailboxId { get; set; }
        /// <summary>
        /// The parameterless constructor lets serializers build the request and then fill in its
        /// properties.
        /// </summary>
        public PackageRequest() { }
        public PackageRequest(string id, string mailboxId)
        {
            this.Id = id;
            this.MailboxId = mailboxId;
        }
    }
}
