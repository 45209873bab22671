/*
 * Minimal user contract: an InstID, a UserPermissionType level, and predicates that test that
 * level against the admin, sys-admin and guest tiers.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Engine
{
    public interface IUser
    {
        int InstID { get; set; }

        UserPermissionType Permission { get; set; }

        bool IsOrgAdminOrHigher();

        bool IsOrgAdmin();

        bool IsSysAdminOrHigher();

        bool IsGuestUser();
    }
}
