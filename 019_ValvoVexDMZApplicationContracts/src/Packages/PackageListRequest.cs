/*
 * Paged, sorted request for packages, defaulting to page 1, 25 per page, sorted by sendStamp
 * ascending. Optional filters: new packages only, sent-to and received-from lists, and a mailbox
 * id.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Packages
{
    /// <summary>
    /// Request to retrieve packages and optionally filter the results based on passed arguments
    /// </summary>
    public class PackageListRequest : IPagingRequest, IRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "sendStamp";
        private const string DEFAULT_SORT_DIRECTION = "asc";
        public PackageListRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        /// <summary>
        /// Does not chain to the parameterless constructor, so it calls SetPaging and SetSorting
        /// itself.
        /// </summary>
        public PackageListRequest(
            int page = 1,
            int perPage = 25,
            string sortField = DEFAULT_SORT_FIELD,
            string sortDirection = DEFAULT_SORT_DIRECTION)
        {
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
        public bool NewOnly { get; set; } = false;

        /// <summary>
        /// Sender and recipient filters start as empty arrays rather than null. MailboxId has no
        /// initializer, so it stays null until set.
        /// </summary>
        public string[] SentTo { get; set; } = new string[0];

        public string[] ReceivedFrom { get; set; } = new string[0];
        /// <summary>
        /// Gets or sets the mailbox identifier.
        /// </summary>
        /// <value>
        /// The mailbox identifier.
        /// </value>
        public string MailboxId { get; set; }
    }
}
