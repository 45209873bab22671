using System;
using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class FileAsAttachmentTests
    {
        [Fact]
        public void AReaderWhoDidNotUploadTheFile_AttachesACopyUploadedByItself()
        {
            var host = new HostedApi();
            string id = host.Upload("plan.txt", Encoding.UTF8.GetBytes("Plan " + Guid.NewGuid()));
            var granted = host.Send(HttpMethod.Post, $"folders/{host.FolderId}/acls",
                new StringContent($"{{\"id\":\"{host.OtherUserId}\",\"type\":\"User\",\"permissions\":{{\"readFiles\":true,\"listFiles\":true}}}}", Encoding.UTF8, "application/json"));
            Assert.True(granted.Status == HttpStatusCode.OK, granted.Status + " " + granted.Body);
            string reader = host.TokenOf((string)host.Send(HttpMethod.Get, "users/" + host.OtherUserId).Body["username"], host.Api.OrgId);

            var attached = host.SendAs(reader, HttpMethod.Post, $"files/{id}/attachments", new StringContent(string.Empty));
            Assert.True(attached.Status == HttpStatusCode.OK, attached.Status + " " + attached.Body);
            Assert.NotEqual(id, (string)attached.Body["id"]);
            Assert.Equal("plan.txt", (string)attached.Body["name"]);
            Assert.Equal(host.OtherUserId, (string)attached.Body["uploadUsername"]);
        }
    }
}
