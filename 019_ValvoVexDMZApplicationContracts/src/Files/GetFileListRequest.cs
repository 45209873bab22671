using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Files
{
    /// <summary>
    /// Paged list of files across folders. The defaults are page 1, 25 per page, and sorting by
    /// "path" ascending.
    /// </summary>
    public class GetFileListRequest : IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "path";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        /// <summary>
        /// Sorting defaults come from the property initializers, because the constructors set only
        /// paging.
        /// </summary>
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;

        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;

        public GetFileListRequest()
        {
            this.SetPaging(1, 25);
        }

        /// <summary>
        /// Both arguments are optional, so new GetFileListRequest() resolves to the parameterless
        /// constructor.
        /// </summary>
        public GetFileListRequest(
            int page = 1,
            int perPage = 25)
            : this()
        {
            this.SetPaging(page, perPage);
        }

        /// <summary>
        /// Gets or sets the page.
        /// </summary>
        /// <value>The page.</value>
        public int Page { get; set; }

        /// <summary>
        /// Gets or sets the number of items per page.
        /// </summary>
        /// <value>The number of items per page.</value>
        public int PerPage { get; set; }

        /// <summary>
        /// Determines whether to get the new files only.
        /// </summary>
        public bool NewOnly { get; set; }
    }
}
