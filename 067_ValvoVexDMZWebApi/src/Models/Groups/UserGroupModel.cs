/*
 * Group model that also carries the user's relationship to the group.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.WebApi.Models.Groups
{
    public class UserGroupModel : BaseGroupModel
    {
        public GroupUserRelationshipEnum Relationship { get; set; }
    }
}
