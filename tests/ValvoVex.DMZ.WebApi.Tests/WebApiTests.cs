using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using System.Web.Hosting;
using Owin.Builder;
using Newtonsoft.Json.Linq;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.WebApi;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ValvoVex.DMZ.WebApi.Tests
{
    using AppFunc = Func<IDictionary<string, object>, Task>;

    /// <summary>
    /// The REST API as the site runs it (067's Startup: exception middleware, token server, bearer
    /// authentication, session step, Web API with the real handlers) on the set-up server's
    /// database, called in memory with OWIN environments. One organization with an administrator
    /// per test run; the crypto engine stand-in is switched to licensed by the tests' own call, so
    /// passwords can be hashed and checked.
    /// </summary>
    public class Api
    {
        public const string Password = "Passw0rd!x";
        private static readonly object Lock = new object();
        private static Pipeline s_pipeline;

        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        public int OrgId { get; }
        public string Login { get; }

        public Api()
        {
            Assert.Equal(0, StandInSetLicensed(1));
            var globs = new SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            globs.InitVariables(false);
            Assert.True(globs.DBConnected());
            globs.objUser.ActAsAutomation(0);
            string pass = "Pass-" + Guid.NewGuid().ToString("N");
            OrgId = globs.objEngine.orgEngine.InstAdd("Api " + Guid.NewGuid().ToString("N").Substring(0, 8), pass, pass, "tests");
            Assert.True(OrgId > 0, globs.objEngine.ErrorDescription);
            globs.objUser.ActAsAutomation(OrgId);
            Login = "adm" + Guid.NewGuid().ToString("N").Substring(0, 8);
            string id = string.Empty, s = string.Empty;
            bool b = false;
            Assert.True(globs.objEngine.userEngine.UserAdd(Login, ref id, Password, Password, "0", OrgId, "Api admin", Login + "@example.com",
                "1", (int)UserPermissionType.Admin, "", "", "", ref s, ref s, ref s, ref b, ref s, ref b, ref b, 0, 0, ref s, ref s), globs.objEngine.ErrorDescription);
            globs.CleanupVariables();

            lock (Lock)
            {
                if (s_pipeline == null)
                {
                    s_pipeline = Pipeline.Start();
                }
            }
        }

        /// <summary>Sends one request through the pipeline; the answer's status and JSON body (null when empty).</summary>
        public (int Status, JToken Body) Send(string method, string path, string form = null, string token = null, string json = null)
        {
            string[] answer = s_pipeline.Send(method, path, form, token, json);
            return (int.Parse(answer[0]), answer[1].Length == 0 ? null : JToken.Parse(answer[1]));
        }

        public JToken Token(string form)
        {
            var (status, body) = Send("POST", "/api/v1/token", form);
            Assert.True(status == 200, status + " " + body);
            return body;
        }

        public string SignOn() => (string)Token($"grant_type=password&username={Login}&password={Password}&orgid={OrgId}")["access_token"];
    }

    /// <summary>
    /// The REST API's OWIN pipeline in an ASP.NET domain of its own (System.Web hosting, as in the
    /// site; its folder is the test output with web.config and bin/), called with in-memory OWIN
    /// environments and a request context per call.
    /// </summary>
    public class Pipeline : MarshalByRefObject
    {
        private AppFunc _app;

        /// <summary>A site folder of that name in the temp folder: the tests' web.config and, as its bin/, the test output.</summary>
        public static string SiteFolder(string name)
        {
            string output = AppDomain.CurrentDomain.BaseDirectory;
            string site = Path.Combine(Path.GetTempPath(), name);
            Directory.CreateDirectory(site);
            File.Copy(Path.Combine(output, "web.config"), Path.Combine(site, "web.config"), true);
            // The domain loads its assemblies from the site's bin/: the test output itself.
            using (var ln = System.Diagnostics.Process.Start("ln", $"-sfn \"{output.TrimEnd('/')}\" \"{Path.Combine(site, "bin")}\""))
            {
                ln.WaitForExit();
                Assert.Equal(0, ln.ExitCode);
            }
            return site;
        }

        public static Pipeline Start()
        {
            string site = SiteFolder("webapi-tests-site");
            var pipeline = (Pipeline)ApplicationHost.CreateApplicationHost(typeof(Pipeline), "/", site);
            pipeline.Build();
            return pipeline;
        }

        public override object InitializeLifetimeService() => null;

        private void Build()
        {
            HttpContext.Current = NewContext("/");
            var builder = new AppBuilder();
            new Startup().Configuration(builder);
            _app = (AppFunc)builder.Build(typeof(AppFunc));
        }

        private static HttpContext NewContext(string path)
        {
            var context = new HttpContext(new HttpRequest("", "https://localhost" + path, ""), new HttpResponse(new StringWriter()));
            context.ApplicationInstance = new HttpApplication();
            return context;
        }

        public string[] Send(string method, string path, string form, string token, string json)
        {
            string query = string.Empty;
            int q = path.IndexOf('?');
            if (q >= 0)
            {
                query = path.Substring(q + 1);
                path = path.Substring(0, q);
            }
            var headers = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase) { { "Host", new[] { "localhost" } } };
            byte[] body = new byte[0];
            if (form != null)
            {
                body = Encoding.UTF8.GetBytes(form);
                headers["Content-Type"] = new[] { "application/x-www-form-urlencoded" };
            }
            else if (json != null)
            {
                body = Encoding.UTF8.GetBytes(json);
                headers["Content-Type"] = new[] { "application/json" };
            }
            headers["Content-Length"] = new[] { body.Length.ToString() };
            if (token != null)
            {
                headers["Authorization"] = new[] { "Bearer " + token };
            }

            HttpContext context = NewContext(path);
            HttpContext.Current = context;
            var responseBody = new MemoryStream();
            var env = new Dictionary<string, object>(StringComparer.Ordinal)
            {
                { "owin.RequestMethod", method },
                { "owin.RequestScheme", "https" },
                { "owin.RequestPathBase", "" },
                { "owin.RequestPath", path },
                { "owin.RequestQueryString", query },
                { "owin.RequestProtocol", "HTTP/1.1" },
                { "owin.RequestHeaders", headers },
                { "owin.RequestBody", new MemoryStream(body) },
                { "owin.ResponseHeaders", new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase) },
                { "owin.ResponseBody", responseBody },
                { "owin.CallCancelled", System.Threading.CancellationToken.None },
                { "server.RemoteIpAddress", "127.0.0.1" },
                { "server.IsLocal", true },
                // An anonymous caller, as System.Web hands it on before any sign-on.
                { "server.User", new System.Security.Principal.GenericPrincipal(new System.Security.Principal.GenericIdentity(""), new string[0]) },
                { typeof(HttpContextBase).FullName, new HttpContextWrapper(context) },
            };
            _app(env).Wait();
            int status = env.TryGetValue("owin.ResponseStatusCode", out object code) ? (int)code : 200;
            return new[] { status.ToString(), Encoding.UTF8.GetString(responseBody.ToArray()) };
        }
    }

    public class ControllerTests
    {
        /// <summary>One read per controller family with the administrator's bearer token.</summary>
        [Fact]
        public void EachControllerFamily_AnswersTheSignedOnAdministrator()
        {
            var api = new Api();
            string token = api.SignOn();
            var self = api.Send("GET", "/api/v1/users/self", token: token);
            Assert.Equal(200, self.Status);
            Assert.Equal(api.Login, (string)self.Body["username"] ?? (string)self.Body["loginName"]);

            foreach (string path in new[]
            {
                "/api/v1/users", "/api/v1/groups", "/api/v1/folders", "/api/v1/files", "/api/v1/contacts",
                $"/api/v1/organizations/{api.OrgId}", "/api/v1/reports", "/api/v1/logs", "/api/v1/mailboxes",
                "/api/v1/packages", "/api/v1/settings/security/password/aging/policies", "/api/v1/serverinfo",
            })
            {
                var answer = api.Send("GET", path, token: token);
                Assert.True(answer.Status == 200, path + ": " + answer.Status + " " + answer.Body);
            }
        }

        [Fact]
        public void WithoutToken_ProtectedRoutesAre401_AnonymousRoutesAnswer_AndUnknownRoutesAre404()
        {
            var api = new Api();
            var refused = api.Send("GET", "/api/v1/users");
            Assert.True(refused.Status == 401, refused.Status + " " + refused.Body);
            Assert.Equal(200, api.Send("GET", "/api/v1/auth/identityproviders?orgId=" + api.OrgId).Status);
            Assert.Equal(404, api.Send("GET", "/api/v1/nosuchthing", token: api.SignOn()).Status);
        }

        [Fact]
        public void Groups_AddThenMembers()
        {
            var api = new Api();
            string token = api.SignOn();
            var added = api.Send("POST", "/api/v1/groups", token: token, json: "{\"name\":\"Sales\",\"description\":\"d\"}");
            Assert.True(added.Status == 201 || added.Status == 200, added.Status + " " + added.Body);
            var members = api.Send("GET", $"/api/v1/groups/{added.Body["id"]}/members", token: token);
            Assert.Equal(200, members.Status);
        }
    }

    public class TokenTests
    {
        [Fact]
        public void WrongPassword_Is400_InvalidGrant()
        {
            var api = new Api();
            var answer = api.Send("POST", "/api/v1/token", $"grant_type=password&username={api.Login}&password=wrong&orgid={api.OrgId}");
            Assert.Equal(400, answer.Status);
            Assert.Equal("invalid_grant", (string)answer.Body["error"]);
        }

        /// <summary>The custom grants refuse plainly (the server stays up): otp for a user without multi-factor sign-on, session without its cookie.</summary>
        [Fact]
        public void OtpGrantWithoutMfa_AndSessionGrantWithoutCookie_Are400()
        {
            var api = new Api();
            var otp = api.Send("POST", "/api/v1/token", $"grant_type=otp&username={api.Login}&password={Api.Password}&orgid={api.OrgId}&otp=123456");
            Assert.Equal(400, otp.Status);
            Assert.Equal("invalid_grant", (string)otp.Body["error"]);
            Assert.Equal(400, api.Send("POST", "/api/v1/token", "grant_type=session").Status);
            Assert.Equal(200, api.Send("GET", "/api/v1/users/self", token: api.SignOn()).Status);
        }

        [Fact]
        public void AccessToken_ExpiresAfterTheSessionTimeout_AndRefreshGivesNewTokensOnce()
        {
            var api = new Api();
            JToken first = api.Token($"grant_type=password&username={api.Login}&password={Api.Password}&orgid={api.OrgId}");
            Assert.InRange((int)first["expires_in"], 20 * 60 - 5, 20 * 60);
            string refresh = (string)first["refresh_token"];

            JToken second = api.Token("grant_type=refresh_token&refresh_token=" + Uri.EscapeDataString(refresh));
            Assert.NotEqual((string)first["access_token"], (string)second["access_token"]);
            Assert.Equal(200, api.Send("GET", "/api/v1/users/self", token: (string)second["access_token"]).Status);

            // A refresh token is used once.
            var again = api.Send("POST", "/api/v1/token", "grant_type=refresh_token&refresh_token=" + Uri.EscapeDataString(refresh));
            Assert.Equal(400, again.Status);
        }

        [Fact]
        public void RevokingTheRefreshToken_EndsTheSession_ForItsAccessToken()
        {
            var api = new Api();
            JToken tokens = api.Token($"grant_type=password&username={api.Login}&password={Api.Password}&orgid={api.OrgId}");
            string access = (string)tokens["access_token"];
            Assert.Equal(200, api.Send("GET", "/api/v1/users/self", token: access).Status);

            var revoked = api.Send("POST", "/api/v1/token/revoke", "token=" + Uri.EscapeDataString((string)tokens["refresh_token"]));
            Assert.Equal(200, revoked.Status);
            Assert.Equal(401, api.Send("GET", "/api/v1/users/self", token: access).Status);
        }
    }
}
