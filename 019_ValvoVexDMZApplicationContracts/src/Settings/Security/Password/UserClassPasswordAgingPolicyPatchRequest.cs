/*
 * Assigns one policy Id to a user permission class; the ApplyToExistingUsers flag is on unless the
 * caller turns it off.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.Password
{
    public class UserClassPasswordAgingPolicyPatchRequest : IRequest
    {
        public UserPermissionType UserPermission { get; set; }
        public int PolicyId { get; set; }
        public bool ApplyToExistingUsers { get; set; } = true;
    }
}
