using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Mailboxes;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The engine as a whole (objEngine): the last error of any engine operation, the audit log
    /// and the current user's mailboxes.
    /// </summary>
    public interface IGlobalEngine
    {
        int ErrorCode { get; set; }

        string ErrorDescription { get; set; }

        void SetError(int code, string description);

        bool SendMFAVerificationCodeNotification(bool resend);

        void LogAuditLong(Enum action, object instId, string username, object folderId, string folderPath,
            object fileId, string fileName, string targetId, string targetName, string ipAddress, int errorNumber,
            string parm1 = "", string parm2 = "", string parm3 = "", object parm4 = null, string message = "",
            object xferSize = null, string agentBrand = "", string agentVersion = "", object duration = null,
            string cert = "", string virtualFolderId = "", string virtualFolderPath = "", string cscanName = "");

        List<MailboxDto> MailboxListForUser(string userId);

        MailboxDto GetMailboxDetails(string mailboxId);

        bool MailboxEmptyTrash();
    }
}
