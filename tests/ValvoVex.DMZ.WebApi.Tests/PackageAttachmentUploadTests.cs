using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    public class PackageAttachmentUploadTests
    {
        /// <summary>
        /// The upload that packages/attachments transfers to (Server.TransferRequest, IIS only), sent
        /// to folders/0/files directly: an attachment of the uploader, which a package then carries
        /// to its recipient.
        /// </summary>
        [Fact]
        public void UploadToFolderZero_IsAnAttachment_ThatAPackageCarriesToItsRecipient()
        {
            var host = new HostedApi();
            var form = new MultipartFormDataContent { { new ByteArrayContent(Encoding.UTF8.GetBytes("Figures " + Guid.NewGuid())), "file", "figures.txt" } };
            var uploaded = host.Send(HttpMethod.Post, "folders/0/files", form);
            Assert.True(uploaded.Status == HttpStatusCode.Created, uploaded.Status + " " + uploaded.Body);
            string attachment = (string)uploaded.Body["id"];
            Assert.EndsWith("/Attachments/figures.txt", (string)uploaded.Body["path"]);

            var sent = host.Send(HttpMethod.Post, "packages", new StringContent("{\"type\":\"General\",\"subject\":\"Figures\",\"body\":\"Attached\"," +
                $"\"recipients\":[{{\"type\":\"User\",\"role\":\"To\",\"identifier\":\"{host.OtherUserId}\"}}],\"attachments\":[{{\"id\":\"{attachment}\"}}]}}",
                Encoding.UTF8, "application/json"));
            Assert.True(sent.Status == HttpStatusCode.Created, sent.Status + " " + sent.Body);
            string recipient = host.TokenOf((string)host.Send(HttpMethod.Get, "users/" + host.OtherUserId).Body["username"], host.Api.OrgId);
            var received = host.SendAs(recipient, HttpMethod.Get, "packages/" + sent.Body["id"]);
            Assert.True(received.Status == HttpStatusCode.OK, received.Status + " " + received.Body);
            Assert.Equal(new[] { attachment }, received.Body["attachments"].Select(a => (string)a["id"]));
        }
    }
}
