/*
 * Account status values; Active is 0 and therefore the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserStatusEnum
    {
        Active = 0,
        Suspended = 1,
        Template = 2,
    }
}
