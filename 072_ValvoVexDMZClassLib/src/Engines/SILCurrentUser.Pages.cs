using System;
using System.Data;
using System.Globalization;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The signed-on user as the site's pages take it from the session (testsettings, viewaddrbook, ajax ...).</summary>
    public partial class SILCurrentUser
    {
        /// <summary>Success of fillInfo (the task result code for success).</summary>
        public const int FILLINFO_OK = 40;

        /// <summary>
        /// Makes the user named in the session the current user (its row, organization and home
        /// folder): 40 when it is an active user, else the error code (2050). The other arguments
        /// are kept for the callers' form: the session row has already been checked where needed.
        /// </summary>
        public int fillInfo(string username, bool reserved = false, string reserved2 = "", bool reserved3 = false)
        {
            if (string.IsNullOrEmpty(username) || username == ANONYMOUS_USERNAME || !ActAs(username))
            {
                ErrorCode = 2050;
                ErrorDescription = m_globs.objI11N.GetMsg(42000);
                return ErrorCode;
            }
            HomeFolderPath = string.Empty;
            HomeFolderName = string.Empty;
            if (HomeFolderID > 0)
            {
                DataTable t = Query("SELECT Name, FolderPath FROM folders WHERE ID=@f", Parms("@f", HomeFolderID));
                if (t != null && t.Rows.Count > 0)
                {
                    HomeFolderName = SILDBWrap.MakeNonNull(t.Rows[0]["Name"]);
                    HomeFolderPath = SILDBWrap.MakeNonNull(t.Rows[0]["FolderPath"]);
                }
            }
            return FILLINFO_OK;
        }

        /// <summary>Only a system administrator.</summary>
        public bool IsSysAdmin => Permission >= PERMISSION_SYSADMIN;

        /// <summary>Whether the organization requires full names to be unique (institutions.RequireUniqueFullNames).</summary>
        public int InstRequireUniqueFullNames => int.TryParse(Inst["RequireUniqueFullNames"], out int v) ? v : 0;

        /// <summary>
        /// The identity of the caller for the pages' XML: organization, user names, permission,
        /// language and the session's CSRF token, each element name prefixed with
        /// <paramref name="prefix"/>.
        /// </summary>
        public string XMLIdentity(string prefix = "")
        {
            var sb = new StringBuilder();
            Action<string, object> tag = (name, value) => SILUtility.MakeTag(sb, prefix + name, value);
            tag("InstID", InstID);
            tag("OrgName", InstName);
            tag("Username", Username);
            tag("LoginName", LoginName);
            tag("RealName", Realname);
            tag("Email", Email);
            tag("Permission", Permission);
            tag("IsAdmin", IsOrgAdminOrHigher() ? 1 : 0);
            tag("Language", m_globs.GetLangCode());
            tag("CsrfToken", m_globs.objUtility.GetCT());
            return sb.ToString();
        }

        /// <summary>
        /// Whether the caller may act for another user of the organization ("sendas", "viewmsgs"):
        /// always for itself; administrators for the users of their organization (system
        /// administrators for any). The last argument, a permission level, is kept for the callers' form.
        /// </summary>
        public bool MayXUser(string username, int instId, string action, int reserved)
        {
            if (string.IsNullOrEmpty(username))
                return false;
            if (string.Equals(username, Username, StringComparison.OrdinalIgnoreCase)
                || string.Equals(username, LoginName, StringComparison.OrdinalIgnoreCase))
                return true;
            if (Permission >= PERMISSION_SYSADMIN)
                return true;
            if (Permission < (int)UserPermissionType.Admin || instId != InstID)
                return false;
            DataTable t = Query("SELECT COUNT(*) FROM users WHERE (Username=@u OR LoginName=@u) AND InstID=@i AND Deleted=0",
                Parms("@u", username, "@i", instId));
            return t != null && t.Rows.Count > 0 && Convert.ToInt64(t.Rows[0][0], CultureInfo.InvariantCulture) > 0;
        }
    }

    public partial class SILUser
    {
        /// <summary>Name of the user's home folder (filled by fillInfo).</summary>
        public string HomeFolderName { get; set; } = string.Empty;

        /// <summary>Path of the user's home folder (filled by fillInfo).</summary>
        public string HomeFolderPath { get; set; } = string.Empty;

        /// <summary>An organization administrator or higher (the signed-on user by its own permission).</summary>
        public bool IsOrgAdminOrHigher() => this is SILCurrentUser current ? current.IsOrgAdminOrHigher() : Permission >= UserPermissionType.Admin;
    }
}
