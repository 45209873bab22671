using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Request to move a package
    /// </summary>
    public class MovePackageRequest : IIdRequest<string>
    {
        /// <summary>
        /// Gets or sets the destination mailbox identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public string Id { get; set; }
        /// <summary>
        /// Gets or sets the package identifier.
        /// </summary>
        /// <value>
        /// The package identifier.
        /// </value>
        public string PackageId { get; set; }
        /// <summary>
        /// Gets or sets the source mailbox identifier.
        /// </summary>
        /// <value>
        /// The source mailbox identifier.
        /// </value>
        public string SourceMailboxId { get; set; }
    }
}
