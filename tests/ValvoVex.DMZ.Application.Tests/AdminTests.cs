using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Logs;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Application.Files;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.Application.Logs;
using ValvoVex.DMZ.Application.Organizations;
using ValvoVex.DMZ.Application.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;
using Xunit;

namespace ValvoVex.DMZ.Application.Tests
{
    public class AdminTests
    {
        [Fact]
        public void RemoteAccessRule_HighestGoesFirst_SameHostTwiceRefused()
        {
            var s = new Server();
            var handler = new RemoteAccessRuleAddHandler(s.Globs.objUser, s.Engine, s.Engine.orgEngine, s.Globs.objI11N);
            var first = handler.Handle(new RemoteAccessRuleAddRequest { Rule = RemoteAccessRuleRules.Allow, Host = "10.1.*", PermitType = RemoteAccessRulePermits.EndUser, Priority = RemoteAccessRulePriorities.Highest });
            Assert.True(first.IsSuccessful, first.Error?.Description);
            var second = handler.Handle(new RemoteAccessRuleAddRequest { Rule = RemoteAccessRuleRules.Deny, Host = "10.2.*", PermitType = RemoteAccessRulePermits.EndUser, Priority = RemoteAccessRulePriorities.Highest });
            Assert.Equal(1, second.RemoteAccessRule.Priority);
            Assert.Equal(2, s.Engine.orgEngine.InstGetHostAccess(s.OrgId, first.RemoteAccessRule.Id).Priority);

            Assert.False(handler.Handle(new RemoteAccessRuleAddRequest { Rule = RemoteAccessRuleRules.Allow, Host = "10.1.*", PermitType = RemoteAccessRulePermits.EndUser, Priority = RemoteAccessRulePriorities.Highest }).IsSuccessful);
        }

        [Fact]
        public void FileDelete_IsInTheAuditLogList()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Temp");
            string f = s.AddFile(ws, "gone.txt");
            Assert.True(new DeleteFileHandler(s.Engine.fileEngine, s.Engine).Handle(new FileRequest(f)).IsSuccessful);

            var logs = new GetLogsListHandler(s.Engine, s.Engine.orgEngine, s.Globs.objI11N, s.Globs).Handle(new GetLogsListRequest { Page = 1, PerPage = 10, FileIdContains = f });
            Assert.True(logs.IsSuccessful, logs.Error?.Description);
            Assert.Equal("file_delete", logs.Logs.Single().Action);
            Assert.Equal("gone.txt", logs.Logs.Single().FileName);
        }

        [Fact]
        public void FolderMove_IntoItsOwnSubfolder_IsRefused()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Tree");
            var details = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine);
            var child = new FolderAddHandler(details, s.Engine.folderEngine, s.Engine, s.Globs.objI11N).Handle(new FolderAddRequest(ws) { Name = "Leaf" });
            var move = new FolderMoveHandler(s.Engine.folderEngine, s.Engine, details, s.Globs.objI11N);
            Assert.False(move.Handle(new FolderMoveRequest(child.Folder.Id) { Id = ws }).IsSuccessful);
        }

        [Fact]
        public void Org_AddedBySysAdmin_DeletedOnlyWithItsName()
        {
            var s = new Server();
            s.Globs.objUser.ActAsAutomation(0);
            var checker = new HandlerAccessChecker(s.Globs.objI11N, new FeatureDiscoveryService(), s.Globs.objUser, new ValvoVex.DMZ.Core.DefaultConfigurationProvider());
            var added = new OrgAddHandler(s.Engine, s.Engine.orgEngine, checker).Handle(new OrgAddRequest { Name = "Branch " + s.OrgId, ShortName = "br", PassPhrase = "Branch-" + System.Guid.NewGuid() });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal("br", added.OrgInfo.ShortName);

            var delete = new OrgDeleteHandler(s.Engine, s.Engine.orgEngine, s.Globs.objI11N, checker);
            Assert.False(delete.Handle(new OrgDeleteRequest(added.OrgInfo.Id, "wrong name")).IsSuccessful);
            Assert.True(delete.Handle(new OrgDeleteRequest(added.OrgInfo.Id, "Branch " + s.OrgId)).IsSuccessful);
            Assert.False(s.Engine.orgEngine.InstIdExists(added.OrgInfo.Id, false));
        }
    }
}
