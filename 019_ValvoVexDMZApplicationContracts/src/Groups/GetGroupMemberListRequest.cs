/*
 * Asks for a page of a group's members, with the group named by a string Id. Both constructors run
 * SetPaging, and the second one chains to the first and then passes its own page and perPage.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;
using System;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GetGroupMemberListRequest : IPagingRequest, IRequest, IIdRequest<String>
    {
        public GetGroupMemberListRequest()
        {
            this.SetPaging();
        }

        public GetGroupMemberListRequest(string id, int page = 1, int perPage = 25) : this()
        {
            this.Id = id;
            this.SetPaging(page, perPage);
        }

        public String Id { get; set; }
        public int Page { get; set; }
        public int PerPage { get; set; }
    }
}
