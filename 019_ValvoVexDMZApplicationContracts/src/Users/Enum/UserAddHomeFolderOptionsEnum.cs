/*
 * Options for a home folder that already exists; AllowIfExists is 0, the default.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserAddHomeFolderOptionsEnum
    {
        AllowIfExists = 0,
        DenyIfExists = 1
    }
}
