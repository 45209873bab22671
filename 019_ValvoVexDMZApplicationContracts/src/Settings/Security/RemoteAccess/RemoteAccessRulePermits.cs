/*
 * Remote access rule targets; the values are 3 and 4, with no zero member.
 */
namespace ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess
{
    public enum RemoteAccessRulePermits
    {
        Admin = 3,
        EndUser = 4
    }
}
