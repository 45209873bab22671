using System;

namespace ValvoVex.DMZ.Application.Contracts.Users.Enum
{
    [Newtonsoft.Json.JsonConverter(typeof(Common.JoinedNamesEnumConverter))]
    public enum UserPermissionType
    {
        /// <summary>
        /// Values rise with privilege, from 6 to 40.
        /// </summary>
        TemporaryUser = 6,
        User = 10,
        FileAdmin = 20,
        Admin = 30,
        SysAdmin = 40,

        // Used by other parts, with no counterpart above.
        Anonymous = 0,

        // Names other parts use for the same values.
        Guest = TemporaryUser,
        StandardUser = User,
        Auditor = FileAdmin,
        OrgAdmin = Admin,
        CanSend = Admin,
        SuperUser = SysAdmin
    }
}
