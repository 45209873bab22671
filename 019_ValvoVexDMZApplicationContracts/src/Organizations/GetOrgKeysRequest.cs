/*
 * Paged, sorted request for an organization's keys, defaulting to page 1, 25 per page, newest
 * timestamp first. Both constructors call SetPaging and SetSorting.
 */
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class GetOrgKeysRequest : OrgRequest, IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "timestamp";
        private const string DEFAULT_SORT_DIRECTION = "desc";
        public GetOrgKeysRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        /// <summary>
        /// This constructor does not chain to this() or base(id), so it calls both setters itself
        /// and assigns the inherited OrgId directly.
        /// </summary>
        public GetOrgKeysRequest(
            int id,
            int page = 1,
            int perPage = 25,
            string sortField = DEFAULT_SORT_FIELD,
            string sortDirection = DEFAULT_SORT_DIRECTION)
        {
            this.OrgId = id;
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
    }
}
