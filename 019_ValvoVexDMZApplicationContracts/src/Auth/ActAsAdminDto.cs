/*
 * Plain data pair of an organisation id and a user permission level.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Auth
{
    public class ActAsAdminDto
    {
        public int OrgId { get; set; }
        public UserPermissionType Permission { get; set; }
    }
}
