/*
 * One page of files, with the total item count, the page number and size actually used, and the
 * sort fields applied.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class GetFileListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<FileDto> Files { get; set; } = new List<FileDto>();

        public long TotalItems { get; set; }

        public int ActualPageNumber { get; set; }

        public int CalculatedPageSize { get; set; }

        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
