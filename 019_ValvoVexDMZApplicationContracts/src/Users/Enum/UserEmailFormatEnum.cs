/*
 * Email format choice; no member is 0, so the default names neither.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserEmailFormatEnum
    {
        HTML = 1,
        Text = 2
    }
}
