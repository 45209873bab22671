using System;
using System.Text.RegularExpressions;
using System.Web;
using Xunit;

namespace ValvoVex.DMZ.ClassLib.Human.Tests
{
    /// <summary>human.aspx packages: their files (listed, counted, downloaded by a recipient) and recipients.</summary>
    public partial class HumanTests
    {
        /// <summary>A package to the test user with one file of the sender, kept in a folder the test user may not read.</summary>
        private string PackageWithAFile(string subject)
        {
            var g = new SILGlobals("HumanTests");
            g.InitGlobals(null);
            g.InitVariables(false);
            g.objUser.ActAsAutomation(m_data.OrgId);
            int newId = 0, type = 50, parentNumber = 0, inherit = 0;
            string path = "", mail = "", parent = g.objEngine.folderEngine.FolderAddRoot(), fileId = "";
            bool disableAutoDelete = true, inheritFolderUserPerms = false, notifyDelete = false, caseInsensitive = false;
            int folderId = g.objEngine.folderEngine.FolderAdd(subject, ref newId, ref type, ref parentNumber, ref path, ref mail, ref disableAutoDelete, ref parent, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, true);
            Assert.True(g.objUser.ActAsUser(m_data.SenderId));
            Assert.Equal(40, g.objEngine.fileEngine.FileSaveBuffer(folderId, "", "", "0", "0", "plan.txt", 0, "", "", "the plan", ref fileId, false, false));
            g.CleanupVariables();
            return m_data.SendPackage(subject, fileId);
        }

        private static string NewSubject() => "Files " + Guid.NewGuid().ToString("N").Substring(0, 6);

        [Fact]
        public void PackageFile_IsDownloadedByTheRecipient()
        {
            string msgId = PackageWithAFile(NewSubject());
            Signon();
            string view = Human("Arg12=msgview&Arg06=" + msgId);
            Match link = Regex.Match(view, "transaction=download&amp;([^\"]+)\">plan.txt");
            Assert.True(link.Success, view);
            Assert.Equal(string.Empty, Human("transaction=download&" + HttpUtility.HtmlDecode(link.Groups[1].Value), out string written));
            Assert.EndsWith("the plan", written);
        }

        [Fact]
        public void PackageList_CountsThePackagesFiles()
        {
            string subject = NewSubject();
            PackageWithAFile(subject);
            Signon();
            Assert.Matches(subject + @" \(new\)</a></td><td>[^<]*</td><td>[^<]*</td><td>1</td></tr>", Human("Arg12=msglist"));
        }

        [Fact]
        public void PackageView_NamesItsRecipients()
        {
            string msgId = m_data.SendPackage(NewSubject());
            Signon();
            Assert.Contains("<tr><th>To</th><td>" + m_data.Login + " name</td></tr>", Human("Arg12=msgview&Arg06=" + msgId));
        }
    }
}
