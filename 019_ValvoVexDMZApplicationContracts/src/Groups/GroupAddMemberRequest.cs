/*
 * Names a group by string Id, along with the user ids to add to it in one call.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GroupAddMemberRequest : IRequest
    {
        public string Id { get; set; }
        public string[] UserIds { get; set; }
    }
}
