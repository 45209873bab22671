/*
 * Filter choices for listing users by status; AllUsers is 0, the default.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum UserStatusFilterEnum
    {
        AllUsers = 0,
        ActiveUsers = 1,
        InactiveUsers = 2,
        NeverSignedOnUsers = 3,
        TemplateUsers = 4
    }
}
