using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Content
{
    /// <summary>
    /// Listing of a folder's content. It is successful exactly when Error is null.
    /// </summary>
    public class GetFolderContentResult : IHasErrorResult, IPagedResult, ISortedResult
    {
        public bool IsSuccessful => this.Error == null;

        /// <summary>
        /// Errors container object
        /// </summary>
        public Result.Errors.Error Error { get; set; }

        /// <summary>
        /// Unfold folder content items list.
        /// </summary>
        /// <value>The content.</value>
        public List<FolderContentItemDto> Content { get; set; } = new List<FolderContentItemDto>();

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
        /// Gets or sets the sorted fields.
        /// </summary>
        /// <value>The sorted fields.</value>
        public IList<Contracts.Sorting.SortFieldDto> SortedFields { get; set; }
    }
}
