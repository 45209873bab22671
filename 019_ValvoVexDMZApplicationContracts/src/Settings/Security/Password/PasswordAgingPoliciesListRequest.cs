/*
 * Paged, sorted request for password aging policies, defaulting to name ascending, page 1, 25 per
 * page.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class PasswordAgingPoliciesListRequest : IPagingRequest, IRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;

        public PasswordAgingPoliciesListRequest()
        {
            this.SetPaging();
        }

        /// <summary>
        /// Chains to the parameterless constructor, so paging is set twice and the second call
        /// wins; sorting comes only from the property initializers.
        /// </summary>
        public PasswordAgingPoliciesListRequest(int page = 1, int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
    }
}
