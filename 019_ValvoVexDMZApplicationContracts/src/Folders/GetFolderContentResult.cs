/*
 * Paged and sorted folder listing result. It implements IHasErrorResult itself instead of
 * inheriting HasErrorResult, so success is computed here.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Sorting;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetFolderContentResult : IHasErrorResult, IPagedResult, ISortedResult
    {
        /// <summary>
        /// True exactly when Error is null, so setting any Error marks the result as failed.
        /// </summary>
        public bool IsSuccessful => this.Error == null;
        public Result.Errors.Error Error { get; set; }
        public long TotalItems { get; set; }
        public int ActualPageNumber { get; set; }
        public int CalculatedPageSize { get; set; }
        public IList<SortFieldDto> SortedFields { get; set; }

        /// <summary>
        /// Initialized empty, so a failed or empty result still returns a list.
        /// </summary>
        public List<FolderContentItemDto> Content { get; set; } = new List<FolderContentItemDto>();
    }
}
