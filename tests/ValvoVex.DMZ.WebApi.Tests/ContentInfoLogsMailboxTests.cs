using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using MySql.Data.MySqlClient;
using Newtonsoft.Json.Linq;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.ClassLib;
using Xunit;

namespace ValvoVex.DMZ.WebApi.Tests
{
    /// <summary>Folder content, public organization info, the audit log and mailboxes through the REST API, checked against the rows they come from.</summary>
    public class ContentInfoLogsMailboxTests
    {
        private static DataTable Rows(string sql, object id)
        {
            using (var conn = new MySqlConnection("Server=localhost;Database=vvdmz;Uid=vvdmz;Pwd=;SslMode=None;"))
            using (var adapter = new MySqlDataAdapter(sql, conn))
            {
                adapter.SelectCommand.Parameters.AddWithValue("@i", id);
                var table = new DataTable();
                adapter.Fill(table);
                return table;
            }
        }

        [Fact]
        public void FolderContent_NamesSubfoldersFolder_AndFilesFile()
        {
            var api = new Api();
            string token = api.SignOn();
            var globs = new SILGlobals("WebApiTests");
            globs.InitGlobals(null);
            globs.InitVariables(false);
            globs.objUser.ActAsAutomation(api.OrgId);
            Assert.True(globs.objUser.ActAsUser((string)api.Send("GET", "/api/v1/users/self", token: token).Body["id"]));
            int id = 0, type = 45, parentNumber = 0, inherit = 0;
            string path = "", mail = "", parent = globs.objEngine.folderEngine.FolderAddRoot();
            bool disableAutoDelete = true, inheritFolderUserPerms = false, notifyDelete = false, caseInsensitive = false;
            int ws = globs.objEngine.folderEngine.FolderAdd("Team", ref id, ref type, ref parentNumber, ref path, ref mail, ref disableAutoDelete, ref parent, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, true);
            Assert.True(ws > 0, globs.objEngine.ErrorDescription);
            Assert.True(globs.objWrap.DoUpdateQuery("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername) VALUES (@id, @i, @f, 'a.txt', 'a.txt', 5, 0, NOW(), @u)",
                new Dictionary<string, object> { { "@id", globs.objEngine.fileEngine.FileMakeNewID() }, { "@i", api.OrgId }, { "@f", ws }, { "@u", globs.objUser.Username } }));
            globs.CleanupVariables();
            Assert.Equal(201, api.Send("POST", $"/api/v1/folders/{ws}/subfolders", token: token, json: "{\"name\":\"Sub\"}").Status);

            var content = api.Send("GET", $"/api/v1/folders/{ws}/content", token: token);
            Assert.Equal(200, content.Status);
            var kinds = content.Body["items"].Select(item => (string)item["name"] + ":" + (string)item["type"]).OrderBy(s => s);
            Assert.Equal(new[] { "a.txt:File", "Sub:Folder" }, kinds);
        }

        /// <summary>The organization's public info needs no sign-on.</summary>
        [Fact]
        public void PublicOrgInfo_Anonymous_AnswersTheOrganizationsName()
        {
            var api = new Api();
            var info = api.Send("GET", "/api/v1/info?orgId=" + api.OrgId);
            Assert.True(info.Status == 200, info.Status + " " + info.Body);
            Assert.Equal(Rows("SELECT Name FROM institutions WHERE ID=@i", api.OrgId).Rows[0]["Name"], (string)info.Body["name"]);
        }

        [Fact]
        public void Logs_CarryEachRowsIdOrgAddressAndError()
        {
            var api = new Api();
            Assert.Equal(400, api.Send("POST", "/api/v1/token", $"grant_type=password&username={api.Login}&password=wrong&orgid={api.OrgId}").Status);
            var logs = api.Send("GET", "/api/v1/logs?perPage=100", token: api.SignOn());
            Assert.Equal(200, logs.Status);
            var expected = Rows("SELECT ID, InstID, IPAddress, Error, Message FROM log WHERE InstID=@i", api.OrgId).Rows.Cast<DataRow>()
                .Select(r => string.Join("|", r.ItemArray)).OrderBy(s => s).ToList();
            Assert.NotEmpty(expected);
            Assert.Equal(expected, logs.Body["items"].Select(l => string.Join("|", l["id"], l["orgID"], l["ipAddress"], l["errorCode"], l["message"])).OrderBy(s => s));
        }

        [Fact]
        public void Mailboxes_CountTheirPackages_WithTheirFoldersTypeAndChangeTime()
        {
            var api = new Api();
            string token = api.SignOn();
            string me = (string)api.Send("GET", "/api/v1/users/self", token: token).Body["id"];
            for (int i = 0; i < 2; i++)
            {
                var sent = api.Send("POST", "/api/v1/packages", token: token,
                    json: "{\"subject\":\"s\",\"body\":\"b\",\"recipients\":[{\"type\":\"User\",\"role\":\"To\",\"identifier\":\"" + me + "\"}]}");
                Assert.True(sent.Status == 201, sent.Status + " " + sent.Body);
            }

            var boxes = api.Send("GET", "/api/v1/mailboxes", token: token);
            Assert.Equal(200, boxes.Status);
            var expected = Rows("SELECT folders.ID, folders.FolderType, folders.LastContentActivityStamp, COUNT(msgboxes.ID) FROM folders LEFT JOIN msgboxes ON msgboxes.MailboxID=folders.ID AND msgboxes.Deleted=0 " +
                "AND msgboxes.MsgID IN (SELECT ID FROM messages) WHERE folders.Owner=@i AND folders.FolderType=25 AND folders.Name<>'Attachments' GROUP BY folders.ID", me).Rows.Cast<DataRow>()
                .Select(r => string.Join("|", r[0], (FolderTypeEnum)Convert.ToInt32(r[1]), ((DateTime)r[2]).ToString("s"), r[3])).OrderBy(s => s).ToList();
            Assert.Contains(expected, s => s.EndsWith("|2"));
            Assert.Equal(expected, boxes.Body.Select(b => string.Join("|", b["id"], b["folderType"], ((DateTime)b["lastContentChangeTime"]).ToString("s"), b["allPackagesCount"])).OrderBy(s => s));
        }
    }
}
