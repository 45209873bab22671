using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Hosting;
using System.Web.SessionState;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ValvoVex.DMZ.ClassLib.Human.Tests
{
    /// <summary>
    /// An organization in the server's database (the registry's DSN, as the site uses) with an end
    /// user whose home folder (made by the organization) gives it every right; made once per test run.
    /// </summary>
    public class SiteData
    {
        /// <summary>The crypto engine stand-in's own switch: the organization key and password hashes need the engine.</summary>
        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        public const string Password = "Passw0rd!x";
        public int OrgId { get; }
        public string Login { get; }
        public string UserId { get; }
        public int HomeId { get; }
        public string HomePath { get; }
        public string SenderId { get; }
        public string AdminLogin { get; }

        public SiteData()
        {
            Assert.Equal(0, StandInSetLicensed(1));
            // What the site's start-up (067) sets up: the key management client's reply mapping.
            AutoMapper.Mapper.Initialize(cfg => cfg.AddProfile<ValvoVex.DMZ.KeyManagementServiceClient.KeyManagementServiceClientMappingConfiguration>());
            var g = new SILGlobals("HumanTests");
            g.InitGlobals(null);
            g.InitVariables(false);
            Assert.True(g.DBConnected());
            g.objUser.ActAsAutomation(0);
            string tag = Guid.NewGuid().ToString("N").Substring(0, 8);
            string pass = "Pass-" + tag;
            OrgId = g.objEngine.orgEngine.InstAdd("Human org " + tag, pass, pass, "tests");
            Assert.True(OrgId > 0, g.objEngine.ErrorDescription);
            g.objUser.ActAsAutomation(OrgId);
            Login = "hu" + tag;
            UserId = AddUser(g, Login, UserPermissionType.User);
            SenderId = AddUser(g, "sender" + tag, UserPermissionType.User);
            AdminLogin = "admin" + tag;
            AddUser(g, AdminLogin, UserPermissionType.Admin);
            string root = g.objEngine.folderEngine.FolderAddRoot();
            int newId = 0, type = 50, parentNumber = 0, inherit = 0;
            string path = "", mail = "", parent = root;
            bool disableAutoDelete = true, inheritFolderUserPerms = false, notifyDelete = false, caseInsensitive = false;
            HomeId = g.objEngine.folderEngine.FolderAdd("Home " + tag, ref newId, ref type, ref parentNumber, ref path, ref mail, ref disableAutoDelete, ref parent, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, true);
            Assert.True(HomeId > 0, g.objEngine.ErrorDescription);
            Assert.True(g.objEngine.folderEngine.FolderUserAdd(HomeId.ToString(), UserId, (int)SILFolderEngine.FullRights, default(ValvoVex.DMZ.Application.Contracts.Folders.Acls.OverrideBehaviourType),
                false, false, true, false, "", "", 0), g.objEngine.ErrorDescription);
            HomePath = g.objWrap.GetValue("SELECT FolderPath FROM folders WHERE ID=" + HomeId, "FolderPath");
            Assert.True(g.objWrap.DoUpdateQuery("UPDATE users SET HomeFolder=@f WHERE Username=@u", new Dictionary<string, object> { { "@f", HomeId }, { "@u", UserId } }));
            g.CleanupVariables();
        }

        private string AddUser(SILGlobals g, string login, UserPermissionType permission)
        {
            string id = string.Empty, s = string.Empty;
            bool b = false;
            Assert.True(g.objEngine.userEngine.UserAdd(login, ref id, Password, Password, "0", OrgId, login + " name", login + "@example.com",
                "1", (int)permission, "", "", "", ref s, ref s, ref s, ref b, ref s, ref b, ref b, 0, 0, ref s, ref s), g.objEngine.ErrorDescription);
            return id;
        }

        /// <summary>A package from the second user to the test user (with the files of the comma-separated IDs).</summary>
        public string SendPackage(string subject, string attachments = "")
        {
            var g = new SILGlobals("HumanTests");
            g.InitGlobals(null);
            g.InitVariables(false);
            Assert.True(g.objUser.ActAsUser(SenderId));
            string id = g.objEngine.msgEngine.MsgPost(subject, "to:user:" + UserId, "", new CleanedMessage("See the plan.", false), attachments, 0, "", false, 0, 0, "", false, 0);
            Assert.True(id != "0", g.objEngine.ErrorDescription);
            g.CleanupVariables();
            return id;
        }
    }

    /// <summary>A request of a browser: GET with a query, or POST with a body of its own type.</summary>
    internal class BrowserRequest : SimpleWorkerRequest
    {
        private readonly byte[] m_body;
        private readonly string m_type;

        public BrowserRequest(string query, TextWriter output, string type = null, byte[] body = null)
            : base("/", Path.GetTempPath(), "human.aspx", query, output)
        {
            m_type = type;
            m_body = body;
        }

        public override string GetHttpVerbName() => m_body == null ? "GET" : "POST";

        public override string GetKnownRequestHeader(int index)
        {
            if (index == HeaderContentType && m_type != null)
                return m_type;
            if (index == HeaderContentLength && m_body != null)
                return m_body.Length.ToString();
            return base.GetKnownRequestHeader(index);
        }

        public override byte[] GetPreloadedEntityBody() => m_body;

        public override int GetPreloadedEntityBodyLength() => m_body?.Length ?? 0;

        public override bool IsEntireEntityBodyIsPreloaded() => true;

        public override int ReadEntityBody(byte[] buffer, int size) => 0;
    }

    public partial class HumanTests : IClassFixture<SiteData>
    {
        private readonly SiteData m_data;
        private readonly HttpSessionStateContainer m_session;

        public HumanTests(SiteData data)
        {
            m_data = data;
            // One browser per test: its own session, kept across its requests.
            m_session = new HttpSessionStateContainer(Guid.NewGuid().ToString("N").Substring(0, 24), new SessionStateItemCollection(),
                new HttpStaticObjectsCollection(), 20, true, HttpCookieMode.UseCookies, SessionStateMode.InProc, false);
        }

        /// <summary>One request of this browser to human.aspx; the page it gives back, and what was written to the response.</summary>
        private string Human(string query, out string written, string type = null, byte[] body = null)
        {
            var output = new StringWriter();
            var context = new HttpContext(new BrowserRequest(query, output, type, body));
            SessionStateUtility.AddHttpSessionStateToContext(context, m_session);
            string page = new SILHuman().GetHumanHTMLNew(context.Request, context.Response, context.Session, null);
            context.Response.Flush();
            written = output.ToString();
            return page;
        }

        private string Human(string query) => Human(query, out _);

        private string Signon(string password = SiteData.Password, string login = null) =>
            Human("transaction=signon&OrgID=" + m_data.OrgId + "&username=" + (login ?? m_data.Login) + "&password=" + HttpUtility.UrlEncode(password));

        /// <summary>The session's form token a page carries (its forms and download links send it back).</summary>
        private static string Token(string page) => Regex.Match(page, "name=\"csrftoken\" value=\"([0-9a-f]+)\"").Groups[1].Value;

        [Fact]
        public void Signon_ShowsTheHomeFolder_AWrongPasswordTheFormAgain_SignoffEndsTheSession()
        {
            Assert.Contains("name=\"password\"", Human("OrgID=" + m_data.OrgId));

            string refused = Signon("wrong");
            Assert.Contains("statusError", refused);
            Assert.Contains("name=\"password\"", refused);

            string home = Signon();
            Assert.Contains(HttpUtility.HtmlEncode(m_data.HomePath), home);
            Assert.Contains("transaction=signoff", home);
            Assert.Contains(HttpUtility.HtmlEncode(m_data.HomePath), Human(""));

            Assert.Contains("name=\"password\"", Human("transaction=signoff"));
            Assert.Contains("name=\"password\"", Human("Arg12=folder&Arg06=" + m_data.HomeId));
        }

        [Fact]
        public void Upload_IsListedInTheFolder_AndDownloadGivesItsContent_OnlyWithTheFormToken()
        {
            string token = Token(Signon());
            Assert.NotEqual(string.Empty, token);
            const string boundary = "----h19boundary";
            string name = "report-" + Guid.NewGuid().ToString("N").Substring(0, 6) + ".txt";
            Func<string, string> body = t => "--" + boundary + "\r\nContent-Disposition: form-data; name=\"transaction\"\r\n\r\nupload\r\n" +
                          "--" + boundary + "\r\nContent-Disposition: form-data; name=\"csrftoken\"\r\n\r\n" + t + "\r\n" +
                          "--" + boundary + "\r\nContent-Disposition: form-data; name=\"Arg06\"\r\n\r\n" + m_data.HomeId + "\r\n" +
                          "--" + boundary + "\r\nContent-Disposition: form-data; name=\"file\"; filename=\"" + name + "\"\r\nContent-Type: text/plain\r\n\r\nquarterly figures\r\n" +
                          "--" + boundary + "--\r\n";
            string refused = Human("", out _, "multipart/form-data; boundary=" + boundary, Encoding.UTF8.GetBytes(body("0123")));
            Assert.Contains("statusError", refused);
            Assert.DoesNotContain(name, refused);

            string listed = Human("", out _, "multipart/form-data; boundary=" + boundary, Encoding.UTF8.GetBytes(body(token)));
            Assert.Contains("statusInfo", listed);
            Assert.Contains(name, listed);

            Match link = new Regex("transaction=download&amp;(csrftoken=[0-9a-f]+&amp;Arg06=[0-9]+)\">Download").Match(listed, listed.IndexOf(name, StringComparison.Ordinal));
            Assert.True(link.Success);
            Assert.Equal(string.Empty, Human("transaction=download&" + HttpUtility.HtmlDecode(link.Groups[1].Value), out string written));
            Assert.EndsWith("quarterly figures", written);
        }

        [Fact]
        public void PackageOfANotificationMail_IsShownAfterSignon_AndListed()
        {
            string msgId = m_data.SendPackage("Plan " + Guid.NewGuid().ToString("N").Substring(0, 6));
            string subject = Human("Arg12=msghistory&Arg06=" + msgId);
            // Not signed on: the form carries the package on to the page after sign-on.
            Assert.Contains("name=\"Arg12\" value=\"msghistory\"", subject);
            string page = Human("transaction=signon&OrgID=" + m_data.OrgId + "&username=" + m_data.Login + "&password=" + SiteData.Password + "&Arg12=msghistory&Arg06=" + msgId);
            Assert.Contains("See the plan.", page);
            Assert.Contains("Plan ", Human("Arg12=msglist"));
            Assert.Contains("statusError", Human("Arg12=msghistory&Arg06=999999999"));
        }

        [Fact]
        public void PasswordChange_NeedsTheCurrentPassword()
        {
            string token = "&csrftoken=" + Token(Signon());
            Assert.Contains("statusError", Human("transaction=passchange&Arg01=wrong&Arg02=N3w-Passw0rd!&Arg03=N3w-Passw0rd!" + token));
            Assert.Contains("statusInfo", Human("transaction=passchange&Arg01=" + HttpUtility.UrlEncode(SiteData.Password) + "&Arg02=N3w-Passw0rd!&Arg03=N3w-Passw0rd!" + token));
            Human("transaction=signoff");
            Assert.Contains("statusError", Signon());
            token = "&csrftoken=" + Token(Signon("N3w-Passw0rd!"));
            Assert.Contains("statusInfo", Human("transaction=passchange&Arg01=N3w-Passw0rd!&Arg02=" + HttpUtility.UrlEncode(SiteData.Password) + "&Arg03=" + HttpUtility.UrlEncode(SiteData.Password) + token));
        }

        [Fact]
        public void KeyManagementLinkOfTheSystemCheck_IsForTheOrganizationsAdministrators()
        {
            string link = "Arg12=instkeymanagement&Arg06=" + m_data.OrgId;
            Signon();
            Assert.Contains("Only administrators", Human(link));
            Human("transaction=signoff");
            Signon(login: m_data.AdminLogin);
            string page = Human(link);
            Assert.DoesNotContain("Only administrators", page);
            // The rotation state, or why the key management service gave none.
            Assert.True(page.Contains("Key rotation:") || page.Contains("statusError"), page);
        }
    }
}
