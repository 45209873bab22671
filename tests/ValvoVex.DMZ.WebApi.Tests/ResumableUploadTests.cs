using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>A resumable upload through the running site: started by POST, sent in three PUT parts, then downloaded.</summary>
    public class ResumableUploadTests
    {
        [Fact]
        public void ThreeParts_CompleteTheFile_AndItDownloadsAsSent()
        {
            var host = new HostedApi();
            var content = new byte[3000];
            new Random().NextBytes(content);
            var init = new MultipartFormDataContent { { new StringContent("large.bin"), "name" }, { new StringContent(content.Length.ToString()), "size" } };
            var started = host.Send(HttpMethod.Post, $"folders/{host.FolderId}/files?uploadType=resumable", init);
            Assert.True(started.Status == HttpStatusCode.OK, started.Status + " " + started.Body);
            string fileId = (string)started.Body["fileId"];

            for (int from = 0; from < content.Length; from += 1000)
            {
                var part = new ByteArrayContent(content, from, 1000);
                part.Headers.ContentRange = new ContentRangeHeaderValue(from, from + 999, content.Length);
                var sent = host.Send(HttpMethod.Put, $"folders/{host.FolderId}/files?uploadType=resumable&fileId={fileId}", part);
                var expected = from + 1000 < content.Length ? (HttpStatusCode)308 : HttpStatusCode.Created;
                Assert.True(sent.Status == expected, from + ": " + sent.Status + " " + sent.Body);
            }

            var download = host.Send(HttpMethod.Get, $"files/{fileId}/download");
            Assert.Equal(HttpStatusCode.OK, download.Status);
            Assert.Equal(content, download.Bytes);
        }
    }
}
