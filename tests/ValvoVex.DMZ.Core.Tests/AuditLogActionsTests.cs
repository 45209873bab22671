using System;
using Xunit;

namespace ValvoVex.DMZ.Core.Tests
{
    public class AuditLogActionsTests
    {
        [Fact]
        public void ActionKeysJoinForSqlAndSkipForeignValues()
        {
            Assert.Equal("'org_createkey','file_tokenstore','msg_post'",
                AuditLogActions.GetActionsDelimString(",", "'", AuditLogActions.Org.CreateKey, DayOfWeek.Monday,
                    AuditLogActions.File.TokenStore, AuditLogActions.Message.Post));
        }

        [Fact]
        public void SecondNamesShareTheKeyAndAreListedOnce()
        {
            Assert.Equal("file_upload", AuditLogActions.GetActionString(AuditLogActions.File.UploadFile));
            string all = AuditLogActions.GetFileActionsDelimString();
            Assert.Equal(all.IndexOf("'file_upload'"), all.LastIndexOf("'file_upload'"));
        }
    }
}
