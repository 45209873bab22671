/*
 * Paged and sorted request for the files under a folder, found by Id. The empty constructor
 * applies page 1, 25 per page and "name" "asc" through SetPaging and SetSorting. The full
 * constructor chains to it and then reapplies its own arguments, which default to those same
 * values.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class GetSubfilesListRequest : IFolderContentListRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public GetSubfilesListRequest()
        {
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        public GetSubfilesListRequest(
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
        /// Extra fields that neither constructor sets: Name stays null, and NewOnly stays false
        /// unless it is assigned.
        /// </summary>
        public string Name { get; set; }
        public bool NewOnly { get; set; }
    }
}
