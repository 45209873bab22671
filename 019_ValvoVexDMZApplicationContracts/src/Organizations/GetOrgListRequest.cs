/*
 * Paged request for organizations, sorted by Name ascending through property initializers only,
 * since no constructor calls SetSorting.
 */
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    public class GetOrgListRequest : IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "Name";
        private const string DEFAULT_SORT_DIRECTION = "asc";
        public GetOrgListRequest()
        {
            this.SetPaging(1, 25);
        }

        /// <summary>
        /// Runs this() first, so SetPaging(1, 25) is followed by SetPaging with the caller's
        /// values.
        /// </summary>
        public GetOrgListRequest(
            int page = 1,
            int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
    }
}
