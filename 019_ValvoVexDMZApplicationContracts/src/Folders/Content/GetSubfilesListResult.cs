using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Content
{
    /// <summary>
    /// Files of one folder page. The result is successful exactly when Error is null.
    /// </summary>
    public class GetSubfilesListResult : IFolderContentListResult, IHasErrorResult, IPagedResult, ISortedResult
    {
        public bool IsSuccessful => this.Error == null;

        public Result.Errors.Error Error { get; set; }

        /// <summary>
        /// Unfold folder subfiles list.
        /// </summary>
        /// <value>The files.</value>
        public List<FileDto> Files { get; set; } = new List<FileDto>();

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
