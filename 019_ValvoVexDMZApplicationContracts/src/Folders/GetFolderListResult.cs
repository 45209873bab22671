/*
 * One page of folders, plus the total count, actual page number, computed page size and the sort
 * fields applied. Folders starts as an empty list, so it is not null by default.
 */
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderListResult : HasErrorResult, IPagedResult, ISortedResult
    {
        public List<FolderDto> Folders { get; set; } = new List<FolderDto> { };

        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
