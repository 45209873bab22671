using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Each user's mailboxes: folders of type Mailbox owned by the user, made on first use (Inbox,
    /// Sent, Drafts, Templates, Trash, and the folder attachments are kept in).
    /// </summary>
    public class MailboxEngine : SILSubEngine
    {
        public const string Inbox = "Inbox";
        public const string Sent = "Sent";
        public const string Drafts = "Drafts";
        public const string Templates = "Templates";
        public const string Trash = "Trash";
        public const string Attachments = "Attachments";

        private static readonly string[] Order = { Inbox, Sent, Drafts, Templates, Trash };

        private readonly SILEngine m_engine;
        private readonly SILGlobals m_globs;

        public MailboxEngine(SILEngine engine, SILGlobals globs)
        {
            m_engine = engine;
            m_globs = globs;
        }

        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        /// <summary>The ID of the user's mailbox of that name, made when missing.</summary>
        public string BoxId(string username, string name)
        {
            var p = P("@u", username, "@n", name, "@t", FolderTypes.FTYPE_MAILBOX);
            string id = Value("SELECT ID FROM folders WHERE Owner=@u AND Name=@n AND FolderType=@t", p);
            if (id.Length > 0)
                return id;
            string newId = Engine.folderEngine.FolderNewID();
            int inst = int.TryParse(Value("SELECT InstID FROM users WHERE Username=@u", P("@u", username)), out int i) ? i : User.InstID;
            Exec("INSERT INTO folders (ID, InstID, ParentID, Name, Description, FolderPath, FolderType, SystemType, Owner, CreateStamp, LastChangeStamp, LastContentActivityStamp) " +
                 "VALUES (@id, @inst, 0, @n, '', @path, @t, 1, @u, @now, @now, @now)",
                P("@id", newId, "@inst", inst, "@n", name, "@path", "/Mailboxes/" + username + "/" + name, "@t", FolderTypes.FTYPE_MAILBOX, "@u", username, "@now", DateTime.Now));
            return newId;
        }

        public bool IsBoxOf(string mailboxId, string username) =>
            Count("SELECT COUNT(*) FROM folders WHERE ID=@id AND Owner=@u AND FolderType=@t", P("@id", mailboxId ?? string.Empty, "@u", username, "@t", FolderTypes.FTYPE_MAILBOX)) > 0;

        /// <summary>The folder the user's package attachments are uploaded to.</summary>
        public SILFolder AttachmentFolder(string username)
        {
            string id = BoxId(username, Attachments);
            Engine.folderEngine.FolderFSCreateFolder(User.InstID, int.Parse(id, CultureInfo.InvariantCulture));
            return Engine.folderEngine.FolderGetDetails(int.Parse(id, CultureInfo.InvariantCulture));
        }

        private MailboxDto ToDto(DataRow r)
        {
            string name = S(r, "Name");
            return new MailboxDto
            {
                Id = I(r, "ID"),
                Name = name,
                Path = S(r, "FolderPath"),
                OrgId = I(r, "InstID"),
                Owner = S(r, "Owner"),
                OrderIndex = Array.IndexOf(Order, name),
                NewPackagesCount = (int)Count("SELECT COUNT(*) FROM msgboxes WHERE MailboxID=@b AND IsNew=1 AND Deleted=0", P("@b", I(r, "ID"))),
                AllPackagesCount = (int)Count("SELECT COUNT(*) FROM messages INNER JOIN msgboxes ON msgboxes.MsgID=messages.ID WHERE msgboxes.MailboxID=@b AND msgboxes.Deleted=0", P("@b", I(r, "ID"))),
                LastContentChangeTime = D(r, "LastContentActivityStamp"),
                FolderType = (Application.Contracts.Folders.FolderTypeEnum)I(r, "FolderType"),
            };
        }

        public List<MailboxDto> ListForUser(string userId)
        {
            Engine.ClearError();
            if (userId != User.Username && User.Permission < (int)Application.Contracts.Users.Enum.UserPermissionType.Admin)
            {
                Fail(ErrUserNotFound, "No mailboxes of user " + userId);
                return null;
            }
            foreach (string box in Order)
                BoxId(userId, box);
            DataTable t = Rows("SELECT * FROM folders WHERE Owner=@u AND FolderType=@t AND Name<>@a", P("@u", userId, "@t", FolderTypes.FTYPE_MAILBOX, "@a", Attachments));
            return t?.Rows.Cast<DataRow>().Select(ToDto).ToList();
        }

        public MailboxDto GetDetails(string mailboxId)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT * FROM folders WHERE ID=@id AND Owner=@u AND FolderType=@t", P("@id", mailboxId ?? string.Empty, "@u", User.Username, "@t", FolderTypes.FTYPE_MAILBOX));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Mailbox " + mailboxId + " was not found");
                return null;
            }
            return ToDto(r);
        }

        public bool EmptyTrash()
        {
            Engine.ClearError();
            return Exec("UPDATE msgboxes SET Deleted=1 WHERE Username=@u AND MailboxID=@b", P("@u", User.Username, "@b", BoxId(User.Username, Trash)));
        }
    }
}
