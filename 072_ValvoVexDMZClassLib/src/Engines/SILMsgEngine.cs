using System;
using System.Collections.Generic;
using System.Data;
using ValvoVex.DMZ.Core;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib.Dto;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Packages are rows of messages; each user who holds a package (its sender, in Sent or
    /// Drafts, and each recipient, in Inbox) has a msgboxes row naming the mailbox and whether it
    /// is new. Attachments are files (in the sender's attachment folder) listed in msgattachments.
    /// </summary>
    public partial class SILMsgEngine : SILSubEngine, IMsgEngine
    {
        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public SILMsgEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        private MailboxEngine Boxes => new MailboxEngine(m_engine, m_globs);

        /// <summary>"Role:Type:Identifier" entries, comma separated, as the requests write them.</summary>
        private List<Tuple<MsgRecipientRole, string, string>> ParseRecipients(string recipients)
        {
            var list = new List<Tuple<MsgRecipientRole, string, string>>();
            foreach (string entry in (recipients ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string[] parts = entry.Trim().Split(':');
                if (parts.Length != 3)
                    continue;
                MsgRecipientRole role = parts[0].Equals("CC", StringComparison.OrdinalIgnoreCase) ? MsgRecipientRole.Cc
                    : parts[0].Equals("BCC", StringComparison.OrdinalIgnoreCase) ? MsgRecipientRole.Bcc : MsgRecipientRole.To;
                list.Add(Tuple.Create(role, parts[1].ToLowerInvariant(), parts[2]));
            }
            return list;
        }

        /// <summary>The users a recipient entry stands for: a user, or the members of a group.</summary>
        private List<string> UsersOf(string type, string id)
        {
            if (type == "group")
                return Rows("SELECT Username FROM groupuser WHERE GroupID=@g AND InstID=@i", P("@g", id, "@i", User.InstID))?.Rows.Cast<DataRow>().Select(r => S(r, "Username")).ToList() ?? new List<string>();
            if (type == "user" && Count("SELECT COUNT(*) FROM users WHERE Username=@u AND InstID=@i AND Deleted=0", P("@u", id, "@i", User.InstID)) > 0)
                return new List<string> { id };
            return new List<string>();
        }

        private string SaveMessage(string subject, string recipients, string parentId, string body, string attachments, int noReply,
            string composerType, bool deliveryReceipts, int maxDownloads, int expirationHours, bool isSecure, int classificationTypeId, string kind, string sender = null)
        {
            if (User.Permission < (int)UserPermissionType.TemporaryUser)
            {
                Fail(ErrForbidden, "Not allowed to send packages");
                return "0";
            }
            foreach (string fileId in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                if (Count("SELECT COUNT(*) FROM files WHERE ID=@f AND UploadUsername=@me AND Deleted=0", P("@f", fileId.Trim(), "@me", sender ?? User.Username)) <= 0)
                {
                    Fail(ErrBadAttachment, "Attachment " + fileId.Trim() + " is not an attachment of the sender");
                    return "0";
                }
            long id = Insert("messages", new Dictionary<string, object>
            {
                { "InstID", User.InstID }, { "Sender", sender ?? User.Username }, { "Subject", subject ?? string.Empty }, { "Body", body ?? string.Empty },
                { "ParentID", parentId ?? string.Empty }, { "SendStamp", DateTime.Now }, { "MaxDownloads", maxDownloads }, { "ExpireAfter", expirationHours },
                { "DeliveryReceipt", deliveryReceipts ? 1 : 0 }, { "Secure", isSecure ? 1 : 0 }, { "Recalled", 0 }, { "Kind", kind },
                { "ClassificationType", classificationTypeId }, { "NoReply", noReply }, { "ComposerType", composerType ?? string.Empty }, { "Recipients", recipients ?? string.Empty },
            });
            if (id == 0)
                return "0";
            foreach (var r in ParseRecipients(recipients))
                Insert("msgrecipients", new Dictionary<string, object> { { "MsgID", id }, { "Role", (int)r.Item1 }, { "Type", r.Item2 }, { "Identifier", r.Item3 } });
            foreach (string fileId in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                Insert("msgattachments", new Dictionary<string, object> { { "MsgID", id }, { "FileID", fileId.Trim() } });
            return id.ToString(CultureInfo.InvariantCulture);
        }

        private bool Deliver(string msgId, string username, string box, bool isNew) =>
            Insert("msgboxes", new Dictionary<string, object> { { "MsgID", msgId }, { "Username", username }, { "MailboxID", Boxes.BoxId(username, box) }, { "IsNew", isNew ? 1 : 0 }, { "Deleted", 0 } }) > 0;

        public string MsgPost(string subject, string recipients, string parentId, CleanedMessage body, string attachments, int noReply,
            string composerType, bool? deliveryReceipts, int maxDownloads, int expirationHours, string derivativeId, bool? isSecure,
            int classificationTypeId)
        {
            Engine.ClearError();
            var parsed = ParseRecipients(recipients);
            if (parsed.Count == 0)
            {
                Fail(ErrBadValue, "A package needs at least one recipient");
                return "0";
            }
            var users = parsed.SelectMany(r => UsersOf(r.Item2, r.Item3)).Distinct().ToList();
            if (users.Count == 0)
            {
                Fail(ErrUserNotFound, "None of the recipients is a user of the organization");
                return "0";
            }
            string id = SaveMessage(subject, recipients, parentId, body?.Text, attachments, noReply, composerType, deliveryReceipts ?? false,
                maxDownloads, expirationHours, isSecure ?? false, classificationTypeId, "sent");
            if (id == "0")
                return id;
            Deliver(id, User.Username, MailboxEngine.Sent, false);
            foreach (string u in users)
                Deliver(id, u, MailboxEngine.Inbox, true);
            Engine.LogAuditLong(AuditLogActions.Message.Post, User.InstID, User.Username, 0, string.Empty, 0, subject ?? string.Empty, id, string.Join(",", users), User.IPAddress, 0);
            return id;
        }

        public string MsgSaveAsDraft(string subject, string recipients, string to, string cc, string bcc, string parentId, CleanedMessage body,
            string attachments, string noReply, string composerType, string deliveryReceipts, string maxDownloads, string expirationHours,
            string derivativeId, string isSecure, string reserved, int classificationTypeId)
        {
            Engine.ClearError();
            int.TryParse(noReply, out int nr);
            int.TryParse(maxDownloads, out int md);
            int.TryParse(expirationHours, out int eh);
            string id = SaveMessage(subject, recipients, parentId, body?.Text, attachments, nr, composerType, SILUtility.StrToBool(deliveryReceipts), md, eh,
                SILUtility.StrToBool(isSecure), classificationTypeId, "draft");
            if (id != "0")
                Deliver(id, User.Username, MailboxEngine.Drafts, false);
            return id;
        }

        public string MsgSaveAsTemplate(string subject, string recipients, string to, string cc, string bcc, CleanedMessage body,
            string attachments, string noReply, string deliveryReceipts, string maxDownloads, string expirationHours,
            string derivativeId, string isSecure, string reserved, string composerType, int classificationTypeId)
        {
            Engine.ClearError();
            int.TryParse(noReply, out int nr);
            int.TryParse(maxDownloads, out int md);
            int.TryParse(expirationHours, out int eh);
            string id = SaveMessage(subject, recipients, string.Empty, body?.Text, attachments, nr, composerType, SILUtility.StrToBool(deliveryReceipts), md, eh,
                SILUtility.StrToBool(isSecure), classificationTypeId, "template");
            if (id != "0")
                Deliver(id, User.Username, MailboxEngine.Templates, false);
            return id;
        }

        private const string MsgSelect = "SELECT messages.*, msgboxes.MailboxID, msgboxes.IsNew, users.Username AS SenderID, users.LoginName, users.RealName, users.Email, users.InstID AS SenderInst, users.Permission AS SenderPermission FROM messages " +
                                         "INNER JOIN msgboxes ON msgboxes.MsgID=messages.ID LEFT JOIN users ON users.Username=messages.Sender ";

        private SILMsgInfo FromRow(DataRow r, bool full)
        {
            var m = new SILMsgInfo
            {
                Id = I(r, "ID"),
                Subject = S(r, "Subject"),
                Body = full && I(r, "Recalled") == 0 ? S(r, "Body") : null,
                TimeStamp = D(r, "SendStamp"),
                RecipientsString = string.Join(",", ParseRecipients(S(r, "Recipients")).Select(x => x.Item3)),
                MaxDownloads = I(r, "MaxDownloads"),
                ExpireAfter = I(r, "ExpireAfter"),
                DeliveryReceipts = I(r, "DeliveryReceipt") != 0,
                IsSecureBody = I(r, "Secure") != 0,
                IsNew = I(r, "IsNew") != 0,
                Recalled = I(r, "Recalled") != 0,
                ParentId = S(r, "ParentID"),
                MailboxId = S(r, "MailboxID"),
                NoReply = (NoReplyEnum)I(r, "NoReply"),
                From = new SILUser { ID = S(r, "SenderID").Length > 0 ? S(r, "SenderID") : S(r, "Sender"), LoginName = S(r, "LoginName"), Realname = S(r, "RealName"), Email = S(r, "Email"), OrgID = I(r, "SenderInst"), Permission = (UserPermissionType)I(r, "SenderPermission") },
            };
            if (I(r, "ClassificationType") != 0)
            {
                DataRow c = Row("SELECT * FROM classificationtypes WHERE ID=@c", P("@c", I(r, "ClassificationType")));
                if (c != null)
                    m.PackageClassificationType = new PackageClassificationType { Id = I(c, "ID"), Value = S(c, "Value"), OrderIndex = I(c, "OrderIndex") };
            }
            if (full)
            {
                foreach (var x in ParseRecipients(S(r, "Recipients")))
                {
                    SILMsgRecipient rcpt = x.Item2 == "group" ? new SILGroupMsgRecipient() : x.Item2 == "user" ? (SILMsgRecipient)new SILUserMsgRecipient() : new SILUnregMsgRecipient();
                    rcpt.ID = x.Item3;
                    rcpt.Role = x.Item1;
                    rcpt.Name = NameOf(rcpt);
                    m.Recipients.Add(rcpt);
                }
            }
            DataTable files = Rows("SELECT files.*, folders.FolderPath FROM msgattachments INNER JOIN files ON files.ID=msgattachments.FileID LEFT JOIN folders ON folders.ID=files.FolderID WHERE msgattachments.MsgID=@m AND files.Deleted=0", P("@m", m.Id));
            if (files != null && I(r, "Recalled") == 0)
                m.Attachments = files.Rows.Cast<DataRow>().Select(f => SILFile.FromRow(f, S(f, "FolderPath"))).ToList();
            return m;
        }

        public SILMsgInfo MsgGetMessageObj(string msgId, string mailboxId = "", string action = "", bool markRead = false) =>
            MessageOf(User.Username, msgId, mailboxId, markRead);

        /// <summary>The package as the owner's mailbox holds it (the signed-on user, or a user it may act for).</summary>
        private SILMsgInfo MessageOf(string owner, string msgId, string mailboxId, bool markRead)
        {
            Engine.ClearError();
            var parms = P("@m", msgId ?? string.Empty, "@me", owner);
            string where = "WHERE messages.ID=@m AND msgboxes.Username=@me AND msgboxes.Deleted=0";
            if (!string.IsNullOrEmpty(mailboxId))
            {
                where += " AND msgboxes.MailboxID=@b";
                parms["@b"] = mailboxId;
            }
            DataRow r = Row(MsgSelect + where, parms);
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Package " + msgId + " was not found");
                return null;
            }
            SILMsgInfo m = FromRow(r, true);
            if (markRead && m.IsNew)
                Exec("UPDATE msgboxes SET IsNew=0 WHERE MsgID=@m AND Username=@me", P("@m", msgId, "@me", owner));
            return m;
        }

        /// <summary>A temporary user reads the package its access code belongs to.</summary>
        public SILMsgInfo MsgGetMessageForGuest(string accessCode, bool markRead, string msgId)
        {
            Engine.ClearError();
            string id = Value("SELECT MsgID FROM guestmsgaccess WHERE AccessCode=@c AND Username=@me", P("@c", accessCode ?? string.Empty, "@me", User.Username));
            if (id.Length == 0 || (!string.IsNullOrEmpty(msgId) && msgId != id))
            {
                Fail(ErrUserNotFound, "No package for this access code");
                return null;
            }
            return MsgGetMessageObj(id, string.Empty, string.Empty, markRead);
        }

        public List<SILMsgInfo> MsgGetMessagesInfo(string mailboxId, ref OutCollectionInfo collectionInfo, string sortBy, bool sortAscending,
            int pageNum, int perPage = -1, bool newOnly = false, string[] sentTo = null, string[] receivedFrom = null)
        {
            Engine.ClearError();
            var parms = P("@me", User.Username);
            string from = "FROM messages INNER JOIN msgboxes ON msgboxes.MsgID=messages.ID LEFT JOIN users ON users.Username=messages.Sender WHERE msgboxes.Username=@me AND msgboxes.Deleted=0";
            if (!string.IsNullOrEmpty(mailboxId))
            {
                if (!Boxes.IsBoxOf(mailboxId, User.Username))
                {
                    Fail(ErrUserNotFound, "Mailbox " + mailboxId + " was not found");
                    return null;
                }
                from += " AND msgboxes.MailboxID=@b";
                parms["@b"] = mailboxId;
            }
            if (newOnly)
                from += " AND msgboxes.IsNew=1";
            if (receivedFrom != null && receivedFrom.Length > 0)
            {
                from += " AND messages.Sender IN (" + string.Join(",", receivedFrom.Select((s, i) => "@rf" + i)) + ")";
                for (int i = 0; i < receivedFrom.Length; i++) parms["@rf" + i] = receivedFrom[i];
            }
            if (sentTo != null && sentTo.Length > 0)
            {
                from += " AND (" + string.Join(" OR ", sentTo.Select((s, i) => "messages.Recipients LIKE @st" + i)) + ")";
                for (int i = 0; i < sentTo.Length; i++) parms["@st" + i] = "%:" + sentTo[i] + "%";
            }
            string sort = "messages." + SortColumn(sortBy, "SendStamp", "SendStamp", "Subject", "Sender");
            DataTable t = Page(MsgSelect.Substring(0, MsgSelect.IndexOf(" FROM messages", StringComparison.Ordinal)), from, parms, ref collectionInfo, pageNum, perPage, sort, sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => FromRow(r, false)).ToList();
        }

        /// <summary>
        /// A package leaves the owner's mailbox (userId, the signed-on user when empty, or a user
        /// it may send as) for the owner's Trash; from Trash it is gone for the owner.
        /// </summary>
        public bool MsgDelete(string msgId, string mailboxId, string userId, bool throwError)
        {
            Engine.ClearError();
            string owner = string.IsNullOrEmpty(userId) || User.IsCurrentUser(userId) ? User.Username : userId;
            if (!User.MayXUser(owner, User.InstID, "sendas", 10))
                return Fail(ErrForbidden, "Not allowed to delete the packages of " + owner);
            SILMsgInfo m = MessageOf(owner, msgId, mailboxId, false);
            if (m == null)
                return false;
            string trash = Boxes.BoxId(owner, MailboxEngine.Trash);
            if (m.MailboxId == trash)
                return Exec("UPDATE msgboxes SET Deleted=1 WHERE MsgID=@m AND Username=@me", P("@m", msgId, "@me", owner));
            return Exec("UPDATE msgboxes SET MailboxID=@t WHERE MsgID=@m AND Username=@me", P("@t", trash, "@m", msgId, "@me", owner));
        }

        public bool MsgMove(ref string msgId, ref string mailboxId, string sourceMailboxId)
        {
            Engine.ClearError();
            if (!Boxes.IsBoxOf(mailboxId, User.Username))
                return Fail(ErrUserNotFound, "Mailbox " + mailboxId + " was not found");
            if (MsgGetMessageObj(msgId, sourceMailboxId) == null)
                return false;
            return Exec("UPDATE msgboxes SET MailboxID=@b WHERE MsgID=@m AND Username=@me", P("@b", mailboxId, "@m", msgId, "@me", User.Username));
        }

        /// <summary>The sender recalls a package: its body and attachments are no longer shown to anyone.</summary>
        public bool MsgRecall(string msgId, string mailboxId)
        {
            Engine.ClearError();
            if (MsgGetMessageObj(msgId, mailboxId) == null)
                return false;
            if (Value("SELECT Sender FROM messages WHERE ID=@m", P("@m", msgId)) != User.Username)
                return Fail(ErrForbidden, "Only the sender may recall package " + msgId);
            return Exec("UPDATE messages SET Recalled=1 WHERE ID=@m", P("@m", msgId));
        }

        private bool MarkNew(IEnumerable<string> msgIds, string mailboxId, int value)
        {
            Engine.ClearError();
            foreach (string id in msgIds ?? Enumerable.Empty<string>())
            {
                if (MsgGetMessageObj(id, mailboxId) == null)
                    return false;
                if (!Exec("UPDATE msgboxes SET IsNew=@v WHERE MsgID=@m AND Username=@me", P("@v", value, "@m", id, "@me", User.Username)))
                    return false;
            }
            return true;
        }

        public bool MsgINLISTMarkNew(ref IEnumerable<string> msgIds, string mailboxId) => MarkNew(msgIds, mailboxId, 1);

        public bool MsgINLISTMarkNotNew(ref IEnumerable<string> msgIds, string mailboxId) => MarkNew(msgIds, mailboxId, 0);

        /// <summary>Copies a file the user may read into the user's attachment folder, uploaded by the user; the copy's ID becomes the attachment's.</summary>
        public string MsgAddAttachmentFromExisting(string sourceFileId)
        {
            Engine.ClearError();
            if (Engine.fileEngine.FileRow(sourceFileId, "readfiles") == null)
                return "0";
            SILFolder box = Boxes.AttachmentFolder(User.Username);
            int id = box == null ? 0 : Engine.fileEngine.CopyFileRow(sourceFileId, box, uploader: User.Username);
            return id.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>Removes an attachment of the package being written and takes it out of the comma-separated attachment list (068 guestaccess removeattch passes its Arg09).</summary>
        public bool MsgRemoveAttachment(string attachmentId, ref string attachments)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT ID FROM files WHERE ID=@f AND UploadUsername=@me AND Deleted=0", P("@f", attachmentId ?? string.Empty, "@me", User.Username));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Attachment " + attachmentId + " was not found");
                return false;
            }
            string sentIn = Value("SELECT msgattachments.MsgID FROM msgattachments INNER JOIN messages ON messages.ID=msgattachments.MsgID WHERE msgattachments.FileID=@f AND messages.Kind='sent'", P("@f", attachmentId));
            if (sentIn.Length > 0)
                return Fail(ErrForbidden, "The attachment belongs to a sent package");
            attachments = string.Join(",", (attachments ?? string.Empty).Split(',').Select(x => x.Trim()).Where(x => x.Length > 0 && x != attachmentId));
            return Exec("DELETE FROM msgattachments WHERE FileID=@f", P("@f", attachmentId)) && Exec("UPDATE files SET Deleted=1 WHERE ID=@f", P("@f", attachmentId));
        }

        /// <summary>Who an address a folder is shared with stands for: a user with that e-mail or login, a group of that name, or an unregistered address.</summary>
        public bool CheckRecipientsOnFolderShareView(ref IList<UsersGroupsToAddFolderPermissions> found, ref string email, string reserved)
        {
            Engine.ClearError();
            found = new List<UsersGroupsToAddFolderPermissions>();
            DataTable users = Rows("SELECT Username, RealName FROM users WHERE InstID=@i AND Deleted=0 AND (Email=@e OR LoginName=@e)", P("@i", User.InstID, "@e", email ?? string.Empty));
            if (users == null)
                return false;
            foreach (DataRow r in users.Rows)
                found.Add(new UsersGroupsToAddFolderPermissions { Type = "user", Id = S(r, "Username"), Name = S(r, "RealName") });
            DataTable groups = Rows("SELECT ID, Name FROM groups WHERE InstID=@i AND Name=@e", P("@i", User.InstID, "@e", email ?? string.Empty));
            if (groups != null)
                foreach (DataRow r in groups.Rows)
                    found.Add(new UsersGroupsToAddFolderPermissions { Type = "group", Id = S(r, "ID"), Name = S(r, "Name") });
            if (found.Count == 0 && SILUtility.isValidEmail(email))
                found.Add(new UsersGroupsToAddFolderPermissions { Type = "unreg", Id = email, Name = email });
            return true;
        }
    }
}
