/*
 * Paging request for a user's groups, identified by Id.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Users
{
    public class UserGroupsRequest : IPagingRequest, IRequest
    {
        public UserGroupsRequest() => this.SetPaging();
        /// <summary>
        /// Does not chain to the parameterless constructor, so SetPaging runs only once, with the
        /// given values.
        /// </summary>
        public UserGroupsRequest(int page = 1, int perPage = 25) => this.SetPaging(page, perPage);
        public int Page { get; set; }
        public int PerPage { get; set; }
        public string? Id { get; set; }
    }
}
