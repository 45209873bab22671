using System.Collections.Generic;
using System.Linq;
using ValvoVex.DMZ.Application.Contacts;
using ValvoVex.DMZ.Application.Contracts.Contacts;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Packages.Recipient;
using ValvoVex.DMZ.Application.Contracts.Reports;
using ValvoVex.DMZ.Application.Mailboxes;
using ValvoVex.DMZ.Application.Organizations;
using ValvoVex.DMZ.Application.Packages;
using ValvoVex.DMZ.Application.Reports;
using ValvoVex.DMZ.Crosscutting.FeatureDiscoveryService;
using Xunit;

namespace ValvoVex.DMZ.Application.Tests
{
    public class MessagingAndReportTests
    {
        private static HandlerAccessChecker Checker(Server s) =>
            new HandlerAccessChecker(s.Globs.objI11N, new FeatureDiscoveryService(), s.Globs.objUser, new ValvoVex.DMZ.Core.DefaultConfigurationProvider());

        [Fact]
        public void Package_SentToUser_ArrivesNewInTheInbox()
        {
            var s = new Server();
            var sent = new PackageSendHandler(s.Engine.msgEngine, s.Engine, s.Engine.orgEngine, s.Globs.objUser, s.Globs.objI11N, new FeatureDiscoveryService())
                .Handle(new PackageSendRequest
                {
                    Subject = "Q3 figures", Body = "see <b>attached</b>", ExpirationHours = 24, MaxAttachDownloads = 2,
                    Recipients = new List<Recipient> { new Recipient { Role = RecipientRole.To, Type = RecipientType.User, Identifier = s.UserId } },
                });
            Assert.True(sent.IsSuccessful, sent.Error?.Description);
            Assert.Equal("Q3 figures", sent.Package.Subject);

            s.As(s.UserId);
            var boxes = new GetMailboxListHandler(s.Engine, s.Globs.objUser).Handle(new GetMailboxListRequest());
            Assert.True(boxes.IsSuccessful, boxes.Error?.Description);
            var inbox = boxes.Mailboxes.First();
            Assert.Equal("Inbox", inbox.Name);
            Assert.Equal(1, inbox.NewPackagesCount);
            var content = new GetMailboxContentHandler(s.Engine.msgEngine, new MailboxDetailsHandler(s.Engine)).Handle(new GetMailboxContentRequest { Id = inbox.Id.ToString() });
            Assert.Equal(new[] { "Q3 figures" }, content.Packages.Select(p => p.Subject));
            Assert.Equal(s.AdminId, content.Packages[0].Sender.ID);
        }

        [Fact]
        public void Package_WithoutKnownRecipient_IsRefused()
        {
            var s = new Server();
            var sent = new PackageSendHandler(s.Engine.msgEngine, s.Engine, s.Engine.orgEngine, s.Globs.objUser, s.Globs.objI11N, new FeatureDiscoveryService())
                .Handle(new PackageSendRequest
                {
                    Subject = "x",
                    Recipients = new List<Recipient> { new Recipient { Role = RecipientRole.To, Type = RecipientType.User, Identifier = "nobody" } },
                });
            Assert.False(sent.IsSuccessful);
        }

        [Fact]
        public void Contact_AddedThenListed_SecondAddAndBadAddressRefused()
        {
            var s = new Server();
            var add = new ContactAddHandler(s.Engine.userEngine, s.Engine, s.Globs.objI11N, s.Globs.objUser);
            var added = add.Handle(new ContactAddRequest { Email = "partner@example.org", Name = "Partner" });
            Assert.True(added.IsSuccessful, added.Error?.Description);
            Assert.Equal("Partner", added.Contact.Name);
            Assert.False(add.Handle(new ContactAddRequest { Email = "partner@example.org", Name = "Again" }).IsSuccessful);
            Assert.False(add.Handle(new ContactAddRequest { Email = "not an address", Name = "Bad" }).IsSuccessful);

            var list = new ContactListHandler(s.Engine.userEngine, s.Engine, s.Globs.objUser).Handle(new ContactListRequest { Page = 1, PerPage = 10 });
            Assert.True(list.IsSuccessful, list.Error?.Description);
            Assert.Equal(new[] { "partner@example.org" }, list.Contacts.Select(c => c.Email));
        }

