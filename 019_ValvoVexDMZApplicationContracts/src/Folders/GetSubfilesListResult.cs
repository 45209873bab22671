/*
 * Paged and sorted list of files under a folder.
 */
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetSubfilesListResult : IFolderContentListResult, IHasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// Success is derived from Error, which means the result fails as soon as an Error is set
        /// and succeeds while Error is null.
        /// </summary>
        public bool IsSuccessful => this.Error == null;
        public Result.Errors.Error Error { get; set; }
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }

        /// <summary>
        /// Initialized to an empty list, so the property is non-null even when no files are
        /// returned.
        /// </summary>
        public List<FileDto> Files { get; set; } = new List<FileDto>();
    }
}
