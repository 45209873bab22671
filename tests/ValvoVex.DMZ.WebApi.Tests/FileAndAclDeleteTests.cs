using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;
using ValvoVex.DMZ.ClassLib;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>
    /// The site's REST API through the IIS stand-in (stubs/AspNetHost, --https) run in this process,
    /// so that the crypto stand-in licensed by the tests' own call is the one the site uses: a site
    /// folder whose bin/ is the test output (067 found as the OWIN start by convention). Each test
    /// gets the Api's organization with a workspace folder and a second user, made through 072.
    /// </summary>
    public partial class HostedApi
    {
        private static readonly object Lock = new object();
        private static int s_port;

        public Api Api { get; } = new Api();
        public int FolderId { get; }
        public string UserId { get; }
        public string OtherUserId { get; }
        private readonly HttpClient _client;

        public HostedApi()
        {
            lock (Lock)
            {
                if (s_port == 0)
                {
                    s_port = Start();
                }
            }
            var handler = new HttpClientHandler { ServerCertificateCustomValidationCallback = (m, c, ch, e) => true };
            _client = new HttpClient(handler) { BaseAddress = new Uri($"https://127.0.0.1:{s_port}/api/v1/") };
            var token = _client.PostAsync("token", new StringContent($"grant_type=password&username={Api.Login}&password={Api.Password}&orgid={Api.OrgId}",
                Encoding.UTF8, "application/x-www-form-urlencoded")).Result;
            Assert.Equal(HttpStatusCode.OK, token.StatusCode);
            _client.DefaultRequestHeaders.Authorization = new AuthenticationHeaderValue("Bearer", (string)JToken.Parse(token.Content.ReadAsStringAsync().Result)["access_token"]);
            UserId = (string)Send(HttpMethod.Get, "users/self").Body["id"];

            var globs = new SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            globs.InitVariables(false);
            globs.objUser.ActAsAutomation(Api.OrgId);
            string id = string.Empty, s = string.Empty, login = "usr" + Guid.NewGuid().ToString("N").Substring(0, 8);
            bool b = false;
            Assert.True(globs.objEngine.userEngine.UserAdd(login, ref id, Api.Password, Api.Password, "0", Api.OrgId, "Api user", login + "@example.com",
                "1", 10, "", "", "", ref s, ref s, ref s, ref b, ref s, ref b, ref b, 0, 0, ref s, ref s), globs.objEngine.ErrorDescription);
            OtherUserId = id;
            Assert.True(globs.objUser.ActAsUser(UserId));
            var root = globs.objEngine.folderEngine.FolderAddRoot();
            int newId = 0, type = 50, parentNumber = 0, inherit = 0;
            string path = string.Empty, mail = string.Empty;
            bool disableAutoDelete = true, inheritFolderUserPerms = false, notifyDelete = false, caseInsensitive = false;
            FolderId = globs.objEngine.folderEngine.FolderAdd("Projects", ref newId, ref type, ref parentNumber, ref path, ref mail, ref disableAutoDelete, ref root, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, true);
            Assert.True(FolderId > 0, globs.objEngine.ErrorDescription);
            globs.CleanupVariables();
        }

        private static int Start()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            string site = Pipeline.SiteFolder("webapi-tests-host");
            new Thread(() => AspNetHost.Program.Main(new[] { port.ToString(), site, "--https" })) { IsBackground = true }.Start();
            for (int i = 0; i < 100; i++, Thread.Sleep(200))
            {
                try
                {
                    using (new TcpClient("127.0.0.1", port))
                    {
                        return port;
                    }
                }
                catch (SocketException)
                {
                }
            }
            throw new TimeoutException("The host did not start on port " + port);
        }

        public (HttpStatusCode Status, JToken Body, byte[] Bytes) Send(HttpMethod method, string path, HttpContent content = null)
        {
            var answer = _client.SendAsync(new HttpRequestMessage(method, path) { Content = content }).Result;
            byte[] bytes = answer.Content.ReadAsByteArrayAsync().Result;
            string text = Encoding.UTF8.GetString(bytes);
            return (answer.StatusCode, text.StartsWith("{") ? JToken.Parse(text) : null, bytes);
        }

        /// <summary>Uploads a file into the workspace folder as a browser form does: its ID.</summary>
        public string Upload(string name, byte[] content)
        {
            var form = new MultipartFormDataContent { { new ByteArrayContent(content), "file", name } };
            var answer = Send(HttpMethod.Post, $"folders/{FolderId}/files", form);
            Assert.True(answer.Status == HttpStatusCode.Created, answer.Status + " " + answer.Body);
            return (string)answer.Body["id"];
        }
    }

    public class FileAndAclDeleteTests
    {
        private static byte[] Content() => Encoding.UTF8.GetBytes("Quarterly figures " + Guid.NewGuid());

        private static string Sha1(byte[] data)
        {
            using (var sha = SHA1.Create())
            {
                return string.Concat(sha.ComputeHash(data).Select(x => x.ToString("x2")));
            }
        }

        [Fact]
        public void Upload_IntoAFolder_ListsTheFileWithItsNameAndSize()
        {
            var host = new HostedApi();
            byte[] content = Content();
            string id = host.Upload("plan.txt", content);
            var list = host.Send(HttpMethod.Get, $"folders/{host.FolderId}/files");
            var file = list.Body["items"].Single(f => (string)f["id"] == id);
            Assert.Equal("plan.txt", (string)file["name"]);
            Assert.Equal(content.Length, (int)file["size"]);
        }

        [Fact]
        public void FileDetailsAndDownload_TakeTheEngineFileId()
        {
            var host = new HostedApi();
            byte[] content = Content();
            string id = host.Upload("plan.txt", content);
            Assert.Matches("^[0-9]+$", id);
            var details = host.Send(HttpMethod.Get, "files/" + id);
            Assert.True(details.Status == HttpStatusCode.OK, details.Status + " " + details.Body);
            Assert.Equal(content.Length, (int)details.Body["size"]);
            Assert.Equal(Sha1(content), (string)details.Body["hash"]);
            var download = host.Send(HttpMethod.Get, $"files/{id}/download");
            Assert.Equal(HttpStatusCode.OK, download.Status);
            Assert.Equal(content, download.Bytes);
        }

        [Fact]
        public void DeleteFile_Is204_AndTheFileIsGone()
        {
            var host = new HostedApi();
            string id = host.Upload("old.txt", Content());
            string kept = host.Upload("kept.txt", Content());
            Assert.Equal(HttpStatusCode.NoContent, host.Send(HttpMethod.Delete, "files/" + id).Status);
            Assert.Equal(HttpStatusCode.NotFound, host.Send(HttpMethod.Get, "files/" + id).Status);
            var left = host.Send(HttpMethod.Get, $"folders/{host.FolderId}/files").Body["items"].Select(f => (string)f["id"]);
            Assert.Equal(new[] { kept }, left);
        }

        [Fact]
        public void DeleteFolderAcl_RemovesOnlyThatUsersEntry()
        {
            var host = new HostedApi();
            var added = host.Send(HttpMethod.Post, $"folders/{host.FolderId}/acls",
                new StringContent($"{{\"id\":\"{host.OtherUserId}\",\"type\":\"User\",\"permissions\":{{\"readFiles\":true,\"listFiles\":true}}}}", Encoding.UTF8, "application/json"));
            Assert.True(added.Status == HttpStatusCode.OK, added.Status + " " + added.Body);
            Assert.Contains(host.OtherUserId, added.Body["items"].Select(e => (string)e["id"]));

            var deleted = host.Send(HttpMethod.Delete, $"folders/{host.FolderId}/acls",
                new StringContent($"{{\"id\":\"{host.OtherUserId}\",\"type\":\"User\"}}", Encoding.UTF8, "application/json"));
            Assert.True(deleted.Status == HttpStatusCode.NoContent, deleted.Status + " " + deleted.Body);
            var left = host.Send(HttpMethod.Get, $"folders/{host.FolderId}/acls").Body["items"].Select(e => (string)e["id"]);
            Assert.Equal(new[] { host.UserId }, left);
        }
    }
}
