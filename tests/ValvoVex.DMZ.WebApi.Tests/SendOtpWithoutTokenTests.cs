using System.Net;
using System.Net.Http;
using System.Text;
using ValvoVex.DMZ.ClassLib;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class SendOtpWithoutTokenTests
    {
        /// <summary>
        /// POST token/otp without an mfa_access_token, through the running host: every call is
        /// refused with 401 and message 90006 (067 looks the message up per web request).
        /// </summary>
        [Fact]
        public void SendOtp_WithoutMfaAccessToken_Is401WithMessage90006_EveryTime()
        {
            var host = new HostedApi();
            var globs = new SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            string expected = globs.objI11N.GetMsg(90006);
            for (int i = 0; i < 3; i++)
            {
                var answer = host.Send(HttpMethod.Post, "token/otp", new StringContent("language=en", Encoding.UTF8, "application/x-www-form-urlencoded"));
                Assert.True(answer.Status == HttpStatusCode.Unauthorized, i + ": " + answer.Status + " " + Encoding.UTF8.GetString(answer.Bytes));
                Assert.Equal(expected, (string)answer.Body["errorMessage"]);
            }
        }
    }
}
