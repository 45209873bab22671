using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>A file's public link through the running site: its URL is the site's landing page, and DELETE removes it.</summary>
    public class PublicLinkTests
    {
        [Fact]
        public void CreatedLink_NamesTheLandingPage_AndDeleteRemovesIt()
        {
            var host = new HostedApi();
            string fileId = host.Upload("report.txt", Encoding.UTF8.GetBytes("Shared figures"));
            var created = host.Send(HttpMethod.Post, $"files/{fileId}/publiclinks",
                new StringContent("{\"expirationValue\":\"2\",\"expirationType\":\"Day\",\"downloadLimit\":3}", Encoding.UTF8, "application/json"));
            Assert.True(created.Status == HttpStatusCode.OK, created.Status + " " + created.Body);
            string linkId = (string)created.Body["id"];
            Assert.EndsWith("/publiclinks.aspx?Arg01=" + linkId, (string)created.Body["url"]);

            var deleted = host.Send(HttpMethod.Delete, $"files/{fileId}/publiclinks/{linkId}");
            Assert.True(deleted.Status == HttpStatusCode.NoContent, deleted.Status + " " + deleted.Body);
            var left = host.Send(HttpMethod.Get, $"files/{fileId}/publiclinks").Body["items"].Select(l => (string)l["id"]);
            Assert.Empty(left);
        }
    }
}
