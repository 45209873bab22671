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

        /// <summary>A package may carry only its sender's own attachments: another user's attachment or an unknown file ID is refused as a bad attachment (422), and no package holds it.</summary>
        [Fact]
        public void APackageNamingAnotherUsersOrAnUnknownAttachment_IsRefused()
        {
            var host = new HostedApi();
            string other = host.TokenOf((string)host.Send(HttpMethod.Get, "users/" + host.OtherUserId).Body["username"], host.Api.OrgId);
            var theirs = host.SendAs(other, HttpMethod.Post, "folders/0/files",
                new MultipartFormDataContent { { new ByteArrayContent(Encoding.UTF8.GetBytes("Private " + Guid.NewGuid())), "file", "private.txt" } });
            Assert.True(theirs.Status == HttpStatusCode.Created, theirs.Status + " " + theirs.Body);
            var globs = new ValvoVex.DMZ.ClassLib.SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            globs.InitVariables(false);
            foreach (string id in new[] { (string)theirs.Body["id"], "2147483647" })
            {
                var sent = host.Send(HttpMethod.Post, "packages", new StringContent("{\"type\":\"General\",\"subject\":\"Figures\",\"body\":\"Attached\"," +
                    $"\"recipients\":[{{\"type\":\"User\",\"role\":\"To\",\"identifier\":\"{host.OtherUserId}\"}}],\"attachments\":[{{\"id\":\"{id}\"}}]}}",
                    Encoding.UTF8, "application/json"));
                Assert.True((int)sent.Status == 422, id + ": " + sent.Status + " " + sent.Body);
                Assert.Equal("0", globs.objWrap.Connection.ReadValue("SELECT COUNT(*) FROM msgattachments WHERE FileID=@f", new System.Collections.Generic.Dictionary<string, object> { { "@f", id } }));
            }
            globs.CleanupVariables();
        }
    }
}
