/*
 * Runs the report chosen by the inherited Id and asks for one page of its rows, defaulting to page
 * 1 and 25 rows. Unlike the report list, the default sort field is an empty string, while the
 * direction defaults to ascending. Both constructors apply these defaults through the
 * RequestExtensions setters.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportRunRequest : ReportRequest, IPagingRequest, IRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public ReportRunRequest()
        {
            this.SetPaging();
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        public ReportRunRequest(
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
