using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The machine interface's package transactions (msgpost, msgread, msgmove, msglistnew,
    /// msglistdelete/msglisttrash, msgcheckrecips, usergetnewcounts) over the packages of the
    /// signed-on user or of a user it may act for.
    /// </summary>
    public partial class SILMsgEngine
    {
        /// <summary>
        /// Splits "role:type:identifier" entries (comma separated) into recipients of the
        /// organization: TO entries, and CC/BCC entries when deliverCcBcc is not set, go to
        /// toList; CC/BCC entries go to ccBccList when it is. Users are named by username, login
        /// name or e-mail address, groups by ID or name. False (with the error set) when an
        /// entry names nobody or no TO recipient is left.
        /// </summary>
        public bool MsgGetRecipientListFromString(string recipients, ref SILMsgRecipientList toList, bool deliverCcBcc,
            ref SILMsgRecipientList ccBccList, string sender)
        {
            Engine.ClearError();
            toList = toList ?? new SILMsgRecipientList();
            ccBccList = ccBccList ?? new SILMsgRecipientList();
            foreach (var r in ParseRecipients(recipients))
            {
                SILMsgRecipient found = r.Item2 == "group" ? FindGroup(r.Item3) : FindUser(r.Item3);
                if (found == null && r.Item2 != "group" && SILUtility.isValidEmail(r.Item3) && MaySendToUnregistered())
                    found = new SILUnregMsgRecipient { ID = r.Item3, Name = r.Item3 };
                if (found == null)
                    return Fail(ErrUserNotFound, "Recipient " + r.Item3 + " was not found");
                found.Role = r.Item1;
                if (r.Item1 != MsgRecipientRole.To && deliverCcBcc)
                    ccBccList.Add(found);
                else
                    toList.Add(found);
            }
            if (toList.Count == 0)
                return Fail(ErrBadValue, "A package needs at least one recipient");
            return true;
        }

        private SILMsgRecipient FindUser(string id)
        {
            DataRow r = Row("SELECT Username, RealName FROM users WHERE InstID=@i AND Deleted=0 AND (Username=@u OR LoginName=@u OR Email=@u) ORDER BY Username=@u DESC, LoginName=@u DESC",
                P("@i", User.InstID, "@u", id ?? string.Empty));
            return r == null ? null : new SILUserMsgRecipient { ID = S(r, "Username"), Name = S(r, "RealName") };
        }

        /// <summary>The organization lets its users send packages to addresses that are no users (guests).</summary>
        private bool MaySendToUnregistered() =>
            Value("SELECT AllowSendToUnregRecip FROM institutions WHERE ID=@i", P("@i", User.InstID)) == "1";

        private SILMsgRecipient FindGroup(string id)
        {
            DataRow r = Row("SELECT ID, Name FROM groups WHERE InstID=@i AND (CAST(ID AS CHAR)=@g OR Name=@g)", P("@i", User.InstID, "@g", id ?? string.Empty));
            return r == null ? null : new SILGroupMsgRecipient { ID = S(r, "ID"), Name = S(r, "Name") };
        }

        /// <summary>
        /// Posts a package as the sender (the signed-on user or a user it may send as) to the
        /// resolved recipients. Its attachments are the files the sender uploaded to its
        /// attachment mailbox that no package holds yet, and the files named in attachments.
        /// Returns the package ID, "0" when it is refused.
        /// </summary>
        public string MsgPost(string subject, SILMsgRecipientList toList, string parentId, CleanedMessage body, string attachments,
            string noReply, string composerType, string deliveryReceipts, string maxDownloads, string expirationHours, string derivativeId,
            string reserved, bool reserved2, bool sendNotifications, bool returnNotificationBody, object reserved3, bool deliverCcBcc,
            SILMsgRecipientList ccBccList, string sender, int classificationTypeId)
        {
            Engine.ClearError();
            sender = string.IsNullOrEmpty(sender) ? User.Username : sender;
            var all = (toList ?? new SILMsgRecipientList()).Concat(ccBccList ?? new SILMsgRecipientList()).ToList();
            if (all.Count == 0)
            {
                Fail(ErrBadValue, "A package needs at least one recipient");
                return "0";
            }
            string recipients = string.Join(",", all.Select(r => RoleName(r.Role) + ":" + (r is SILGroupMsgRecipient ? "group" : r is SILUnregMsgRecipient ? "unreg" : "user") + ":" + r.ID));
            var users = all.Where(r => !(r is SILUnregMsgRecipient)).SelectMany(r => UsersOf(r is SILGroupMsgRecipient ? "group" : "user", r.ID)).Distinct().ToList();
            var guests = all.OfType<SILUnregMsgRecipient>().Select(r => r.ID).Distinct(StringComparer.OrdinalIgnoreCase).ToList();
            if (users.Count == 0 && guests.Count == 0)
            {
                Fail(ErrUserNotFound, "None of the recipients is a user of the organization");
                return "0";
            }
            var files = new List<string>();
            DataTable pending = Rows("SELECT files.ID FROM files LEFT JOIN msgattachments ON msgattachments.FileID=files.ID WHERE files.FolderID=@b AND files.Deleted=0 AND msgattachments.ID IS NULL",
                P("@b", Boxes.BoxId(sender, MailboxEngine.Attachments)));
            if (pending == null)
                return "0";
            files.AddRange(pending.Rows.Cast<DataRow>().Select(r => S(r, "ID")));
            foreach (string f in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()))
                if (!files.Contains(f) && Count("SELECT COUNT(*) FROM files WHERE ID=@f AND UploadUsername=@s AND Deleted=0", P("@f", f, "@s", sender)) > 0)
                    files.Add(f);
            int.TryParse(noReply, out int nr);
            int.TryParse(maxDownloads, out int md);
            int.TryParse(expirationHours, out int eh);
            string id = SaveMessage(subject, recipients, parentId == "0" ? string.Empty : parentId, body?.Text, string.Join(",", files), nr, composerType,
                SILUtility.StrToBool(deliveryReceipts), md, eh, false, classificationTypeId, "sent", sender);
            if (id == "0")
                return id;
            Deliver(id, sender, MailboxEngine.Sent, false);
            foreach (string u in users)
                Deliver(id, u, MailboxEngine.Inbox, true);
            foreach (string email in guests)
                AddGuestAccess(id, email);
            Engine.LogAuditLong(AuditLogActions.Message.Post, User.InstID, sender, 0, string.Empty, 0, subject ?? string.Empty, id, string.Join(",", users.Concat(guests)), User.IPAddress, 0);
            if (sendNotifications)
                NotifyRecipients(id, subject, body?.Text, sender, users, guests);
            return id;
        }

        /// <summary>
        /// Mails the notification of the new package (as MsgGetNewPackageNotification writes it)
        /// to each user it went to who receives notifications (active, with an address and
        /// ReceivesNotification set; HTML for EmailFormat 1), and to each guest with the link that
        /// opens the package by the guest's access code. Sent from the organization's address
        /// through the SMTP server of the settings; a mail that fails is logged.
        /// </summary>
        private void NotifyRecipients(string msgId, string subject, string body, string sender, IEnumerable<string> users, IEnumerable<string> guests)
        {
            var notes = new List<Tuple<string, int, string>>();
            foreach (string u in users)
            {
                DataRow r = Row("SELECT Email, EmailFormat FROM users WHERE Username=@u AND Deleted=0 AND Status='active' AND ReceivesNotification>0 AND Email<>''", P("@u", u));
                if (r != null)
                    notes.Add(Tuple.Create(S(r, "Email"), I(r, "EmailFormat"), PackageUrl(msgId)));
            }
            foreach (string email in guests)
                notes.Add(Tuple.Create(email, 0, Globs.objUtility.GetURLHuman(User.InstBaseURL) + "/guestaccess.aspx?transaction=msgpassword&Arg06=" +
                    Uri.EscapeDataString(MsgGetGuestAccessCodeFromEmailMsgID(email, msgId))));
            string fromAddress = FromAddress();
            foreach (var note in notes)
            {
                string text = NewPackageNote(subject, body, note.Item2, sender, note.Item3), textBody = string.Empty, none = string.Empty, errMsg = string.Empty;
                string cc = string.Empty, bcc = string.Empty, replyTo = string.Empty;
                bool isHtml = note.Item2 == 1;
                if (Globs.objUtility.SendEmail(string.Empty, note.Item1, new System.Net.Mail.MailAddress(fromAddress), "New package: " + subject, ref text, ref textBody, ref isHtml,
                        ref cc, ref bcc, ref replyTo, ref none, ref errMsg, string.Empty, null, null, string.Empty) != (int)ErrLev.eSuccess)
                    Globs.objDebug.Log(30, "MsgPost: the notification of package " + msgId + " to " + note.Item1 + " was not sent: " + errMsg);
            }
        }

        private static string RoleName(MsgRecipientRole role) => role == MsgRecipientRole.Cc ? "cc" : role == MsgRecipientRole.Bcc ? "bcc" : "to";

        /// <summary>Whether the package is in one of the signed-on user's mailboxes, or the user sent it.</summary>
        public bool MsgCurrentUserCanAccessMessage(string msgId, bool reserved, string reserved2, bool reserved3) =>
            Count("SELECT COUNT(*) FROM msgboxes WHERE MsgID=@m AND Username=@me AND Deleted=0", P("@m", msgId ?? string.Empty, "@me", User.Username)) > 0
            || Count("SELECT COUNT(*) FROM messages WHERE ID=@m AND Sender=@me", P("@m", msgId ?? string.Empty, "@me", User.Username)) > 0;

        /// <summary>
        /// The package as the owner's mailbox (the signed-on user when no owner is given) holds it,
        /// as &lt;Message&gt; with its head (addresses, attachments) and body in &lt;MsgXML&gt;; BCC
        /// addresses only for the sender. Empty (with the error set) when the owner has no such package.
        /// </summary>
        public string MsgGetMessage(string msgId, bool markRead, string mailboxId, string owner, bool reserved, bool reserved2,
            bool reserved3, bool reserved4, bool reserved5)
        {
            owner = string.IsNullOrEmpty(owner) ? User.Username : owner;
            SILMsgInfo m = MessageOf(owner, msgId, mailboxId, markRead);
            return m == null ? string.Empty : MessageXml(m, owner);
        }

        private string MessageXml(SILMsgInfo m, string owner)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "Message");
            SILUtility.MakeTag(sb, "ID", m.Id);
            SILUtility.MakeTag(sb, "TimeStamp", SILUtility.MakeStandardTimeDate(m.TimeStamp));
            SILUtility.MakeTag(sb, "From", m.From?.Username ?? string.Empty);
            SILUtility.MakeTag(sb, "FromRealName", m.From?.Realname ?? string.Empty);
            SILUtility.MakeTag(sb, "Recipients", m.RecipientsString);
            SILUtility.MakeTag(sb, "Subject", m.Subject);
            SILUtility.MakeTag(sb, "ParentID", m.ParentId);
            SILUtility.MakeTag(sb, "MailboxID", m.MailboxId);
            SILUtility.MakeTag(sb, "IsNew", SILUtility.BoolToStr(m.IsNew));
            SILUtility.MakeTag(sb, "Recalled", SILUtility.BoolToStr(m.Recalled));
            SILUtility.StartTag(sb, "MsgXML");
            SILUtility.StartTag(sb, "msg");
            SILUtility.StartTag(sb, "head");
            SILUtility.StartTag(sb, "address");
            bool isSender = string.Equals(m.From?.Username, owner, StringComparison.OrdinalIgnoreCase);
            foreach (SILMsgRecipient r in m.Recipients.Where(r => r.Role != MsgRecipientRole.Bcc || isSender))
                sb.Append(SILMsgRecipientList.RecipientXml(r, RoleName(r.Role), NameOf(r)));
            SILUtility.EndTag(sb, "address");
            foreach (SILFile f in m.Attachments)
            {
                SILUtility.StartTag(sb, "attachment");
                SILUtility.MakeTag(sb, "ID", f.ID);
                SILUtility.MakeTag(sb, "InstID", f.OrgID);
                SILUtility.MakeTag(sb, "FolderID", f.FolderID);
                SILUtility.MakeTag(sb, "Name", f.Name);
                SILUtility.MakeTag(sb, "OriginalFilename", f.OriginalFilename);
                SILUtility.MakeTag(sb, "FileSize", f.FileSize);
                SILUtility.MakeTag(sb, "UploadStamp", SILUtility.MakeStandardTimeDate(f.UploadStamp));
                SILUtility.MakeTag(sb, "UploadUsername", f.UploadUsername);
                SILUtility.EndTag(sb, "attachment");
            }
            SILUtility.EndTag(sb, "head");
            SILUtility.MakeTag(sb, "body", m.Body ?? string.Empty, false);
            SILUtility.EndTag(sb, "msg");
            SILUtility.EndTag(sb, "MsgXML");
            SILUtility.EndTag(sb, "Message");
            return sb.ToString();
        }

        private string NameOf(SILMsgRecipient r) => r is SILUnregMsgRecipient ? r.ID : r is SILGroupMsgRecipient
            ? Value("SELECT Name FROM groups WHERE ID=@g", P("@g", r.ID))
            : Value("SELECT RealName FROM users WHERE Username=@u", P("@u", r.ID));

        /// <summary>
        /// Moves the owner's package from the source mailbox to the target one; with no target,
        /// into the source mailbox from whichever of the owner's mailboxes holds it.
        /// </summary>
        public bool MsgMove(string msgId, string sourceMailboxId, string targetMailboxId, string owner, bool reserved)
        {
            Engine.ClearError();
            owner = string.IsNullOrEmpty(owner) ? User.Username : owner;
            string target = string.IsNullOrEmpty(targetMailboxId) ? sourceMailboxId : targetMailboxId;
            string from = string.IsNullOrEmpty(targetMailboxId) ? string.Empty : sourceMailboxId;
            if (!Boxes.IsBoxOf(target, owner))
                return Fail(ErrUserNotFound, "Mailbox " + target + " was not found");
            if (MessageOf(owner, msgId, from, false) == null)
                return false;
            return Exec("UPDATE msgboxes SET MailboxID=@b WHERE MsgID=@m AND Username=@me AND Deleted=0", P("@b", target, "@m", msgId, "@me", owner));
        }

        /// <summary>The number of new packages in the signed-on user's mailboxes.</summary>
        public long MsgCountNew => Count("SELECT COUNT(*) FROM msgboxes WHERE Username=@me AND IsNew=1 AND Deleted=0", P("@me", User.Username));

        /// <summary>The new packages of all the user's mailboxes as &lt;Messages&gt;; with markRead they are no longer new afterwards.</summary>
        public string MsgListNew(bool markRead, int reserved)
        {
            var info = new OutCollectionInfo();
            List<SILMsgInfo> messages = MsgGetMessagesInfo(string.Empty, ref info, "SendStamp", false, 1, -1, true);
            if (messages == null)
                return string.Empty;
            string xml = MessagesXml(messages);
            if (markRead && messages.Count > 0)
            {
                IEnumerable<string> ids = messages.Select(m => m.Id.Value.ToString(CultureInfo.InvariantCulture)).ToList();
                if (!MsgINLISTMarkNotNew(ref ids, string.Empty))
                    return string.Empty;
            }
            return xml;
        }

        /// <summary>Takes each package (msgIds[i], in mailbox folderIds[i]) out of the user's mailboxes for good; "True" when all went.</summary>
        public string MsgINLISTDelete(string[] msgIds, string[] folderIds) =>
            EachInList(msgIds, folderIds, (m, b) => MsgGetMessageObj(m, b) != null
                && Exec("UPDATE msgboxes SET Deleted=1 WHERE MsgID=@m AND Username=@me", P("@m", m, "@me", User.Username)));

        /// <summary>Moves each package (msgIds[i], in mailbox folderIds[i]) to the user's Trash; "True" when all went.</summary>
        public string MsgINLISTTrash(string[] msgIds, string[] folderIds) =>
            EachInList(msgIds, folderIds, (m, b) => MsgGetMessageObj(m, b) != null
                && Exec("UPDATE msgboxes SET MailboxID=@t WHERE MsgID=@m AND Username=@me", P("@t", Boxes.BoxId(User.Username, MailboxEngine.Trash), "@m", m, "@me", User.Username)));

        private string EachInList(string[] msgIds, string[] folderIds, Func<string, string, bool> action)
        {
            Engine.ClearError();
            msgIds = msgIds ?? new string[0];
            for (int i = 0; i < msgIds.Length; i++)
            {
                string box = folderIds != null && i < folderIds.Length ? folderIds[i] : string.Empty;
                if (!action(msgIds[i], box))
                    return SILUtility.BoolToStr(false);
            }
            return SILUtility.BoolToStr(true);
        }

        /// <summary>
        /// The users (by username, login name, real name or e-mail address beginning with the
        /// name) or groups (by name) of the organization a recipient entry may stand for, as
        /// &lt;User&gt; (Username, RealName) or &lt;Group&gt; (ID, Name) elements, as the SDK
        /// (UserAddressBookLookup) reads them; count is how many.
        /// </summary>
        public string MsgUserLookup(string name, string type, string owner, ref int count, XmlDocument ownerList)
        {
            Engine.ClearError();
            count = 0;
            var sb = new StringBuilder();
            bool group = string.Equals(type, "group", StringComparison.OrdinalIgnoreCase);
            DataTable t = group
                ? Rows("SELECT ID, Name FROM groups WHERE InstID=@i AND (Name=@n OR Name LIKE @like) ORDER BY Name", P("@i", User.InstID, "@n", name ?? string.Empty, "@like", (name ?? string.Empty) + "%"))
                : Rows("SELECT Username, LoginName, RealName, Email FROM users WHERE InstID=@i AND Deleted=0 AND (Username=@n OR LoginName LIKE @like OR RealName LIKE @like OR Email LIKE @like) ORDER BY LoginName",
                    P("@i", User.InstID, "@n", name ?? string.Empty, "@like", (name ?? string.Empty) + "%"));
            if (t == null)
                return string.Empty;
            // A name that one entry matches exactly stands for that entry alone.
            DataRow[] exact = t.Rows.Cast<DataRow>().Where(r => group
                ? string.Equals(S(r, "Name"), name, StringComparison.OrdinalIgnoreCase)
                : new[] { S(r, "Username"), S(r, "LoginName"), S(r, "Email") }.Any(v => string.Equals(v, name, StringComparison.OrdinalIgnoreCase))).ToArray();
            foreach (DataRow r in exact.Length == 1 ? exact : t.Rows.Cast<DataRow>().ToArray())
            {
                SILUtility.StartTag(sb, group ? "Group" : "User");
                SILUtility.MakeTag(sb, "Type", group ? "group" : "user");
                SILUtility.MakeTag(sb, group ? "ID" : "Username", group ? S(r, "ID") : S(r, "Username"));
                SILUtility.MakeTag(sb, "Name", group ? S(r, "Name") : S(r, "LoginName"));
                if (!group)
                {
                    SILUtility.MakeTag(sb, "RealName", S(r, "RealName"));
                    SILUtility.MakeTag(sb, "Email", S(r, "Email"));
                }
                SILUtility.EndTag(sb, group ? "Group" : "User");
                count++;
            }
            return sb.ToString();
        }

        /// <summary>One of the user's drafts or templates as &lt;Message&gt; (msgloaddrafttemplate); empty with the error set for any other package.</summary>
        public string MsgGetDraftTemplate(string msgId)
        {
            Engine.ClearError();
            if (Count("SELECT COUNT(*) FROM messages INNER JOIN msgboxes ON msgboxes.MsgID=messages.ID WHERE messages.ID=@m AND msgboxes.Username=@me AND msgboxes.Deleted=0 AND messages.Kind IN ('draft','template')",
                    P("@m", msgId ?? string.Empty, "@me", User.Username)) == 0)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "No draft or template " + msgId);
                return string.Empty;
            }
            return MsgGetMessage(msgId, false, string.Empty, User.Username, false, false, false, false, false);
        }

        /// <summary>
        /// The users the signed-on user may send packages as (itself; an administrator also the
        /// other users of its organization) as &lt;User&gt; elements.
        /// </summary>
        public string MsgGetSendAsUserXML(string reserved, bool reserved2)
        {
            Engine.ClearError();
            DataTable t = Rows("SELECT Username, LoginName, RealName, Email FROM users WHERE InstID=@i AND Deleted=0 ORDER BY LoginName", P("@i", User.InstID));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows.Cast<DataRow>().Where(r => User.MayXUser(S(r, "Username"), User.InstID, "sendas", 10)))
            {
                SILUtility.StartTag(sb, "User");
                foreach (string col in new[] { "Username", "LoginName", "RealName", "Email" })
                    SILUtility.MakeTag(sb, col, S(r, col));
                SILUtility.EndTag(sb, "User");
            }
            return sb.ToString();
        }

        /// <summary>
        /// For the sender: each user the package went to and whether that user has opened it,
        /// as &lt;Receipt&gt; elements.
        /// </summary>
        public string MsgGetSendReceiptXML(string msgId, string reserved, string reserved2, bool reserved3)
        {
            Engine.ClearError();
            if (Value("SELECT Sender FROM messages WHERE ID=@m", P("@m", msgId ?? string.Empty)) != User.Username)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrForbidden, "Only the sender sees the receipts of package " + msgId);
                return string.Empty;
            }
            DataTable t = Rows("SELECT msgboxes.Username, msgboxes.IsNew, users.LoginName, users.RealName FROM msgboxes LEFT JOIN users ON users.Username=msgboxes.Username " +
                               "WHERE msgboxes.MsgID=@m AND msgboxes.Username<>@me ORDER BY users.LoginName", P("@m", msgId, "@me", User.Username));
            if (t == null)
                return string.Empty;
            var sb = new StringBuilder();
            foreach (DataRow r in t.Rows)
            {
                SILUtility.StartTag(sb, "Receipt");
                SILUtility.MakeTag(sb, "Username", S(r, "Username"));
                SILUtility.MakeTag(sb, "LoginName", S(r, "LoginName"));
                SILUtility.MakeTag(sb, "RealName", S(r, "RealName"));
                SILUtility.MakeTag(sb, "Read", I(r, "IsNew") == 0 ? "1" : "0");
                SILUtility.EndTag(sb, "Receipt");
            }
            return sb.ToString();
        }

        /// <summary>The package being written (subject line, then the body), kept in the user's file in the temporary folder.</summary>
        public bool MsgSaveToTempFile(string subject, string body)
        {
            string name = new string(("msgbody-" + User.Username).Select(c => System.IO.Path.GetInvalidFileNameChars().Contains(c) ? '_' : c).ToArray()) + ".txt";
            try
            {
                System.IO.File.WriteAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), name), (subject ?? string.Empty) + "\n" + (body ?? string.Empty), Encoding.UTF8);
                return true;
            }
            catch (Exception ex) when (ex is System.IO.IOException || ex is UnauthorizedAccessException)
            {
                return Fail(ErrDatabase, "The package could not be saved: " + ex.Message);
            }
        }

        /// <summary>
        /// The notification a recipient gets of a new package (msgpost with the notification body
        /// asked for): who sent it, its subject and body and where to read it; HTML for format 1,
        /// else text.
        /// </summary>
        public string MsgGetNewPackageNotification(string msgId, string subject, string parentId, SILMsgRecipientList toList, bool reserved,
            string body, int format, string sender)
        {
            return NewPackageNote(subject, body, format, sender, PackageUrl(msgId));
        }

        /// <summary>Where a registered recipient reads the package (human.aspx msgview).</summary>
        private string PackageUrl(string msgId) =>
            Globs.objUtility.GetURLHuman(User.InstBaseURL) + "/human.aspx?Arg12=msgview&Arg06=" + Uri.EscapeDataString(msgId ?? string.Empty);

        /// <summary>The notification of a new package with the address the recipient reads it at.</summary>
        private string NewPackageNote(string subject, string body, int format, string sender, string url)
        {
            DataRow s = Row("SELECT RealName, Email FROM users WHERE Username=@u", P("@u", string.IsNullOrEmpty(sender) ? User.Username : sender));
            string from = s == null ? sender : S(s, "RealName") + (S(s, "Email").Length > 0 ? " (" + S(s, "Email") + ")" : string.Empty);
            if (format == 1)
                return "<p>" + SILUtility.XHTMLClean(from) + " has sent you a package.</p><p>Subject: " + SILUtility.XHTMLClean(subject) + "</p><div>" + (body ?? string.Empty) +
                       "</div><p><a href=\"" + SILUtility.XHTMLClean(url) + "\">Read the package</a></p>";
            return from + " has sent you a package.\r\nSubject: " + subject + "\r\n\r\n" + SILUtility.XHTMLUnClean(body) + "\r\n\r\nRead it at " + url + "\r\n";
        }

        private static string MessagesXml(IEnumerable<SILMsgInfo> messages)
        {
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
                SILUtility.MakeTag(sb, "MailboxID", m.MailboxId);
                SILUtility.MakeTag(sb, "IsNew", SILUtility.BoolToStr(m.IsNew));
                SILUtility.EndTag(sb, "Message");
            }
            SILUtility.EndTag(sb, "Messages");
            return sb.ToString();
        }

        /// <summary>
        /// Deletes a mailbox its owner made (not Inbox, Sent, Drafts, Templates, Trash or the
        /// attachment mailbox); the packages in it go to the owner's Trash.
        /// </summary>
        internal bool DeleteMailbox(string mailboxId)
        {
            Engine.ClearError();
            DataRow f = Row("SELECT ID, Owner, SystemType FROM folders WHERE ID=@id AND FolderType=@t", P("@id", mailboxId ?? string.Empty, "@t", FolderTypes.FTYPE_MAILBOX));
            if (f == null)
                return Engine.ErrorCode == 0 && Fail(ErrUserNotFound, "Mailbox " + mailboxId + " was not found");
            string owner = S(f, "Owner");
            if (I(f, "SystemType") != 0)
                return Fail(ErrForbidden, "A system mailbox cannot be deleted");
            if (!User.MayXUser(owner, User.InstID, "sendas", 10))
                return Fail(ErrForbidden, "Not allowed to delete mailbox " + mailboxId);
            return Exec("UPDATE msgboxes SET MailboxID=@t WHERE MailboxID=@b", P("@t", Boxes.BoxId(owner, MailboxEngine.Trash), "@b", mailboxId))
                && Exec("DELETE FROM folders WHERE ID=@b", P("@b", mailboxId));
        }
    }

    public partial class SILEngine
    {
        /// <summary>Deletes a mailbox made by its owner; its packages go to the owner's Trash.</summary>
        public bool MailboxDelete(string mailboxId, bool reserved, bool reserved2, string reserved3, bool reserved4, object reserved5, object reserved6) =>
            msgEngine.DeleteMailbox(mailboxId);
    }
}
