using System;
using System.Net;
using System.Net.Http;
using System.Text;
using MySql.Data.MySqlClient;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class ExpirationPolicyOptionsTests
    {
        [Fact]
        public void AddPolicy_WithSeveralOptions_StoresEveryOptionBit()
        {
            var host = new HostedApi();
            string name = "Expire " + Guid.NewGuid().ToString("N").Substring(0, 8);
            var added = host.Send(HttpMethod.Post, "settings/security/userauth/expiration/policies", new StringContent(
                $"{{\"name\":\"{name}\",\"activityExpireTime\":30,\"expireAfterActivityIncludesPkgs\":true,\"expireWarnTime\":5,\"expirationNotice\":true}}",
                Encoding.UTF8, "application/json"));
            Assert.True(added.Status == HttpStatusCode.Created, added.Status + " " + added.Body);
            Assert.True((bool)added.Body["expirationNotice"]);
            Assert.True((bool)added.Body["expireAfterActivityIncludesPkgs"]);
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            using (var cmd = new MySqlCommand("SELECT Opts FROM expirationpolicies WHERE ID=@id", conn))
            {
                conn.Open();
                cmd.Parameters.AddWithValue("@id", (int)added.Body["id"]);
                // Activity time 2, warn time 4, notice 64, packages count as activity 1024.
                Assert.Equal(2 | 4 | 64 | 1024, Convert.ToInt64(cmd.ExecuteScalar()));
            }
        }
    }
}
