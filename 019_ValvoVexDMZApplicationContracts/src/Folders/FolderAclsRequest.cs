/*
 * Describes a paged, sorted query for one folder's ACL entries, identified by a string Id.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Folders
{
    public class FolderAclsRequest : IIdRequest<string>, IRequest, IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "name";
        private const string DEFAULT_SORT_DIRECTION = "asc";

        public string Id { get; set; }
        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; }
        public string SortDirection { get; set; }

        public FolderAclsRequest()
        {
            // These defaults apply whenever the request is built without arguments, for example
            // when it is deserialized.
            this.SetPaging(1, 25);
            this.SetSorting(DEFAULT_SORT_FIELD, DEFAULT_SORT_DIRECTION);
        }

        /// <summary>
        /// Chains to the parameterless constructor, so the defaults are set first and then
        /// overwritten by the arguments. With only an id, page 1, 25 per page and "name" ascending
        /// are applied again.
        /// </summary>
        public FolderAclsRequest(string id, int page = 1, int perPage = 25, string sortField = DEFAULT_SORT_FIELD, string sortDirection = DEFAULT_SORT_DIRECTION) : this()
        {
            this.Id = id;
            this.SetPaging(page, perPage);
            this.SetSorting(sortField, sortDirection);
        }
    }
}
