using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using OtpNet;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>
    /// Multi-factor sign-on of the REST API through the running host: the Api's organization offers
    /// the authenticator and e-mailed codes and trusted devices, and its second user has one of them
    /// set up, in the columns a site would set. Mail goes to the SMTP sink (127.0.0.1:2599,
    /// /var/lib/vvdmz-mail) that tests/ValvoVex.DMZ.ClassLib.Tests/setup.sh starts.
    /// </summary>
    public class MfaSignonTests
    {
        private static string Exec(string sql, params object[] nameValues)
        {
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            using (var command = new MySqlCommand(sql, conn))
            {
                conn.Open();
                for (int i = 0; i + 1 < nameValues.Length; i += 2)
                    command.Parameters.AddWithValue((string)nameValues[i], nameValues[i + 1]);
                return Convert.ToString(command.ExecuteScalar());
            }
        }

        /// <summary>The host's second user with multi-factor sign-on set up by the given users columns: its login name.</summary>
        private static string MfaUser(HostedApi host, string userColumns, params object[] nameValues)
        {
            Exec("UPDATE institutions SET MFAAvailableMethods=3, MFAAllowTrustDevice=1 WHERE ID=@i", "@i", host.Api.OrgId);
            Exec("UPDATE users SET " + userColumns + " WHERE Username=@u", new object[] { "@u", host.OtherUserId }.Concat(nameValues).ToArray());
            return Exec("SELECT LoginName FROM users WHERE Username=@u", "@u", host.OtherUserId);
        }

        private static (HttpStatusCode Status, JToken Body) Post(HostedApi host, string path, string form)
        {
            var answer = host.Send(HttpMethod.Post, path, new StringContent(form, Encoding.UTF8, "application/x-www-form-urlencoded"));
            return (answer.Status, answer.Body);
        }

        private static string MfaAccessToken(HostedApi host, string login)
        {
            var signon = Post(host, "token", $"grant_type=password&username={login}&password={Api.Password}&orgid={host.Api.OrgId}");
            Assert.True(signon.Status == HttpStatusCode.Unauthorized, signon.Status + " " + signon.Body);
            Assert.Equal("mfa_required", (string)signon.Body["error"]);
            return (string)signon.Body["mfa_access_token"];
        }

        [Fact]
        public void EmailCode_SignsOn_AndTheTrustedDeviceSignsOnWithoutACode()
        {
            var host = new HostedApi();
            var sil = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Standard Networks\siLock");
            sil.SetValue("EmailServer", "localhost");
            sil.SetValue("EmailServerPort", 2599, Microsoft.Win32.RegistryValueKind.DWord);
            string login = MfaUser(host, "MFAEmail=1");
            string mfaToken = MfaAccessToken(host, login);

            var sent = Post(host, "token/otp", "mfa_access_token=" + Uri.EscapeDataString(mfaToken));
            Assert.True(sent.Status == HttpStatusCode.OK, sent.Status + " " + sent.Body);
            string mail = null;
            for (int i = 0; i < 50 && mail == null; i++, Thread.Sleep(200))
                mail = Directory.GetFiles("/var/lib/vvdmz-mail").Select(File.ReadAllText).FirstOrDefault(m => m.Contains("To: " + login + "@example.com"));
            Assert.NotNull(mail);
            string code = Regex.Match(Encoding.UTF8.GetString(Convert.FromBase64String(mail.Substring(mail.IndexOf("\n\n") + 2).Trim())), "[0-9]{6}").Value;

            var tokens = Post(host, "token", $"grant_type=otp&mfa_access_token={Uri.EscapeDataString(mfaToken)}&otp={code}&mfa_remember_this_device=true");
            Assert.True(tokens.Status == HttpStatusCode.OK, tokens.Status + " " + tokens.Body);
            var self = host.SendAs((string)tokens.Body["access_token"], HttpMethod.Get, "users/self");
            Assert.True(self.Status == HttpStatusCode.OK, self.Status + " " + self.Body);
            Assert.Equal(host.OtherUserId, (string)self.Body["id"]);
            string device = (string)tokens.Body["mfa_trust_device_token"];
            Assert.NotNull(device);
            // The sign-on spent the mfa token: it mails no further code.
            var reused = Post(host, "token/otp", "mfa_access_token=" + Uri.EscapeDataString(mfaToken));
            Assert.True(reused.Status == HttpStatusCode.Unauthorized, reused.Status + " " + reused.Body);

            var trusted = Post(host, "token", $"grant_type=password&username={login}&password={Api.Password}&orgid={host.Api.OrgId}&mfa_trust_device_token={device}");
            Assert.True(trusted.Status == HttpStatusCode.OK, trusted.Status + " " + trusted.Body);
            Assert.NotNull((string)trusted.Body["access_token"]);
        }

        [Fact]
        public void AuthenticatorCode_WrongOrUsedBefore_IsRefused()
        {
            var host = new HostedApi();
            string secret = Base32Encoding.ToString(Guid.NewGuid().ToByteArray());
            string login = MfaUser(host, "MFAAuthenticatorSS=@s", "@s", secret);
            string code = new Totp(Base32Encoding.ToBytes(secret)).ComputeTotp();

            string mfaToken = MfaAccessToken(host, login);
            var wrong = Post(host, "token", $"grant_type=otp&mfa_access_token={Uri.EscapeDataString(mfaToken)}&otp={(code == "000000" ? "111111" : "000000")}");
            Assert.True(wrong.Status == HttpStatusCode.Unauthorized, wrong.Status + " " + wrong.Body);
            Assert.Equal("mfa_required", (string)wrong.Body["error"]);
            var right = Post(host, "token", $"grant_type=otp&mfa_access_token={Uri.EscapeDataString(mfaToken)}&otp={code}");
            Assert.True(right.Status == HttpStatusCode.OK, right.Status + " " + right.Body);

            var again = Post(host, "token", $"grant_type=otp&mfa_access_token={Uri.EscapeDataString(MfaAccessToken(host, login))}&otp={code}");
            Assert.True(again.Status == HttpStatusCode.Unauthorized, again.Status + " " + again.Body);
            Assert.Equal("mfa_required", (string)again.Body["error"]);
        }
    }
}
