/*
 * Paged and sorted request for a folder's contents, found by Id. It has the same construction
 * pattern as the other list requests: the empty constructor applies page 1, 25 per page and "name"
 * "asc", and the full constructor chains to it and then reapplies its own arguments through
 * SetPaging and SetSorting.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderContentRequest : IFolderContentListRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public FolderContentRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        public FolderContentRequest(
            string id,
            int page = 1, int perPage = 25,
            string sortField = DEFAULT_SORT_FIELD, string sortDirection = DEFAULT_SORT_DIRECTION
        ) : this()
        {
            this.Id = id;
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }

        public string Id { get; set; }
        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; }
        public string SortDirection { get; set; }

        /// <summary>
        /// Optional extra field beyond the id, paging and sorting members, and neither constructor
        /// sets it.
        /// </summary>
        public string Name { get; set; }
    }
}