        [Fact]
        public void Report_AddedListedAndRun_ListsTheOrganizationsUsers()
        {
            var s = new Server();
            var checker = Checker(s);
            var details = new ReportAddRequest
            {
                Title = "Who is here", Category = ReportCategories.UserStatus, Type = ReportTypes.UserStatusUserListForAuditors,
                OutputFormat = ReportOutputFormats.CSV, CSVDelimiter = ",", CSVQuoteMark = "\"",
            };
            // The handler is internal; like the container, the test finds it in 005's assembly.
            var addHandler = (Contracts.Infrastructure.CQRS.IRequestHandler<ReportAddRequest, ReportAddResult>)System.Activator.CreateInstance(
                typeof(ReportListHandler).Assembly.GetType("ValvoVex.DMZ.Application.Reports.AddReportHandler"), s.Engine, s.Engine.reportEngine, checker);
            var added = addHandler.Handle(details);
            Assert.True(added.IsSuccessful, added.Error?.Description);

            var list = new ReportListHandler(s.Engine.reportEngine, checker).Handle(new ReportListRequest { Page = 1, PerPage = 10 });
            Assert.Equal(new[] { "Who is here" }, list.Reports.Select(r => r.Title));

            var run = new ReportRunHandler(s.Engine.reportEngine, s.Engine, checker).Handle(new ReportRunRequest { Id = added.Report.Id, Page = 1, PerPage = 10 });
            Assert.True(run.IsSuccessful, run.Error?.Description);
            var logins = run.ReportsRunResults.Select(row => row.First(c => c.Name == "Username").Value).ToList();
            Assert.Contains("admin", logins);
            Assert.Contains("user", logins);
        }

        [Fact]
        public void OrgInfo_ForItsAdmin_CountsUsers_AndOtherOrgIsRefused()
        {
            var s = new Server();
            var handler = new GetOrgInfoHandler(s.Engine.orgEngine, s.Engine, Checker(s));
            var info = handler.Handle(new OrgInfoRequest(s.OrgId, true));
            Assert.True(info.IsSuccessful, info.Error?.Description);
            Assert.Equal(2, info.OrgInfo.UsersCount);
            Assert.False(handler.Handle(new OrgInfoRequest(s.OrgId + 1000, true)).IsSuccessful);

            // The organization's language is its default one (not the list of those allowed) and its security banner is read;
            // the public info (before sign-on) carries them with the contact and password-request details.
            Assert.True(s.Globs.objWrap.DoUpdateQuery("UPDATE institutions SET LangOrgDefault='de-DE', LangsOrgAllowed='en-US,de-DE', SecurityBanner='Authorized use only', " +
                "TechName='Help desk', AllowPassChangeRequests=1 WHERE ID=@i", new Dictionary<string, object> { { "@i", s.OrgId } }));
            info = handler.Handle(new OrgInfoRequest(s.OrgId, true));
            Assert.Equal(new[] { "de-DE", "Authorized use only" }, new[] { info.OrgInfo.Language, info.OrgInfo.SecurityBanner });
            var pub = new Organization.GetPublicOrgInfoHandler(s.Engine.orgEngine).Handle(new Contracts.Org.OrgRequest(s.OrgId.ToString())).OrgInfo;
            Assert.Equal(new[] { "de-DE", "Authorized use only", "Help desk", "True" }, new[] { pub.Language, pub.SecurityBanner, pub.TechName, pub.AllowPassChangeRequests.ToString() });
        }
    }
}
