using System;
using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.Engine;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// The current user as the request handlers see it (ICurrentUser): who it is, which address it
    /// comes from, and the permission tests on organizations and folders.
    /// </summary>
    public partial class SILCurrentUser : SILUser, ICurrentUser
    {
        /// <summary>The user's ID (the users table's Username).</summary>
        public override string ID
        {
            get => Username;
            set
            {
                Username = value ?? string.Empty;
                ((ValvoVex.DMZ.Application.Contracts.Users.UserDto)this).Username = Username;
            }
        }

        public string IPAddress { get; set; } = string.Empty;

        public int ErrorCode { get; set; }

        public string ErrorDescription { get; set; } = string.Empty;

        int IUser.InstID
        {
            get => InstID;
            set => LoadInst(value);
        }

        UserPermissionType IUser.Permission
        {
            get => (UserPermissionType)Permission;
            set => Permission = (int)value;
        }

        /// <summary>The organization's antivirus and DLP scanning switches (1 = on).</summary>
        public int InstAVEnable => ToInt(Inst["AVEnable"]);
        public int InstAVBlockOnError => ToInt(Inst["AVBlockOnError"]);
        public int InstDLPEnable => ToInt(Inst["DLPEnable"]);
        public int InstDLPBlockOnError => ToInt(Inst["DLPBlockOnError"]);

        private static int ToInt(string s) => int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out int v) ? v : 0;

        /// <summary>
        /// Signs the user with this ID on as the current user (its organization, permission and
        /// names from the users table), its folder rights (folderperms) rebuilt when 024 TableCleanup dropped
        /// them. False when there is no such active user.
        /// </summary>
        public bool ActAsUser(string userId)
        {
            var row = m_globs.objWrap.Connection == null ? null
                : m_globs.objWrap.Connection.DoRead_DS("SELECT * FROM users WHERE Username=@u AND Deleted=0",
                    new System.Collections.Generic.Dictionary<string, object> { { "@u", userId ?? string.Empty } }, out string reason);
            if (row == null || row.Tables.Count == 0 || row.Tables[0].Rows.Count == 0)
                return false;
            SILUser u = FromRow(row.Tables[0].Rows[0]);
            ID = u.ID;
            LoginName = u.LoginName;
            Realname = u.Realname;
            Email = u.Email;
            Permission = (int)u.Permission;
            Status = u.Status;
            LoadInst(u.OrgID);
            OrgID = u.OrgID;
            m_globs.objEngine?.folderEngine.RebuildUserFolderPerms(Username, InstID);
            return true;
        }

        public void ResetCheck(string testUsername, bool onlyIfForced = false)
        {
            ErrorCode = 0;
            ErrorDescription = string.Empty;
        }

        public void ResetFolderState()
        {
        }

        public bool BecomeSysAdmin(bool audit)
        {
            if (Permission < PERMISSION_SYSADMIN)
            {
                ErrorCode = 2010;
                ErrorDescription = "Only a system administrator may act as one";
                return false;
            }
            if (m_actingAsOrgAdmin)
                SetSessionInst(0);
            m_actingAsOrgAdmin = false;
            LoadInst(0);
            return true;
        }

        /// <summary>
        /// A system administrator acts as an administrator of the organization; with updateDatabase for
        /// the rest of the sign-on session: its session row names the organization, which ActAs takes
        /// back up on the session's later requests.
        /// </summary>
        public bool BecomeInstAdmin(int instId, bool audit, bool updateDatabase = false)
        {
            if (Permission < PERMISSION_SYSADMIN)
            {
                ErrorCode = 2010;
                ErrorDescription = "Only a system administrator may act as an organization administrator";
                return false;
            }
            LoadInst(instId);
            m_actingAsOrgAdmin = true;
            if (updateDatabase)
                SetSessionInst(instId);
            return true;
        }

        /// <summary>The organization of the session row and session values (activesessions.InstID, MyInstID).</summary>
        private void SetSessionInst(int instId)
        {
            m_globs.objWrap.DoUpdateQuery("UPDATE activesessions SET InstID=@i WHERE SessionID=@s",
                new System.Collections.Generic.Dictionary<string, object> { { "@i", instId }, { "@s", SessionId } });
            m_globs.objSession?.SetValue("MyInstID", instId.ToString(CultureInfo.InvariantCulture));
        }

        private bool m_actingAsOrgAdmin;

        public bool IsSysAdminActingAsAnOrgAdmin() => m_actingAsOrgAdmin && Permission >= PERMISSION_SYSADMIN;

        /// <summary>Users of folder classes (end users, file administrators, administrators) have folders; temporary users and system administrators do not.</summary>
        public bool HasAccessToFolders()
        {
            return Permission >= (int)UserPermissionType.User && (Permission < PERMISSION_SYSADMIN || IsSysAdminActingAsAnOrgAdmin());
        }

        /// <summary>The WHERE term that keeps the folder permission rows of this user.</summary>
        public string GetMyUsernameWHEREClauseForFolderPerms(string folderperms = "")
        {
            string table = string.IsNullOrEmpty(folderperms) ? "folderperms" : folderperms;
            return table + ".Username='" + m_globs.objWrap.EscapeValue(Username) + "'";
        }

        /// <summary>Bits of the folder relationship each folder action needs.</summary>
        public static int FolderActionBit(string action)
        {
            switch ((action ?? string.Empty).ToLowerInvariant())
            {
                case "viewsubfolders": return 1;
                case "addsubfolders": return 2;
                case "delete": return 11;
                case "changesettings": return 13;
                case "readfiles": case "download": return 20;
                case "writefiles": case "upload": return 21;
                case "listfiles": return 22;
                case "deletefiles": return 23;
                case "share": return 24;
                default: return -1;
            }
        }

        /// <summary>
        /// Whether this user may do the action in the folder: administrators of its organization
        /// and the owner always may; other users when their folder permission row has the action's
        /// bit.
        /// </summary>
        public bool MayXF(int orgId, string folderId, int folderType, int systemType, string owner, string action)
        {
            if (orgId != InstID)
                return false;
            if (Permission >= (int)UserPermissionType.Admin || (!string.IsNullOrEmpty(owner) && owner == Username))
                return true;
            int bit = FolderActionBit(action);
            if (bit < 0)
                return false;
            string perm = m_globs.objWrap.Connection == null ? string.Empty
                : m_globs.objWrap.Connection.ReadValue("SELECT Permission FROM folderperms WHERE ID=@f AND Username=@u",
                    new System.Collections.Generic.Dictionary<string, object> { { "@f", folderId ?? string.Empty }, { "@u", Username } });
            return long.TryParse(perm, out long p) && SILUtility.BitIsSet(p, bit);
        }

        /// <summary>The folder test on a folder read by the engines.</summary>
        public bool MayXF(ref SILFolder folder, string action)
        {
            return folder != null && MayXF(folder.InstID, folder.ID.ToString(CultureInfo.InvariantCulture), folder.FolderType, folder.SystemType, folder.Owner, action);
        }

        /// <summary>Organization actions are for administrators of that organization and system administrators.</summary>
        public bool MayXInst(int orgId, string action)
        {
            if (Permission >= PERMISSION_SYSADMIN)
                return true;
            return orgId == InstID && Permission >= (int)UserPermissionType.Admin;
        }

        public bool MayXInst(string action) => MayXInst(InstID, action);

        public bool IsOrgAdminOrHigher() => Permission >= (int)UserPermissionType.Admin;

        public bool IsOrgAdmin() => Permission == (int)UserPermissionType.Admin || IsSysAdminActingAsAnOrgAdmin();

        public bool IsSysAdminOrHigher() => Permission >= PERMISSION_SYSADMIN;

        public bool IsGuestUser() => Permission == (int)UserPermissionType.TemporaryUser;
    }
}
