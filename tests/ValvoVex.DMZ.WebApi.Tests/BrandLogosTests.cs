using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class BrandLogosTests
    {
        [Fact]
        public void UpdateLogos_AnswersTheNamesOfTheWrittenFiles()
        {
            var host = new HostedApi();
            var form = new MultipartFormDataContent
            {
                { new ByteArrayContent(Encoding.ASCII.GetBytes("left logo")), "leftlogo", "Brand.PNG" },
                { new ByteArrayContent(Encoding.ASCII.GetBytes("header")), "headerbg", "band.jpg" },
            };
            var answer = host.Send(HttpMethod.Post, "settings/appearance/brand/logos", form);
            Assert.True(answer.Status == HttpStatusCode.OK, answer.Status + " " + answer.Body);
            Assert.Equal($"logobig_{host.Api.OrgId}.png", (string)answer.Body["leftLogoFilename"]);
            Assert.Equal($"headerbg_{host.Api.OrgId}.jpg", (string)answer.Body["backgroundLogoFilename"]);
        }

        [Fact]
        public void ResetRightLogo_PutsTheBlankLogoInItsPlace()
        {
            var host = new HostedApi();
            var form = new MultipartFormDataContent { { new StringContent("1"), "resetrightlogo" } };
            var answer = host.Send(HttpMethod.Post, "settings/appearance/brand/logos", form);
            Assert.True(answer.Status == HttpStatusCode.OK, answer.Status + " " + answer.Body);
            string webRoot = ValvoVex.DMZ.Core.SystemSettings.WebRoot;
            Assert.Equal(System.IO.File.ReadAllBytes(System.IO.Path.Combine(webRoot, "images", "null.gif")),
                System.IO.File.ReadAllBytes(System.IO.Path.Combine(webRoot, "images", "InstLogos", (string)answer.Body["rightLogoFilename"])));
        }

        [Fact]
        public void UpdateLogos_ByAnEndUser_IsRefusedForWantOfPermission()
        {
            var host = new HostedApi();
            string user = host.TokenOf((string)host.Send(HttpMethod.Get, "users/" + host.OtherUserId).Body["username"], host.Api.OrgId);
            var answer = host.SendAs(user, HttpMethod.Post, "settings/appearance/brand/logos", new MultipartFormDataContent { { new StringContent("1"), "resetrightlogo" } });
            Assert.Equal(2020, (int)answer.Body["errorCode"]);
            Assert.Equal("You do not have permission to do this.", (string)answer.Body["detail"]);
        }
    }
}
