using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using ValvoVex.DMZ.Core;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Packages of guests: an address that is no user of the organization gets a guestmsgaccess
    /// row with an access code; the code (and the password whose validation code is kept, none
    /// by default) signs the guest on to that package, which it may read and answer.
    /// </summary>
    public partial class SILMsgEngine
    {
        /// <summary>Gives the guest at the address access to the package: a new access code, opened without a password.</summary>
        private bool AddGuestAccess(string msgId, string email)
        {
            string code = Guid.NewGuid().ToString("N") + Guid.NewGuid().ToString("N").Substring(0, 16);
            return Insert("guestmsgaccess", new Dictionary<string, object>
            {
                { "MsgID", msgId }, { "Username", SILCurrentUser.GUEST_USERNAME }, { "AccessCode", code }, { "Email", email },
                { "ValidationCode", MsgMakeGuestFileValidationCode(code, string.Empty) },
            }) > 0;
        }

        /// <summary>The validation code of a guest's password for the access code (SHA-256 of both, hex).</summary>
        public string MsgMakeGuestFileValidationCode(string accessCode, string password)
        {
            using (SHA256 sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes((accessCode ?? string.Empty) + "\n" + (password ?? string.Empty)));
                return string.Concat(hash.Select(b => b.ToString("x2")));
            }
        }

        /// <summary>The access code of the guest at the address to the package; "" when the guest has none.</summary>
        public string MsgGetGuestAccessCodeFromEmailMsgID(string email, string msgId) =>
            Value("SELECT AccessCode FROM guestmsgaccess WHERE Email=@e AND CAST(MsgID AS CHAR)=@m", P("@e", email ?? string.Empty, "@m", msgId ?? string.Empty));

        /// <summary>The package the access code opens, as &lt;Message&gt; (as msgread gives it; BCC addresses left out).</summary>
        public string MsgGetMessageForGuestXml(string accessCode, bool reserved)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT messages.*, 0 AS MailboxID, 0 AS IsNew, users.Username AS SenderID, users.LoginName, users.RealName, users.Email, users.InstID AS SenderInst, users.Permission AS SenderPermission " +
                            "FROM guestmsgaccess INNER JOIN messages ON messages.ID=guestmsgaccess.MsgID LEFT JOIN users ON users.Username=messages.Sender WHERE guestmsgaccess.AccessCode=@c",
                P("@c", accessCode ?? string.Empty));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "No package for this access code");
                return string.Empty;
            }
            return MessageXml(FromRow(r, true), string.Empty);
        }

        /// <summary>
        /// The guest answers its package: a new package from the guest's address to the
        /// package's sender (into the sender's Inbox), with the files the guest uploaded that are
        /// named in attachments. Returns its ID, "0" when refused.
        /// </summary>
        public string MsgPostForGuest(SILGuestPackageInfo pkg, string subject, CleanedMessage body, string attachments, string noReply,
            string composerType, int classificationTypeId)
        {
            Engine.ClearError();
            DataRow orig = pkg == null || pkg.PkgID == "0" ? null : Row("SELECT Sender, NoReply FROM messages WHERE ID=@m AND Recalled=0", P("@m", pkg.PkgID));
            if (orig == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "No package to answer");
                return "0";
            }
            if (I(orig, "NoReply") == (int)ValvoVex.DMZ.Application.Contracts.Packages.NoReplyEnum.DenyAllReplies)
            {
                Fail(ErrForbidden, "The package may not be answered");
                return "0";
            }
            string sender = S(orig, "Sender");
            int.TryParse(noReply, out int nr);
            long id = Insert("messages", new Dictionary<string, object>
            {
                { "InstID", pkg.InstID }, { "Sender", pkg.EmailAddr }, { "Subject", subject ?? string.Empty }, { "Body", body?.Text ?? string.Empty },
                { "ParentID", pkg.PkgID }, { "SendStamp", DateTime.Now }, { "MaxDownloads", 0 }, { "ExpireAfter", 0 }, { "DeliveryReceipt", 0 }, { "Secure", 0 },
                { "Recalled", 0 }, { "Kind", "sent" }, { "ClassificationType", classificationTypeId }, { "NoReply", nr }, { "ComposerType", composerType ?? string.Empty },
                { "Recipients", "to:user:" + sender },
            });
            if (id == 0)
                return "0";
            string msgId = id.ToString(System.Globalization.CultureInfo.InvariantCulture);
            Insert("msgrecipients", new Dictionary<string, object> { { "MsgID", id }, { "Role", (int)MsgRecipientRole.To }, { "Type", "user" }, { "Identifier", sender } });
            foreach (string f in (attachments ?? string.Empty).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(x => x.Trim()))
                if (Count("SELECT COUNT(*) FROM files WHERE ID=@f AND UploadUsername=@g AND Deleted=0", P("@f", f, "@g", SILCurrentUser.GUEST_USERNAME)) > 0)
                    Insert("msgattachments", new Dictionary<string, object> { { "MsgID", id }, { "FileID", f } });
            if (!Deliver(msgId, sender, MailboxEngine.Inbox, true))
                return "0";
            Engine.LogAuditLong(AuditLogActions.Message.Post, pkg.InstID, pkg.EmailAddr, 0, string.Empty, 0, subject ?? string.Empty, msgId, sender, User.IPAddress, 0);
            return msgId;
        }
    }
}
