using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.ClassLib.Dto;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Packages (secure messages): send, drafts and templates, the mailboxes that hold them, and attachments.</summary>
    public interface IMsgEngine
    {
        string MsgPost(string subject, string recipients, string parentId, CleanedMessage body, string attachments, int noReply,
            string composerType, bool? deliveryReceipts, int maxDownloads, int expirationHours, string derivativeId, bool? isSecure,
            int classificationTypeId);

        string MsgSaveAsDraft(string subject, string recipients, string to, string cc, string bcc, string parentId, CleanedMessage body,
            string attachments, string noReply, string composerType, string deliveryReceipts, string maxDownloads, string expirationHours,
            string derivativeId, string isSecure, string reserved, int classificationTypeId);

        string MsgSaveAsTemplate(string subject, string recipients, string to, string cc, string bcc, CleanedMessage body,
            string attachments, string noReply, string deliveryReceipts, string maxDownloads, string expirationHours,
            string derivativeId, string isSecure, string reserved, string composerType, int classificationTypeId);

        SILMsgInfo MsgGetMessageObj(string msgId, string mailboxId = "", string action = "", bool markRead = false);

        SILMsgInfo MsgGetMessageForGuest(string accessCode, bool markRead, string msgId);

        List<SILMsgInfo> MsgGetMessagesInfo(string mailboxId, ref OutCollectionInfo collectionInfo, string sortBy, bool sortAscending,
            int pageNum, int perPage = -1, bool newOnly = false, string[] sentTo = null, string[] receivedFrom = null);

        bool MsgDelete(string msgId, string mailboxId, string userId, bool throwError);

        bool MsgMove(ref string msgId, ref string mailboxId, string sourceMailboxId);

        bool MsgRecall(string msgId, string mailboxId);

        bool MsgINLISTMarkNew(ref IEnumerable<string> msgIds, string mailboxId);

        bool MsgINLISTMarkNotNew(ref IEnumerable<string> msgIds, string mailboxId);

        string MsgAddAttachmentFromExisting(string sourceFileId);

        bool MsgRemoveAttachment(string attachmentId, ref string msgId);

        bool CheckRecipientsOnFolderShareView(ref IList<UsersGroupsToAddFolderPermissions> found, ref string email, string reserved);
    }
}
