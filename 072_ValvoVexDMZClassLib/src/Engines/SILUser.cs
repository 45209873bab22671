using System;
using System.Data;
using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>A user account as the engines read it from the users table.</summary>
    public partial class SILUser : UserDto
    {
        /// <summary>Secure-note default of new packages (1 = on).</summary>
        public int DefaultSecureNote { get; set; }

        /// <summary>Delivery-receipt default of new packages (1 = on).</summary>
        public int DefaultMsgDelivRcpt { get; set; }

        /// <summary>Longest package expiration in hours the user may choose.</summary>
        public int MaxCustomMsgExpiration { get; set; } = 24 * 30;

        /// <summary>Highest attachment download limit the user may choose.</summary>
        public int MaxCustomDownloadLimit { get; set; } = 100;

        public bool IsTempUser() => Permission == UserPermissionType.TemporaryUser;

        public bool IsEndUserOrHigher() => Permission >= UserPermissionType.User;

        internal static SILUser FromRow(DataRow r)
        {
            var u = new SILUser();
            u.ID = Convert.ToString(r["Username"], CultureInfo.InvariantCulture);
            u.Username = u.ID;
            u.OrgID = Convert.ToInt32(r["InstID"], CultureInfo.InvariantCulture);
            u.LoginName = SILDBWrap.MakeNonNull(r["LoginName"]);
            u.Realname = SILDBWrap.MakeNonNull(r["RealName"]);
            u.Email = SILDBWrap.MakeNonNull(r["Email"]);
            u.Notes = SILDBWrap.MakeNonNull(r["Notes"]);
            int.TryParse(SILDBWrap.MakeNonNull(r["Permission"], "0"), out int perm);
            u.Permission = (UserPermissionType)perm;
            u.Status = SILDBWrap.MakeNonNull(r["Status"]);
            u.StatusNote = SILDBWrap.MakeNonNull(r["StatusNote"]);
            if (r["PasswordChangeStamp"] is DateTime pcs) u.PasswordChangeStamp = pcs;
            if (r["LastLoginStamp"] is DateTime lls) u.LastLoginStamp = lls;
            int.TryParse(SILDBWrap.MakeNonNull(r["ReceivesNotification"], "0"), out int rn);
            u.ReceivesNotification = rn;
            int.TryParse(SILDBWrap.MakeNonNull(r["MustChangePassword"], "0"), out int mcp);
            u.MustChangePassword = mcp;
            int.TryParse(SILDBWrap.MakeNonNull(r["AuthMethod"], "0"), out int am);
            u.AuthMethod = am;
            int.TryParse(SILDBWrap.MakeNonNull(r["EmailFormat"], "0"), out int ef);
            u.EmailFormat = ef;
            if (long.TryParse(SILDBWrap.MakeNonNull(r["Quota"]), out long q)) u.Quota = q;
            u.Language = SILDBWrap.MakeNonNull(r["LangUser"]);
            if (long.TryParse(SILDBWrap.MakeNonNull(r["HomeFolder"]), out long hf)) u.HomeFolderID = hf;
            if (r.Table.Columns.Contains("DefaultFolderID") && long.TryParse(SILDBWrap.MakeNonNull(r["DefaultFolderID"]), out long df)) u.DefaultFolderID = df;
            if (int.TryParse(SILDBWrap.MakeNonNull(r["ExpirationPolicy"]), out int ep)) u.ExpirationPolicy = ep;
            return u;
        }
    }
}
