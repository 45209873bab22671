/*
 * Explicit values rise from TemporaryUser to SysAdmin; none is zero, so the default value names no
 * member.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserPermissionEnum
    {
        TemporaryUser = 6,

        User = 10,

        FileAdmin = 20,

        Admin = 30,

        SysAdmin = 40
    }
}
