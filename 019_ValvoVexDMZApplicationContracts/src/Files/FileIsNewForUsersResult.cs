/*
 * One page of per-user new-flag entries, with the total count, the page number and size actually
 * used, and the applied sort fields.
 */
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    public class FileIsNewForUsersResult : HasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Starts as an empty list, not null.
        /// </summary>
        public List<FileIsNewForUserDto> FileIsNewForUsers { get; set; } = new List<FileIsNewForUserDto>();

        public long TotalItems { get; set; }

        public int ActualPageNumber { get; set; }

        public int CalculatedPageSize { get; set; }

        public IList<SortFieldDto> SortedFields { get; set; }
    }
}
