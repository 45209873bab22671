/*
 * Paged, sorted output of a report run. Each element of ReportsRunResults is one row, itself a
 * sequence of named column values; the outer list starts empty and SortedFields starts null.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    public class ReportRunResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
        public IEnumerable<IEnumerable<ReportRunColumnResultDto>> ReportsRunResults { get; set; } = new List<IEnumerable<ReportRunColumnResultDto>>();
    }
}
