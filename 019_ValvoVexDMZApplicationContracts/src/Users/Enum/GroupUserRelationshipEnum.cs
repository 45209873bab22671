/*
 * Group relationship values; no member is 0, so the default names neither.
 */
using System;

namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    public enum GroupUserRelationshipEnum
    {
        Member = 1,
        GroupAdmin = 2
    }
}
