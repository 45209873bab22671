/*
 * Paged request for a file's public links, sorted by creationDate ascending through property
 * initializers. Id, the file, is set by no constructor, so it stays null until assigned.
 */
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.PublicLink
{
    public class GetFilePublicLinkListRequest : IPagingRequest, ISortingRequest
    {
        private const string DEFAULT_SORT_FIELD = "creationDate";
        private const string DEFAULT_SORT_DIRECTION = "asc";
        public GetFilePublicLinkListRequest()
        {
            this.SetPaging(1, 25);
        }

        /// <summary>
        /// Runs this() first, so the caller's page and perPage reach SetPaging last.
        /// </summary>
        public GetFilePublicLinkListRequest(
            int page = 1,
            int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        /// <summary>
        /// File id
        /// </summary>
        public string Id { get; set; }
        public int Page { get; set; }
        public int PerPage { get; set; }
        public string SortField { get; set; } = DEFAULT_SORT_FIELD;
        public string SortDirection { get; set; } = DEFAULT_SORT_DIRECTION;
    }
}
