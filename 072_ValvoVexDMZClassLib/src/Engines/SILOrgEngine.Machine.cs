using System;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Organization transactions of the machine interface: remote access rules (host permits) and the organization list.</summary>
    public partial class SILOrgEngine
    {
        /// <summary>
        /// The organization's remote access rules of the permit type ("all": every type) as
        /// &lt;HostPermit&gt; elements, in priority order within each type.
        /// </summary>
        public string InstListHostAccess(int instid, string permitType)
        {
            Engine.ClearError();
            if (!MaySee(instid))
            {
                Fail(ErrForbidden, "Not allowed to see organization " + instid);
                return string.Empty;
            }
            bool all = string.IsNullOrEmpty(permitType) || permitType.Equals("all", StringComparison.OrdinalIgnoreCase);
            DataTable t = Rows("SELECT * FROM hostpermits WHERE InstID=@i" + (all ? string.Empty : " AND PermitID=@p") + " ORDER BY PermitID, Priority",
                P("@i", instid, "@p", permitType));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "HostPermit");
                foreach (string col in new[] { "ID", "InstID", "PermitID", "Host", "Rule", "Priority", "Comment" })
                    SILUtility.MakeTag(sb, col, S(r, col));
                SILUtility.EndTag(sb, "HostPermit");
            }
            return sb.ToString();
        }

        /// <summary>Removes a rule; the rules after it in its permit type move up one place.</summary>
        public bool InstDeleteHostAccess(int instid, int id)
        {
            Engine.ClearError();
            if (!MayChange(instid))
                return false;
            DataRow r = Row("SELECT PermitID, Priority FROM hostpermits WHERE InstID=@i AND ID=@id", P("@i", instid, "@id", id));
            if (r == null)
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "Remote access rule " + id + " was not found");
            return Exec("DELETE FROM hostpermits WHERE InstID=@i AND ID=@id", P("@i", instid, "@id", id))
                && Exec("UPDATE hostpermits SET Priority=Priority-1 WHERE InstID=@i AND PermitID=@p AND Priority>@pr", P("@i", instid, "@p", I(r, "PermitID"), "@pr", I(r, "Priority")));
        }

        /// <summary>
        /// Swaps a rule's place with another rule of its permit type: the one named by ID, or
        /// the one before ("up") or after ("down") it.
        /// </summary>
        public bool InstSwapHostAccess(int instid, int id, string other)
        {
            Engine.ClearError();
            if (!MayChange(instid))
                return false;
            DataRow a = Row("SELECT ID, PermitID, Priority FROM hostpermits WHERE InstID=@i AND ID=@id", P("@i", instid, "@id", id));
            DataRow b = null;
            if (a != null)
            {
                string o = (other ?? string.Empty).Trim();
                if (o.Equals("up", StringComparison.OrdinalIgnoreCase) || o.Equals("down", StringComparison.OrdinalIgnoreCase))
                    b = Row("SELECT ID, PermitID, Priority FROM hostpermits WHERE InstID=@i AND PermitID=@p AND Priority=@pr",
                        P("@i", instid, "@p", I(a, "PermitID"), "@pr", I(a, "Priority") + (o.Equals("up", StringComparison.OrdinalIgnoreCase) ? -1 : 1)));
                else
                    b = Row("SELECT ID, PermitID, Priority FROM hostpermits WHERE InstID=@i AND PermitID=@p AND CAST(ID AS CHAR)=@o",
                        P("@i", instid, "@p", I(a, "PermitID"), "@o", o));
            }
            if (a == null || b == null)
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "No remote access rule to swap " + id + " with");
            return Exec("UPDATE hostpermits SET Priority=@pr WHERE ID=@id", P("@pr", I(b, "Priority"), "@id", I(a, "ID")))
                && Exec("UPDATE hostpermits SET Priority=@pr WHERE ID=@id", P("@pr", I(a, "Priority"), "@id", I(b, "ID")));
        }

        /// <summary>Every organization (read only) as &lt;Institution&gt; with its ID, name and whether it is the default.</summary>
        public string InstListQuick(string reserved, string reserved2, string reserved3, string reserved4)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT ID, Name, ShortName, DefaultInst FROM institutions ORDER BY Name");
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "Institution");
                SILUtility.MakeTag(sb, "ID", S(r, "ID"));
                SILUtility.MakeTag(sb, "Name", S(r, "Name"));
                SILUtility.MakeTag(sb, "ShortName", S(r, "ShortName"));
                SILUtility.MakeTag(sb, "DefaultInst", I(r, "DefaultInst").ToString(CultureInfo.InvariantCulture));
                SILUtility.EndTag(sb, "Institution");
            }
            return sb.ToString();
        }

        /// <summary>The organization whose base URL names the host (sitegetorginfo without an ID); "" when none does.</summary>
        public string InstGetIDFromHostname(string hostname)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT ID, BaseURL FROM institutions ORDER BY ID");
            if (t == null)
                return string.Empty;
            foreach (DataRow r in t.Rows)
            {
                string url = S(r, "BaseURL");
                string host = Uri.TryCreate(url.Contains("://") ? url : "https://" + url, UriKind.Absolute, out Uri u) ? u.Host : url;
                if (host.Length > 0 && host.Equals(hostname ?? string.Empty, StringComparison.OrdinalIgnoreCase))
                    return S(r, "ID");
            }
            return string.Empty;
        }

        /// <summary>What anyone may know of an organization (before sign-on): &lt;Organization&gt; with its ID, name and languages; empty when there is none.</summary>
        public XmlElement InstGetInstPublicInfoXML(string orgId, XmlDocument doc, string language)
        {
            XmlElement org = doc.CreateElement("Organization");
            var info = string.IsNullOrEmpty(orgId) ? null : InstGetInstPublicInfo(orgId, string.Empty);
            if (info == null)
                return org;
            foreach (var kv in new[] { Tuple.Create("ID", info.Id), Tuple.Create("Name", info.Name), Tuple.Create("Languages", info.Language) })
                org.AppendChild(doc.CreateElement(kv.Item1)).InnerText = kv.Item2 ?? string.Empty;
            return org;
        }

        /// <summary>
        /// The single sign-on identity providers of the signed-on user's organization as
        /// &lt;InstSAMLEntities&gt;&lt;IdP&gt;... with their SAML endpoints, as the SDK (OrgGetSAMLInfo) reads them.
        /// </summary>
        public XmlElement InstGetSAMLEntitiesXML(bool reserved, bool reserved2, XmlDocument doc)
        {
            XmlElement list = doc.CreateElement("InstSAMLEntities");
            foreach (Authentication.Federated.IdPInformation i in LoadIdPs(null, null))
            {
                XmlElement idp = doc.CreateElement("IdP");
                idp.AppendChild(doc.CreateElement("ID")).InnerText = i.DatabaseID;
                idp.AppendChild(doc.CreateElement("Name")).InnerText = i.Name;
                idp.AppendChild(doc.CreateElement("EntityID")).InnerText = i.EntityID;
                XmlNode saml = idp.AppendChild(doc.CreateElement("SAML"));
                foreach (var services in new[] { Tuple.Create("SingleSignonServices", i.SingleSignonEndpoints), Tuple.Create("SingleLogoutServices", i.SingleLogoutEndpoints) })
                {
                    XmlNode container = saml.AppendChild(doc.CreateElement(services.Item1));
                    // The binding by the name the SDK parses (1 HTTP-POST, 2 HTTP-Redirect); others are left out.
                    foreach (var e in services.Item2.Where(e => e.Binding == 1 || e.Binding == 2))
                    {
                        XmlElement endpoint = doc.CreateElement("Endpoint");
                        endpoint.SetAttribute("type", e.Binding == 1 ? "HTTPPost" : "HTTPRedirect");
                        endpoint.AppendChild(doc.CreateElement("Uri")).InnerText = e.EndPoint.AbsoluteUri;
                        container.AppendChild(endpoint);
                    }
                }
                list.AppendChild(idp);
            }
            return list;
        }

        /// <summary>The organization's colour scheme: one of its own schemes, or 0 for the standard one.</summary>
        public bool InstChangeScheme(int orgId, int schemeId)
        {
            Engine.ClearError();
            if (!MayChange(orgId))
                return false;
            if (schemeId != 0 && Count("SELECT COUNT(*) FROM schemes WHERE ID=@s AND InstID=@i", P("@s", schemeId, "@i", orgId)) == 0)
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "Scheme " + schemeId + " was not found");
            return Exec("UPDATE institutions SET SchemeID=@s WHERE ID=@i", P("@s", schemeId, "@i", orgId));
        }

        /// <summary>The organization's message of the day; its stamp is the time of the change.</summary>
        public bool InstChangeMOTD(int orgId, string motd)
        {
            Engine.ClearError();
            if (!MayChange(orgId))
                return false;
            if (!InstIdExists(orgId, false))
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "Organization " + orgId + " was not found");
            return Exec("UPDATE institutions SET MOTD=@m, MOTDStamp=@now WHERE ID=@i", P("@m", motd ?? string.Empty, "@now", DateTime.Now, "@i", orgId));
        }

        /// <summary>
        /// Changes up to three settings of the organization, given as name/value pairs (an empty name
        /// is skipped): each name is a column of the organization's row; its ID, the default mark and
        /// the user limits (InstUpdateMaximumUsers, system administrators only) are not settings.
        /// An unknown name changes nothing.
        /// </summary>
        public bool InstChangeSettings(int orgId, string name1, string value1, string name2, string value2, string name3, string value3)
        {
            Engine.ClearError();
            DataTable columns = Rows("SELECT * FROM institutions WHERE 1=0");
            if (columns == null)
                return false;
            var values = new System.Collections.Generic.Dictionary<string, object>();
            foreach (var pair in new[] { new[] { name1, value1 }, new[] { name2, value2 }, new[] { name3, value3 } })
            {
                if (string.IsNullOrEmpty(pair[0]))
                    continue;
                DataColumn column = columns.Columns[pair[0]];
                if (column == null || column.ColumnName.InList("ID", "DefaultInst", "MaxTotalUsers", "MaxEndUsers", "MaxTempUsers"))
                    return Fail(ErrBadValue, "Unknown organization setting " + pair[0]);
                values[column.ColumnName] = pair[1] ?? string.Empty;
            }
            return values.Count > 0 && SetInst(orgId, values);
        }

        /// <summary>The security banner shown before sign-on: the organization's, or the default organization's for 0.</summary>
        public string InstGetDefaultInstSecInfo(int orgId)
        {
            Engine.ClearError();
            return orgId == 0
                ? Value("SELECT SecurityBanner FROM institutions WHERE DefaultInst=1 ORDER BY ID LIMIT 1")
                : Value("SELECT SecurityBanner FROM institutions WHERE ID=@i", P("@i", orgId));
        }

        private const string LogListStampKey = "LogListNewItemsStamp";

        /// <summary>
        /// The log entries of the administrator's organization (every organization's for a system
        /// administrator) after those the last call in this session gave, up to the time given
        /// (now when none is), as &lt;LogItem&gt; elements, the latest 1000 at most. The time given
        /// is where the next call begins.
        /// </summary>
        internal string LogListNewItems(string until)
        {
            Engine.ClearError();
            if (User.Permission < (int)ValvoVex.DMZ.Application.Contracts.Users.Enum.UserPermissionType.Admin)
            {
                Fail(ErrForbidden, "Only administrators may read the log");
                return string.Empty;
            }
            if (!DateTime.TryParse(until, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime end))
                end = DateTime.Now;
            DateTime.TryParse(Globs.objSession?.GetValue(LogListStampKey), CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime start);
            bool all = User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN;
            DataTable t = Rows("SELECT * FROM (SELECT * FROM log WHERE LogTime>@s AND LogTime<=@e" + (all ? string.Empty : " AND InstID=@i") + " ORDER BY LogTime DESC, ID DESC LIMIT 1000) newest ORDER BY LogTime, ID",
                P("@s", start, "@e", end, "@i", User.InstID));
            if (t == null)
                return string.Empty;
            Globs.objSession?.SetValue(LogListStampKey, end.ToString("s", CultureInfo.InvariantCulture));
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "LogItem");
                SILUtility.MakeTag(sb, "ID", S(r, "ID"));
                SILUtility.MakeTag(sb, "LogTime", SILUtility.MakeStandardTimeDate(D(r, "LogTime")));
                foreach (string col in new[] { "Action", "InstID", "Username", "FolderID", "FolderPath", "FileID", "FileName", "TargetID", "TargetName", "IPAddress", "Error", "Message", "XferSize" })
                    SILUtility.MakeTag(sb, col, S(r, col));
                SILUtility.EndTag(sb, "LogItem");
            }
            return sb.ToString();
        }
    }

    public partial class SILEngine
    {
        /// <summary>New log entries since the last call of the session, up to the time given (loglistnewitems).</summary>
        public string LogListNewItems(string until) => orgEngine.LogListNewItems(until);
    }
}
