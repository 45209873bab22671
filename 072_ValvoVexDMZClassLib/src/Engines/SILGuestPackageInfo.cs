namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// A guest's package (guest sign-on with a package access code). Not built yet: the guest
    /// access pages and transactions come with the browser interface; each member fails plainly.
    /// </summary>
    public class SILGuestPackageInfo
    {
        public SILGuestPackageInfo(ref SILGlobals globs)
        {
        }

        public object LoadPackageInfoFromAccessCode(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.LoadPackageInfoFromAccessCode is not built yet");

        public object LoadFromSession(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.LoadFromSession is not built yet");

        public object SaveToSession(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.SaveToSession is not built yet");

        public object ToXMLString(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.ToXMLString is not built yet");

        public object InstID(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.InstID is not built yet");

        public string EmailAddr => throw new System.NotSupportedException("SILGuestPackageInfo.EmailAddr is not built yet");

        public object PkgID(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.PkgID is not built yet");

        public object ValidationCode(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.ValidationCode is not built yet");

        public object AccessCode(params object[] args) => throw new System.NotSupportedException("SILGuestPackageInfo.AccessCode is not built yet");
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
            bool group = r is SILGroupMsgRecipient;
            var sb = new System.Text.StringBuilder();
            SILUtility.StartTag(sb, role);
            SILUtility.MakeTag(sb, "type", group ? "group" : "user");
            SILUtility.MakeTag(sb, group ? "id" : "username", r.ID);
            SILUtility.MakeTag(sb, group ? "name" : "realname", name ?? string.Empty);
            SILUtility.EndTag(sb, role);
            return sb.ToString();
        }
    }
}
