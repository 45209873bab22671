using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Downloads;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Acls;
using ValvoVex.DMZ.Application.Downloads;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.Application.Folders.Acls;
using ValvoVex.DMZ.ClassLib.Folders;
using Xunit;

namespace ValvoVex.DMZ.Application.Tests
{
    public class AclAndDownloadTests
    {
        [Fact]
        public void SetFolderAcls_ForAUser_ListsTheEntry_AndTheUserMayListButNotWrite()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Team");
            var list = new GetFolderAclsListHandler(s.Engine.folderEngine, s.Engine, new FolderAclsIdManager());
            var set = new SetFolderAclsHandler(s.Engine.folderEngine, s.Engine, list, s.Globs.objI11N, s.Engine.msgEngine, s.Engine.userEngine);
            var permissions = new FolderRelationshipAclPermissions(0, 0) { ListFiles = true, ReadFiles = true };
            var result = set.Handle(new SetFolderAclsRequest { FolderId = ws, EntityId = s.UserId, EntityType = FolderAclEntryTypeEnum.User, Permissions = permissions });
            Assert.True(result.IsSuccessful, result.Error?.Description);
            var entry = result.FolderAcls.Single(e => e.Id == s.UserId);
            Assert.True(entry.Permissions.ListFiles);
            Assert.False(entry.Permissions.WriteFiles);

            s.As(s.UserId);
            var folder = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine).Handle(new FolderRequest { Id = ws });
            Assert.True(folder.Folder.Permission.CanReadFiles);
            Assert.False(folder.Folder.Permission.CanWriteFiles);
            var refused = set.Handle(new SetFolderAclsRequest { FolderId = ws, EntityId = s.UserId, EntityType = FolderAclEntryTypeEnum.User, Permissions = new FolderRelationshipAclPermissions(0, 0) { WriteFiles = true } });
            Assert.False(refused.IsSuccessful);
        }

        [Fact]
        public void DownloadValidate_MatchesTheStoredHash_AndReportsAMismatch()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Hashes");
            string f = s.AddFile(ws, "h.bin");
            Assert.True(s.Globs.objWrap.DoUpdateQuery("UPDATE files SET Hash='ABCDEF' WHERE ID=" + f));
            var handler = new DownloadValidateHandler(s.Engine.fileUploadDownloadEngine, s.Engine, s.Globs);
            var match = handler.Handle(new DownloadValidateRequest(f, 0, "abcdef"));
            Assert.True(match.IsSuccessful, match.Error?.Description);
            Assert.True(match.IsHashMatched);
            var mismatch = handler.Handle(new DownloadValidateRequest(f, 0, "000000"));
            Assert.True(mismatch.IsSuccessful);
            Assert.False(mismatch.IsHashMatched);
        }
    }
}
