/*
 * Asks for a page of groups. The second constructor chains to the parameterless one and then
 * passes page (default 1) and perPage (default 25) to SetPaging.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GetGroupsListRequest : IPagingRequest, IRequest
    {
        public GetGroupsListRequest()
        {
            this.SetPaging();
        }

        public GetGroupsListRequest(int page = 1, int perPage = 25) : this()
        {
            this.SetPaging(page, perPage);
        }

        public int Page { get; set; }
        public int PerPage { get; set; }
    }
}
