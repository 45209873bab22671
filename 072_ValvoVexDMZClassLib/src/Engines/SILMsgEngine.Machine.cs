using System.Collections.Generic;
using System.Globalization;
using System.Text;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;
using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Packages of a mailbox for the machine interface.</summary>
    public partial class SILMsgEngine
    {
        /// <summary>
        /// The packages of the mailbox (a mailbox folder of the current user) as
        /// &lt;Messages&gt;&lt;Message&gt;...&lt;/Messages&gt;, newest first.
        /// </summary>
        public string MsgList(int mailboxId, string reserved, string reserved2, string owner, bool reserved3, bool reserved4)
        {
            var info = new OutCollectionInfo();
            List<SILMsgInfo> messages = MsgGetMessagesInfo(mailboxId.ToString(CultureInfo.InvariantCulture), ref info, "SendStamp", false, 1);
            if (messages == null)
                return string.Empty;
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Messages");
            foreach (SILMsgInfo m in messages)
            {
                SILUtility.StartTag(sb, "Message");
                SILUtility.MakeTag(sb, "ID", m.Id);
                SILUtility.MakeTag(sb, "TimeStamp", SILUtility.MakeStandardTimeDate(m.TimeStamp));
                SILUtility.MakeTag(sb, "From", m.From?.Username ?? string.Empty);
                SILUtility.MakeTag(sb, "FromRealName", m.From?.Realname ?? string.Empty);
                SILUtility.MakeTag(sb, "Recipients", m.RecipientsString);
                SILUtility.MakeTag(sb, "Subject", m.Subject);
                SILUtility.MakeTag(sb, "ParentID", m.ParentId);
                SILUtility.MakeTag(sb, "IsNew", SILUtility.BoolToStr(m.IsNew));
                SILUtility.EndTag(sb, "Message");
            }
            SILUtility.EndTag(sb, "Messages");
            return sb.ToString();
        }

        internal List<MailboxDto> MailboxesOf(string userId) => Boxes.ListForUser(userId);
    }

    public partial class SILEngine
    {
        /// <summary>The user's mailboxes (Inbox, Sent, Drafts, Templates, Trash) as &lt;Mailbox&gt; elements.</summary>
        public string MailboxListXMLForUser(string userId, bool reserved, bool reserved2)
        {
            List<MailboxDto> boxes = msgEngine.MailboxesOf(userId);
            if (boxes == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (MailboxDto b in boxes)
            {
                SILUtility.StartTag(sb, "Mailbox");
                SILUtility.MakeTag(sb, "ID", b.Id);
                SILUtility.MakeTag(sb, "InstID", b.OrgId);
                SILUtility.MakeTag(sb, "Name", b.Name);
                SILUtility.MakeTag(sb, "FolderPath", b.Path);
                SILUtility.MakeTag(sb, "Owner", b.Owner);
                SILUtility.MakeTag(sb, "FolderType", FolderTypes.FTYPE_MAILBOX);
                SILUtility.MakeTag(sb, "NewPackages", b.NewPackagesCount);
                SILUtility.EndTag(sb, "Mailbox");
            }
            return sb.ToString();
        }
    }
}
