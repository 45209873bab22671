/*
 * Asks to set the expiration policy PolicyId for one user permission class; ApplyToExistingUsers
 * is true unless a caller clears it.
 */
using ValvoVex.DMZ.Application.Contracts.Infrastructure.CQRS;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth
{
    public class UserClassExpirationPolicyPatchRequest : IRequest
    {
        public UserPermissionType UserPermission { get; set; }
        public int PolicyId { get; set; }
        public bool ApplyToExistingUsers { get; set; } = true;
    }
}
