using System.Data;
using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.Packages;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// A guest's package (guest sign-on with a package access code): the guestmsgaccess row of the
    /// code (the package, the guest's e-mail address and the validation code of its password)
    /// and the package's organization. The signed-on guest's package is kept in the session.
    /// </summary>
    public partial class SILGuestPackageInfo
    {
        private const string SessionKey = "GuestPackageAccessCode";
        private readonly SILGlobals m_globs;

        public SILGuestPackageInfo(ref SILGlobals globs)
        {
            m_globs = globs;
        }

        public string AccessCode { get; private set; } = string.Empty;

        /// <summary>The package's ID; "0" when no package is loaded.</summary>
        public string PkgID { get; private set; } = "0";

        public int InstID { get; private set; }

        public string EmailAddr { get; private set; } = string.Empty;

        public string ValidationCode { get; private set; } = string.Empty;

        /// <summary>Loads the package the access code opens; false when no package has that code.</summary>
        public bool LoadPackageInfoFromAccessCode(string accessCode)
        {
            AccessCode = string.Empty;
            PkgID = "0";
            InstID = 0;
            EmailAddr = string.Empty;
            ValidationCode = string.Empty;
            if (string.IsNullOrEmpty(accessCode) || m_globs.objWrap?.Connection == null)
                return false;
            DataSet ds = m_globs.objWrap.Connection.DoRead_DS(
                "SELECT guestmsgaccess.MsgID, guestmsgaccess.Email, guestmsgaccess.ValidationCode, messages.InstID FROM guestmsgaccess INNER JOIN messages ON messages.ID=guestmsgaccess.MsgID WHERE guestmsgaccess.AccessCode=@c AND messages.Recalled=0",
                new System.Collections.Generic.Dictionary<string, object> { { "@c", accessCode } }, out string reason);
            if (!string.IsNullOrEmpty(reason) || ds == null || ds.Tables.Count == 0 || ds.Tables[0].Rows.Count == 0)
                return false;
            DataRow r = ds.Tables[0].Rows[0];
            AccessCode = accessCode;
            PkgID = SILDBWrap.MakeNonNull(r["MsgID"], "0");
            InstID = int.Parse(SILDBWrap.MakeNonNull(r["InstID"], "0"), CultureInfo.InvariantCulture);
            EmailAddr = SILDBWrap.MakeNonNull(r["Email"]);
            ValidationCode = SILDBWrap.MakeNonNull(r["ValidationCode"]);
            return true;
        }

        /// <summary>The signed-on guest's package, from the access code the session keeps; false (PkgID "0") when it keeps none.</summary>
        public bool LoadFromSession()
        {
            string code = m_globs.objSession?.GetValue(SessionKey) ?? string.Empty;
            return LoadPackageInfoFromAccessCode(code);
        }

        /// <summary>Keeps the package's access code in the session of the signed-on guest.</summary>
        public void SaveToSession()
        {
            m_globs.objSession?.SetValue(SessionKey, AccessCode);
        }

        /// <summary>Takes over another loaded package (its code, package, organization, address and validation code).</summary>
        public void CopyFromPackageInfo(SILGuestPackageInfo other)
        {
            AccessCode = other.AccessCode;
            PkgID = other.PkgID;
            InstID = other.InstID;
            EmailAddr = other.EmailAddr;
            ValidationCode = other.ValidationCode;
        }

        /// <summary>The package as &lt;GuestPackage&gt; with its ID, organization and the guest's address.</summary>
        public string ToXMLString()
        {
            var sb = new System.Text.StringBuilder();
            SILUtility.StartTag(sb, "GuestPackage");
            SILUtility.MakeTag(sb, "PkgID", PkgID);
            SILUtility.MakeTag(sb, "InstID", InstID);
            SILUtility.MakeTag(sb, "EmailAddr", EmailAddr);
            SILUtility.EndTag(sb, "GuestPackage");
            return sb.ToString();
        }
    }

    /// <summary>Recipients of a package being posted (msgpost): users and groups of the organization with their roles.</summary>
    public class SILMsgRecipientList : System.Collections.Generic.List<SILMsgRecipient>
    {
        /// <summary>Each recipient as &lt;to&gt;, &lt;cc&gt; or &lt;bcc&gt; with its type, ID and name.</summary>
        public string ToXMLString()
        {
            var sb = new System.Text.StringBuilder();
            foreach (SILMsgRecipient r in this)
                sb.Append(RecipientXml(r, r.Role == MsgRecipientRole.Cc ? "cc" : r.Role == MsgRecipientRole.Bcc ? "bcc" : "to", r.Name));
            return sb.ToString();
        }

        internal static string RecipientXml(SILMsgRecipient r, string role, string name)
        {
            bool group = r is SILGroupMsgRecipient, unreg = r is SILUnregMsgRecipient;
            var sb = new System.Text.StringBuilder();
            SILUtility.StartTag(sb, role);
            SILUtility.MakeTag(sb, "type", group ? "group" : unreg ? "unreg" : "user");
            SILUtility.MakeTag(sb, group ? "id" : unreg ? "email" : "username", r.ID);
            SILUtility.MakeTag(sb, group ? "name" : "realname", name ?? string.Empty);
            SILUtility.EndTag(sb, role);
            return sb.ToString();
        }
    }
}
