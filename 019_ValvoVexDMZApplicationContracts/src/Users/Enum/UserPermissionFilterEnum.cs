/*
 * Filter choices for listing users by permission level, numbered 0 through 6, with AllUsers as 0
 * and so the default.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserPermissionFilterEnum
    {
        AllUsers = 0,
        EndUsers = 1,
        Administrators = 2,
        FileAdmins = 3,
        GroupAdmins = 4,
        TemporaryUsers = 5,
        SysAdmins = 6
    }
}
