/*
 * Extends IUser with the signed-in user's state: identity, client IP address, and the last error
 * code and text. It adds methods that raise privilege to sys or inst admin, with optional
 * auditing, and that test rights on organisations and folders.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Engine
{
    public interface ICurrentUser : IUser
    {
        string ID { get; set; }

        string IPAddress { get; set; }

        int ErrorCode { get; set; }

        string ErrorDescription { get; set; }

        void ResetCheck(string testUsername, bool onlyIfForced = false);

        void ResetFolderState();

        bool BecomeSysAdmin(bool audit);

        /// <summary>
        /// updateDatabase defaults to false, so callers must opt in explicitly.
        /// </summary>
        bool BecomeInstAdmin(int messageId, bool audit, bool updateDatabase = false);

        bool IsSysAdminActingAsAnOrgAdmin();

        bool HasAccessToFolders();

        /// <summary>
        /// Returns SQL WHERE clause text as a string; the optional folderperms argument defaults to
        /// an empty string.
        /// </summary>
        string GetMyUsernameWHEREClauseForFolderPerms(string folderperms = "");

        bool MayXF(int orgId, string folderId, int folderType, int systemType, string owner, string action);

        /// <summary>
        /// One overload names the organisation explicitly; the other takes only the action.
        /// </summary>
        bool MayXInst(int orgId, string action);

        bool MayXInst(string action);
    }

}
