using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Content
{
    /// <summary>
    /// Subfolders of one folder page. The result is successful exactly when Error is null.
    /// </summary>
    public class GetSubfoldersListResult : IFolderContentListResult, IHasErrorResult, IPagedResult, ISortedResult
    {
        public bool IsSuccessful => this.Error == null;

        public Result.Errors.Error Error { get; set; }

        /// <summary>
        /// Starts as an empty list, so it is never null even on an error result.
        /// </summary>
        public List<FolderDto> Folders { get; set; } = new List<FolderDto>();

        /// <summary>
        /// Gets or sets the total items.
        /// </summary>
        /// <value>The total items.</value>
        public long TotalItems { get; set; }

        /// <summary>
        /// Gets or sets the index of the actual page.
        /// </summary>
        /// <value>The index of the actual page.</value>
        public int ActualPageNumber { get; set; }

        /// <summary>
        /// Gets or sets the size of the calculated page.
        /// </summary>
        /// <value>The size of the calculated page.</value>
        public int CalculatedPageSize { get; set; }

        /// <summary>
        /// Sort fields as actually applied to the listing.
        /// </summary>
        public IList<Contracts.Sorting.SortFieldDto> SortedFields { get; set; }
    }
}
