using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using AutoMapper;
using ValvoVex.DMZ.Application;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Groups;
using ValvoVex.DMZ.Application.Contracts.PublicLink;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.Application.Contracts.Users;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.Application.Files;
using ValvoVex.DMZ.Application.Folders;
using ValvoVex.DMZ.Application.Groups;
using ValvoVex.DMZ.Application.PublicLink;
using ValvoVex.DMZ.Application.Settings.Security.Password;
using ValvoVex.DMZ.Application.Users;
using ValvoVex.DMZ.ClassLib;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ValvoVex.DMZ.Application.Tests
{
    /// <summary>
    /// A server as setup.sh prepares it (database vvdmz_apptest from 043), one new organization per
    /// test run with an administrator and an end user, the globals acting as one of them.
    /// </summary>
    public class Server
    {
        private static readonly object Lock = new object();
        private static bool s_mapped;

        public SILGlobals Globs { get; }
        public int OrgId { get; }
        public string AdminId { get; }
        public string UserId { get; }

        /// <summary>The crypto engine stand-in's own switch: the tests run as if licensed.</summary>
        [DllImport(CryptoEngineName.Library, CallingConvention = CallingConvention.Cdecl)]
        private static extern int StandInSetLicensed(int licensed);

        public Server()
        {
            Assert.Equal(0, StandInSetLicensed(1));
            lock (Lock)
            {
                if (!s_mapped)
                {
                    Mapper.Initialize(cfg => cfg.AddProfile<HandlerModelsMappingConfiguration>());
                    s_mapped = true;
                }
            }
            Globs = new SILGlobals("ApplicationTests");
            Globs.InitGlobals(null);
            Globs.TheDSN = "vvdmz_apptest";
            Globs.InitVariables(false);
            Assert.True(Globs.DBConnected());
            Globs.objUser.ActAsAutomation(0);
            string pass = "Pass-" + Guid.NewGuid().ToString("N");
            OrgId = Globs.objEngine.orgEngine.InstAdd("Org " + Guid.NewGuid().ToString("N").Substring(0, 8), pass, pass, "tests");
            Assert.True(OrgId > 0, Globs.objEngine.ErrorDescription);
            Globs.objUser.ActAsAutomation(OrgId);
            AdminId = AddUser("admin", UserPermissionType.Admin);
            UserId = AddUser("user", UserPermissionType.User);
            As(AdminId);
        }

        private string AddUser(string login, UserPermissionType permission)
        {
            string id = string.Empty, s = string.Empty;
            bool b = false;
            Assert.True(Globs.objEngine.userEngine.UserAdd(login, ref id, "Passw0rd!x", "Passw0rd!x", "0", OrgId, login + " name", login + "@example.com",
                "1", (int)permission, "", "", "", ref s, ref s, ref s, ref b, ref s, ref b, ref b, 0, 0, ref s, ref s), Globs.objEngine.ErrorDescription);
            return id;
        }

        public void As(string userId) => Assert.True(Globs.objUser.ActAsUser(userId));

        public SILEngine Engine => Globs.objEngine;

        /// <summary>A workspace folder under the organization's root, owned by the administrator.</summary>
        public int AddWorkspace(string name)
        {
            string root = Engine.folderEngine.FolderAddRoot();
            int id = 0, type = (int)FolderTypeEnum.WorkSpace, parentNumber = 0, inherit = 0;
            string path = "", mail = "", parent = root;
            bool disableAutoDelete = true, inheritFolderUserPerms = false, notifyDelete = false, caseInsensitive = false;
            int newId = Engine.folderEngine.FolderAdd(name, ref id, ref type, ref parentNumber, ref path, ref mail, ref disableAutoDelete, ref parent, ref inheritFolderUserPerms, ref notifyDelete, ref caseInsensitive, ref inherit, true);
            Assert.True(newId > 0, Engine.ErrorDescription);
            return newId;
        }

        /// <summary>A file row in the folder (its content is not needed by the handlers tested).</summary>
        public string AddFile(int folderId, string name)
        {
            string id = Engine.fileEngine.FileMakeNewID();
            Assert.True(Globs.objWrap.DoUpdateQuery("INSERT INTO files (ID, InstID, FolderID, Name, OriginalFilename, FileSize, Deleted, UploadStamp, UploadUsername) VALUES (@id, @i, @f, @n, @n, 5, 0, NOW(), @u)",
                new Dictionary<string, object> { { "@id", id }, { "@i", OrgId }, { "@f", folderId }, { "@n", name }, { "@u", AdminId } }));
            return id;
        }
    }

    public class UserAndGroupHandlerTests
    {
        [Fact]
        public void AddUser_ThenDetailsAndList()
        {
            var s = new Server();
            var details = new GetUserDetailsHandler(s.Engine.userEngine, s.Engine);
            var added = new AddUserHandler(s.Engine.userEngine, s.Engine, details).Handle(new UserAddRequest
            {
                Username = "jdoe", FullName = "J Doe", Password = "Passw0rd!x", Email = "jdoe@example.com", OrgID = s.OrgId, Permission = UserPermissionType.User,
            });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal("jdoe", added.UserAdded.LoginName);

            var list = new ListUsersHandler(s.Engine.userEngine, s.Engine).Handle(new UserListRequest { Page = 1, PerPage = 10, Username = "jdoe" });
            Assert.True(list.IsSuccessful, list.Error?.Description);
            Assert.Equal(added.UserAdded.ID, list.Users.Single().ID);

            // The folder the user starts in, as the REST API's PATCH sends it, is read back as the user's default folder.
            int ws = s.AddWorkspace("Start");
            var updated = new UpdateUserHandler(s.Engine.userEngine, s.Engine, s.Globs.objI11N, details).Handle(new UpdateUserRequest(added.UserAdded.ID) { DefaultFolderId = ws });
            Assert.True(updated.IsSuccessful, updated.Error?.Description);
            Assert.Equal(ws, details.Handle(new UserRequest(added.UserAdded.ID)).User.DefaultFolderID);

            // A clone (the 3 every caller passes after the clone's flags asks about a real name in use) receives notifications as the user it is cloned from.
            var clone = new AddUserHandler(s.Engine.userEngine, s.Engine, details).Handle(new UserAddRequest
            {
                Username = "jclone", Password = "Passw0rd!x", Email = "jclone@example.com", OrgID = s.OrgId, SourceUserId = s.UserId,
            });
            Assert.True(clone.IsSuccessful, clone.Error?.Description);
            Assert.Equal(1, clone.UserAdded.ReceivesNotification);
        }

        [Fact]
        public void Group_AddMember_ListsIt_AndEndUserMayNotAddGroups()
        {
            var s = new Server();
            var group = new GroupAddHandler(s.Engine.userGroupEngine, s.Engine).Handle(new GroupAddRequest { Name = "Sales", Description = "d" });
            Assert.True(group.IsSuccessful, group.Error?.Description);
            var members = new ListGroupMembersHandler(s.Engine.userGroupEngine, s.Engine);
            var added = new GroupAddMemberHandler(s.Engine.userEngine, s.Engine, members).Handle(new GroupAddMemberRequest { Id = group.Group.ID.ToString(), UserIds = new[] { s.UserId } });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal(s.UserId, added.Users.Single().ID);

            // The user's groups carry the user's relationship to each: a member of Sales, an administrator of Support.
            var support = new GroupAddHandler(s.Engine.userGroupEngine, s.Engine).Handle(new GroupAddRequest { Name = "Support" });
            Assert.True(s.Engine.userEngine.UserGroupMemberAdd(support.Group.ID.ToString(), s.UserId) && s.Engine.userGroupEngine.UserGroupMemberMakeAdmin(support.Group.ID.ToString(), s.UserId), s.Engine.ErrorDescription);
            var groups = new GetUserGroupsHandler(s.Engine.userEngine, s.Engine).Handle(new UserGroupsRequest { Id = s.UserId });
            Assert.True(groups.IsSuccessful, groups.Error?.Description);
            Assert.Equal(new[] { GroupUserRelationshipEnum.Member, GroupUserRelationshipEnum.GroupAdmin }, groups.Groups.Select(g => g.Relationship).ToArray());

            s.As(s.UserId);
            var refused = new GroupAddHandler(s.Engine.userGroupEngine, s.Engine).Handle(new GroupAddRequest { Name = "Mine" });
            Assert.False(refused.IsSuccessful);
        }
    }

    public class FolderAndFileHandlerTests
    {
        [Fact]
        public void AddFolder_UnderWorkspace_ThenListedAndDetailed()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Projects");
            var details = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine);
            var added = new FolderAddHandler(details, s.Engine.folderEngine, s.Engine, s.Globs.objI11N).Handle(new FolderAddRequest(ws) { Name = "Alpha" });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal("Alpha", added.Folder.Name);
            Assert.Equal(FolderTypeEnum.WorkSpace, added.Folder.FolderType);
            Assert.EndsWith("/Projects/Alpha", added.Folder.Path);

            var subs = new GetSubfoldersListHandler(s.Engine.folderEngine, s.Engine, s.Globs.objI11N)
                .Handle(new Contracts.Folders.Content.GetSubfoldersListRequest { Id = ws, Page = 1, PerPage = 10, SortField = "name", SortDirection = "asc" });
            Assert.True(subs.IsSuccessful, subs.Error?.Description);
            Assert.Equal(new[] { "Alpha" }, subs.Folders.Select(f => f.Name));
        }

        [Fact]
        public void FolderContent_ListsSubfoldersThenFiles_PagedByType()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Mixed");
            var details = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine);
            Assert.True(new FolderAddHandler(details, s.Engine.folderEngine, s.Engine, s.Globs.objI11N).Handle(new FolderAddRequest(ws) { Name = "Sub" }).IsSuccessful);
            s.AddFile(ws, "z.txt");
            s.AddFile(ws, "a.txt");
            var conn = s.Globs.objWrap.Connection;
            var content = new FolderContentHandler(conn, conn, s.Engine.folderEngine, s.Globs.objUser, s.Globs.objI11N, new ValvoVex.DMZ.Core.FileLogger("ApplicationTests"))
                .Handle(new Contracts.Folders.Content.FolderContentRequest { Id = ws, Page = 1, PerPage = 10, SortField = "name", SortDirection = "asc" });
            Assert.True(content.IsSuccessful, content.Error?.Description);
            Assert.Equal(new[] { "Sub", "a.txt", "z.txt" }, content.Content.Select(c => c.Name));
            Assert.Equal(3, content.TotalItems);
        }

        [Fact]
        public void FolderMaintenance_AppliedToSubfolders_AndFolderListFindsThemByName()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Archive");
            var details = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine);
            var sub = new FolderAddHandler(details, s.Engine.folderEngine, s.Engine, s.Globs.objI11N).Handle(new FolderAddRequest(ws) { Name = "Old" });
            var updated = new ValvoVex.DMZ.Application.Folders.Settings.UpdateFolderMaintenanceSettingsHandler(s.Engine.folderEngine, s.Engine, s.Globs.objI11N).Handle(new UpdateFolderMaintenanceRequest
            {
                Id = ws, ApplyToSubfolders = true, DisplayNewFilesForDays = 3,
                FolderCleanup = new FolderCleanup { IsCleanupEnabled = true, DeleteOldFilesAfterDays = 30, DeleteEmptySubfoldersAfterDays = 7 },
                FolderQuota = new FolderQuota { Quota = 3_000_000_000, QuotaLevel = QuotaLevel.KB },
            });
            Assert.True(updated.IsSuccessful, updated.Error?.Description);
            Assert.Equal(30, details.Handle(new FolderRequest { Id = sub.Folder.Id }).Folder.CleanTimeDays);
            // A quota past the int range is read back whole.
            Assert.Equal(3_000_000_000, details.Handle(new FolderRequest { Id = ws }).Folder.Quota);

            var list = new GetFolderListHandler(s.Engine.folderEngine, s.Engine, new Contacts.ContactListHandler(s.Engine.userEngine, s.Engine, s.Globs.objUser))
                .Handle(new GetFolderListRequest { Page = 1, PerPage = 10, Name = "Old" });
            Assert.True(list.IsSuccessful, list.Error?.Description);
            Assert.Equal(new[] { sub.Folder.Id }, list.Folders.Select(f => f.Id));
        }

        [Fact]
        public void FolderRights_EndUserSeesASharedFolderOnly()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Shared");
            var details = new GetFolderDetailsHandler(s.Engine.folderEngine, s.Engine);
            s.As(s.UserId);
            Assert.False(details.Handle(new FolderRequest { Id = ws }).IsSuccessful);

            s.As(s.AdminId);
            Assert.True(s.Engine.folderEngine.FolderUserAdd(ws.ToString(), s.UserId, 1 << 22, Contracts.Folders.Acls.OverrideBehaviourType.AddToInherited,
                false, false, false, false, null, "", 0), s.Engine.ErrorDescription);
            s.As(s.UserId);
            var seen = details.Handle(new FolderRequest { Id = ws });
            Assert.True(seen.IsSuccessful, seen.Error?.Description);
            Assert.True(seen.Folder.Permission.CanListFiles);
            Assert.False(seen.Folder.Permission.CanWriteFiles);
        }

        [Fact]
        public void File_RenameThenDetails_AndTakenNameIsRefused()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Docs");
            string a = s.AddFile(ws, "a.txt");
            s.AddFile(ws, "b.txt");
            var details = new GetFileDetailsHandler(s.Engine.fileEngine, s.Engine, s.Globs.objUser);
            var update = new UpdateFileHandler(s.Engine.fileEngine, s.Engine, details, s.Globs.objI11N);
            var renamed = update.Handle(new UpdateFileRequest(a) { Name = "c.txt" });
            Assert.True(renamed.IsSuccessful, renamed.Error?.Description);
            Assert.Equal("c.txt", details.Handle(new FileRequest(a)).File.Name);

            Assert.False(update.Handle(new UpdateFileRequest(a) { Name = "b.txt" }).IsSuccessful);
        }

        [Fact]
        public void PublicLink_Created_ExpiresInDays_AndBadExpiryIsRefused()
        {
            var s = new Server();
            int ws = s.AddWorkspace("Out");
            string f = s.AddFile(ws, "report.pdf");
            var handler = new CreateFilePublicLinkHandler(s.Engine.publicLinkEngine, s.Engine);
            var link = handler.Handle(new CreateFilePublicLinkRequest { FileId = f, ExpirationValue = "2", ExpirationType = ExpirationTypeEnum.Day, DownloadLimit = 3 });
            Assert.True(link.IsSuccessful, link.Error?.Description);
            Assert.Equal(f, link.FilePublicLink.File.Id);
            Assert.InRange((link.FilePublicLink.ExpirationDate - link.FilePublicLink.CreationDate).TotalHours, 47.9, 48.1);

            Assert.False(handler.Handle(new CreateFilePublicLinkRequest { FileId = f, ExpirationValue = "0", ExpirationType = ExpirationTypeEnum.Day }).IsSuccessful);
        }
    }

    public class SettingsHandlerTests
    {
        [Fact]
        public void PasswordAgingPolicy_AddThenList_DisabledWarnShowsAsMinusOne()
        {
            var s = new Server();
            var added = new PasswordAgingPolicyAddHandler(s.Globs.objUser, s.Engine, s.Engine.passwordAgingPolicyEngine, s.Globs.objI11N)
                .Handle(new PasswordAgingPolicyAddRequest { Name = "90 days", PasswordAgeTime = 90, PasswordAgeWarn = -1, PasswordAgeGrace = 5 });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal(-1, added.PasswordAgingPolicy.PasswordAgeWarn);
            Assert.Equal(5, added.PasswordAgingPolicy.PasswordAgeGrace);

            var list = new PasswordAgingPolicyListHandler(s.Engine.passwordAgingPolicyEngine, s.Engine, s.Globs.objUser, s.Globs.objI11N)
                .Handle(new PasswordAgingPoliciesListRequest { Page = 1, PerPage = 10 });
            Assert.True(list.IsSuccessful, list.Error?.Description);
            Assert.Equal("90 days", list.PasswordAgingPolicies.Single().Name);

            s.As(s.UserId);
            Assert.False(new PasswordAgingPolicyAddHandler(s.Globs.objUser, s.Engine, s.Engine.passwordAgingPolicyEngine, s.Globs.objI11N)
                .Handle(new PasswordAgingPolicyAddRequest { Name = "x", PasswordAgeTime = 1 }).IsSuccessful);
        }
    }
}
