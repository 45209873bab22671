/*
 * Standalone paging and sorting metadata. Page number and size start at 1 and sorted fields empty,
 * unlike the list results here, where they start at 0 and null.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Result
{
    public class OutCollectionInfo : IPagedResult, ISortedResult
    {
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; } = 1;
        public int CalculatedPageSize { get; set; } = 1;
        public IList<SortFieldDto> SortedFields { get; set; } = new List<SortFieldDto>();
    }
}
