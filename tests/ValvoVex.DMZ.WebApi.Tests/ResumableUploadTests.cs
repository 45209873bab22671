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
        /// <summary>After part 1 the upload breaks off: starting the same file again resumes it (same file, the bytes received); parts 2 and 3 complete it; a part after the end is refused.</summary>
        [Fact]
        public void ThreeParts_ResumedByName_CompleteTheFile_AndAPartAfterTheEndIsRefused()
        {
            var host = new HostedApi();
            var content = new byte[3000];
            new Random().NextBytes(content);
            string name = "large" + Guid.NewGuid().ToString("N").Substring(0, 6) + ".bin";
            var init = new MultipartFormDataContent { { new StringContent(name), "name" }, { new StringContent(content.Length.ToString()), "size" } };
            var started = host.Send(HttpMethod.Post, $"folders/{host.FolderId}/files?uploadType=resumable", init);
            Assert.True(started.Status == HttpStatusCode.OK, started.Status + " " + started.Body);
            string fileId = (string)started.Body["fileId"];

            for (int from = 0; from < content.Length + 1000; from += 1000)
            {
                if (from == 1000)
                {
                    var resumed = host.Send(HttpMethod.Post, $"folders/{host.FolderId}/files?uploadType=resumable",
                        new MultipartFormDataContent { { new StringContent(name), "name" }, { new StringContent(content.Length.ToString()), "size" } });
                    Assert.Equal(fileId, (string)resumed.Body["fileId"]);
                    Assert.Equal(1000, (long)resumed.Body["bytes"]);
                }
                int at = Math.Min(from, 2000);
                var part = new ByteArrayContent(content, at, 1000);
                part.Headers.ContentRange = new ContentRangeHeaderValue(at, at + 999, content.Length);
                var sent = host.Send(HttpMethod.Put, $"folders/{host.FolderId}/files?uploadType=resumable&fileId={fileId}", part);
                var expected = from < 2000 ? (HttpStatusCode)308 : from == 2000 ? HttpStatusCode.Created : HttpStatusCode.InternalServerError;
                Assert.True(sent.Status == expected, from + ": " + sent.Status + " " + sent.Body);
            }

            var download = host.Send(HttpMethod.Get, $"files/{fileId}/download");
            Assert.Equal(HttpStatusCode.OK, download.Status);
            Assert.Equal(content, download.Bytes);
        }
    }
}
