/*
 * Removes one user, given by UserId, from the group named by the string Id. The two-argument
 * constructor fills both, and the parameterless one leaves both null.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Request;

namespace ValvoVex.DMZ.Application.Contracts.Groups
{
    public class GroupRemoveMemberRequest : IIdRequest<string>, IRequest
    {
        public GroupRemoveMemberRequest() { }

        public GroupRemoveMemberRequest(string id, string userId)
        {
            Id = id;
            UserId = userId;
        }

        public string Id { get; set; }
        public string UserId { get; set; }
    }
}
