/*
 * Paged, sorted request for the report list, defaulting to page 1, 25 per page, sorted by title
 * ascending. Both constructors go through the SetPaging and SetSorting extensions, so Page and
 * PerPage never keep their zero auto-property defaults.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportListRequest : IPagingRequest, IRequest, ISortingRequest

    {
        private const string DEFAULT_SORT_FIELD = "title";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        /// <summary>
        /// A call with no arguments binds here rather than to the all-defaults overload, giving the
        /// same values.
        /// </summary>
        public ReportListRequest()
        {
            this.SetPaging();
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        public ReportListRequest(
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
    }
}
