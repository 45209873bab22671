/*
 * Paged and sorted request for the files inside the folder given by the int Id, with an optional
 * Name and a NewOnly switch. Defaults are page 1 of 25, sorted by name ascending.
 */
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders.Content
{
    public class GetSubfilesListRequest : IFolderContentListRequest, IIdRequest<int>, IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public GetSubfilesListRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        /// <summary>
        /// Chains to the parameterless constructor and then overwrites paging and sorting. For
        /// example, new GetSubfilesListRequest(5, 3, 10) gives page 3 with 10 items, sorted by name
        /// asc.
        /// </summary>
        public GetSubfilesListRequest(
            int id,
            int page = 1,
            int perPage = 25,
            string sortField = DEFAULT_SORT_FIELD,
            string sortDirection = DEFAULT_SORT_DIRECTION)
            : this()
        {
            this.Id = id;
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }

        public int Id { get; set; }

        public int Page { get; set; }

        public int PerPage { get; set; }

        public string SortField { get; set; }

        public string SortDirection { get; set; }

        /// <summary>
        /// Optional; no constructor sets it, and NewOnly stays false unless assigned.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Determines whether to get the new subfiles only.
        /// </summary>
        public bool NewOnly { get; set; }
    }
}
