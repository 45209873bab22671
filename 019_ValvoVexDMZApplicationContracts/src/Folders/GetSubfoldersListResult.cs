/*
 * Paged and sorted list of the subfolders under a folder.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetSubfoldersListResult : IFolderContentListResult, IHasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// True only while Error is null, because there is no separate success flag.
        /// </summary>
        public bool IsSuccessful => this.Error == null;
        public Result.Errors.Error Error { get; set; }
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }

        /// <summary>
        /// Initialized empty, so it is never null even on failure.
        /// </summary>
        public List<FolderDto> Folders { get; set; } = new List<FolderDto>();
    }
}
