/*
 * One page of reports plus the paging and sorting metadata that the ResultExtensions helpers read;
 * Reports starts as an empty list while SortedFields starts null.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportListResult : HasErrorResult, IPagedResult, ISortedResult

    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
        public IEnumerable<ReportDto> Reports { get; set; } = new List<ReportDto>();
    }
}
