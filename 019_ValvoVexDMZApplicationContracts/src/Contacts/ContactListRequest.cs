/*
 * Request for a paged, sorted and searchable contact list. Both constructors set Page and PerPage
 * through SetPaging. The parameterised constructor first chains to the parameterless one, so
 * SetPaging runs twice and the caller's values are applied last. Search, sort field and direction
 * start as empty, "name" and "asc".
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;



namespace ValvoVex.DMZ.Application.Contracts.Contacts
{
    public class ContactListRequest : IPagingRequest, IRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";

        private const string DEFAULT_SORT_DIRECTION = "asc";

        private const string DEFAULT_SEARCH_STRING = "";

        public ContactListRequest()
        {
            this.SetPaging(1, 25);
        }

        /// <summary>
        /// A call with no arguments, new ContactListRequest(), binds to the parameterless
        /// constructor, not this one, because C# prefers the overload that needs no optional
        /// parameters.
        /// </summary>
        public ContactListRequest(int page = 1, int perPage = 25)
            : this()
        {
            // Runs after this() has applied 1 and 25, so (3, 50) ends with Page 3 and PerPage 50.
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }

        public int PerPage { get; set; }

        public string SearchString { get; set; } = "";

        public string SortField { get; set; } = "name";

        public string SortDirection { get; set; } = "asc";
    }
}
