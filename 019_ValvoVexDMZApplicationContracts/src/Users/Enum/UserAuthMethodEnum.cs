/*
 * Authentication method options; Both is 0, not a bitwise mix of 20 and 10.
 */
namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserAuthMethodEnum
    {
        ValvoVexOnly = 20,
        ExternalOnly = 10,
        Both = 0 // ValvoVexOnly and ExternalOnly
    }
}
