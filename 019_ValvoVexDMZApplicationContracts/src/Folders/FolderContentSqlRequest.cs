using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    /// <summary>
    /// A request to retrieve a listing of contents within a folder.
    /// </summary>
    public class FolderContentSqlRequest : IFolderContentListRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        /// <summary>
        /// Defaults are page 1, 25 per page, sorted by name ascending, so a bare request still
        /// pages and sorts.
        /// </summary>
        public FolderContentSqlRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        /// <summary>
        /// Creates request specifying paging parameters
        /// </summary>
        /// <param name="id">folder identifier</param>
        /// <param name="page">requested page</param>
        /// <param name="perPage">number of listings to return in a page</param>
        /// <param name="sortField">sorting by field</param>
        /// <param name="sortDirection">sorting direction</param>
        public FolderContentSqlRequest(string id, int page = 1, int perPage = 25, string sortField = DEFAULT_SORT_FIELD, string sortDirection = DEFAULT_SORT_DIRECTION) : this()
        {
            Id = id;
            // Values are passed as given, so any range checking is left to SetPaging.
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }

        /// <inheritdoc/>
        public string Id { get; set; }

        /// <inheritdoc/>
        public int Page { get; set; }

        /// <inheritdoc/>
        public int PerPage { get; set; }

        /// <inheritdoc/>
        public string SortField { get; set; }

        /// <inheritdoc/>
        public string SortDirection { get; set; }

        /// <inheritdoc/>
        public string Name { get; set; }
    }
}
