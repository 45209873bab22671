using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using ValvoVex.DMZ.ClassLib;
using ValvoVex.DMZ.Core;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class ActAsAdminTests
    {
        /// <summary>A system administrator of its own (organization 0, given its key when it has none yet): its login.</summary>
        private static string SysAdmin()
        {
            var keys = new OrgKeyRegistryProvider(new RegUtilityServiceWrapper());
            try
            {
                keys.GetOrgKey(0);
            }
            catch (ArgumentException)
            {
                keys.SetOrgKey(0, "System-" + Guid.NewGuid().ToString("N"));
            }
            var globs = new SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            globs.InitVariables(false);
            globs.objUser.ActAsAutomation(0);
            string login = "sys" + Guid.NewGuid().ToString("N").Substring(0, 8), id = string.Empty, s = string.Empty;
            bool b = false;
            Assert.True(globs.objEngine.userEngine.UserAdd(login, ref id, Api.Password, Api.Password, "0", 0, "Sys admin", login + "@example.com",
                "1", SILCurrentUser.PERMISSION_SYSADMIN, "", "", "", ref s, ref s, ref s, ref b, ref s, ref b, ref b, 0, 0, ref s, ref s), globs.objEngine.ErrorDescription);
            globs.CleanupVariables();
            return login;
        }

        [Fact]
        public void ActAsAdmin_TheTokensLaterCalls_ActInTheTargetOrganization()
        {
            var host = new HostedApi();
            string token = host.TokenOf(SysAdmin(), 0);
            var acted = host.SendAs(token, HttpMethod.Post, "auth/actasadmin", new StringContent("{\"orgId\":" + host.Api.OrgId + "}", Encoding.UTF8, "application/json"));
            Assert.True(acted.Status == HttpStatusCode.OK, acted.Status + " " + acted.Body);

            var expected = new[] { host.UserId, host.OtherUserId }.OrderBy(u => u);
            for (int call = 0; call < 2; call++)
            {
                var users = host.SendAs(token, HttpMethod.Get, "users");
                Assert.Equal(expected, users.Body["items"].Select(u => (string)u["id"]).OrderBy(u => u));
            }
        }
    }
}
