using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Logs;
using ValvoVex.DMZ.Application.Contracts.Logs.Enum;
using ValvoVex.DMZ.Application.Contracts.Organizations;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Settings.AdHocTransfer;
using ValvoVex.DMZ.Application.Contracts.Settings.Appearance.Brand;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.Password;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.RemoteAccess;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.SingleSignon;
using ValvoVex.DMZ.Application.Contracts.Settings.Security.UserAuth;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Organization operations of the request handlers, on the institutions table and the tables of each setting.</summary>
    public partial class SILOrgEngine : SILSubEngine, IOrgEngine
    {
        protected override SILEngine Engine => m_engine;
        protected override SILGlobals Globs => m_globs;

        private bool MaySee(int orgId) => User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN || User.InstID == orgId;

        private bool MayChange(int orgId)
        {
            if (User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN || (User.InstID == orgId && User.Permission >= (int)UserPermissionType.Admin))
                return true;
            return Fail(ErrForbidden, "Not allowed to change organization " + orgId);
        }

        public bool InstIdExists(int orgId, bool includeDeleted)
        {
            return Count("SELECT COUNT(*) FROM institutions WHERE ID=@i", P("@i", orgId)) > 0;
        }

        public int InstAdd(string name, string shortName, string passphrase, string passphraseConfirm, string description,
            string techName, string techPhone, string techEmail, string baseUrl)
        {
            if (User.Permission < SILCurrentUser.PERMISSION_SYSADMIN)
            {
                Fail(ErrForbidden, "Only system administrators may add organizations");
                return -1;
            }
            int id = InstAdd(name, passphrase, passphraseConfirm, description, techName, techPhone, techEmail, baseUrl);
            if (id >= 0)
                Exec("UPDATE institutions SET ShortName=@s, Notes=@n WHERE ID=@i", P("@s", shortName ?? string.Empty, "@n", description ?? string.Empty, "@i", id));
            return id;
        }

        /// <summary>Makes the organization the default one when no organization is the default yet.</summary>
        public void SetDefaultOrgIfNotExists(int orgId)
        {
            if (Count("SELECT COUNT(*) FROM institutions WHERE DefaultInst=1") == 0)
                Exec("UPDATE institutions SET DefaultInst=1 WHERE ID=@i", P("@i", orgId));
        }

        private static OrgInfoDto OrgFromRow(DataRow r, bool all)
        {
            var o = new OrgInfoDto
            {
                Id = I(r, "ID"),
                Name = S(r, "Name"),
                ShortName = S(r, "ShortName"),
                BaseURL = S(r, "BaseURL"),
                AllowPassChangeRequests = I(r, "AllowPassChangeRequests") != 0,
                Language = S(r, "LangOrgDefault"),
                SecurityBanner = S(r, "SecurityBanner"),
                MfaTrustDeviceEnabled = I(r, "MFAAllowTrustDevice") != 0,
            };
            if (all)
            {
                o.TechName = S(r, "TechName");
                o.TechPhone = S(r, "TechPhone");
                o.TechEmail = S(r, "TechEmail");
                o.Notes = S(r, "Notes");
                o.UsersCount = I(r, "UsersCount");
                o.FoldersCount = I(r, "FoldersCount");
                o.FilesCount = I(r, "FilesCount");
            }
            return o;
        }

        private const string OrgSelect = "SELECT institutions.*, (SELECT COUNT(*) FROM users WHERE users.InstID=institutions.ID AND users.Deleted=0) AS UsersCount, " +
                                         "(SELECT COUNT(*) FROM folders WHERE folders.InstID=institutions.ID) AS FoldersCount, " +
                                         "(SELECT COUNT(*) FROM files WHERE files.InstID=institutions.ID AND files.Deleted=0) AS FilesCount";

        public OrgInfoDto InstGetInfo(int orgId, string reserved, bool includeAllFields)
        {
            Engine.ClearError();
            if (includeAllFields && !MaySee(orgId))
            {
                Fail(ErrForbidden, "No access to organization " + orgId);
                return null;
            }
            DataRow r = Row(OrgSelect + " FROM institutions WHERE ID=@i", P("@i", orgId));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Organization " + orgId + " was not found");
                return null;
            }
            return OrgFromRow(r, includeAllFields);
        }

        public ValvoVex.DMZ.Application.Contracts.Org.OrgInfoDto InstGetInstPublicInfo(string orgId, string reserved)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT ID, Name, LangOrgDefault, SecurityBanner, TechName, TechPhone, TechEmail, AllowPassChangeRequests, BaseURL FROM institutions WHERE ID=@i", P("@i", orgId ?? string.Empty));
            if (r == null)
                return null;
            return new ValvoVex.DMZ.Application.Contracts.Org.OrgInfoDto { Id = S(r, "ID"), Name = S(r, "Name"), Language = S(r, "LangOrgDefault"), SecurityBanner = S(r, "SecurityBanner"),
                TechName = S(r, "TechName"), TechPhone = S(r, "TechPhone"), TechEmail = S(r, "TechEmail"), AllowPassChangeRequests = I(r, "AllowPassChangeRequests") != 0, BaseURL = S(r, "BaseURL") };
        }

        public List<OrgInfoDto> InstList(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending)
        {
            Engine.ClearError();
            var parms = P("@me", User.InstID);
            string from = "FROM institutions" + (User.Permission >= SILCurrentUser.PERMISSION_SYSADMIN ? string.Empty : " WHERE ID=@me");
            DataTable t = Page(OrgSelect, from, parms, ref collectionInfo, pageNum, perPage, SortColumn(sortBy, "Name", "Name", "ID", "ShortName"), sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => OrgFromRow(r, true)).ToList();
        }

        /// <summary>Deletes an organization with its users, groups, folders and files; the name must match. The system organization stays.</summary>
        public bool InstDelete(int orgId, string orgName)
        {
            Engine.ClearError();
            if (User.Permission < SILCurrentUser.PERMISSION_SYSADMIN)
                return Fail(ErrForbidden, "Only system administrators may delete organizations");
            if (orgId == 0)
                return Fail(ErrForbidden, "The system organization cannot be deleted");
            string name = Value("SELECT Name FROM institutions WHERE ID=@i", P("@i", orgId));
            if (name.Length == 0)
                return Fail(ErrUserNotFound, "Organization " + orgId + " was not found");
            if (!string.Equals(name, orgName, StringComparison.Ordinal))
                return Fail(ErrBadValue, "The organization's name does not match");
            foreach (string table in new[] { "files", "folderuser", "folders", "groupuser", "groups", "users", "hostpermits", "reports", "passwordpolicies", "expirationpolicies" })
                if (!Exec("DELETE FROM " + table + " WHERE InstID=@i", P("@i", orgId)))
                    return false;
            return Exec("DELETE FROM institutions WHERE ID=@i", P("@i", orgId));
        }

        private bool SetInst(int orgId, Dictionary<string, object> values)
        {
            Engine.ClearError();
            if (!InstIdExists(orgId, false))
                return Fail(ErrUserNotFound, "Organization " + orgId + " was not found");
            if (!MayChange(orgId))
                return false;
            var parms = new Dictionary<string, object> { { "@id", orgId } };
            var sets = new List<string>();
            int i = 0;
            foreach (var kv in values)
            {
                sets.Add(kv.Key + "=@s" + i);
                parms["@s" + i++] = kv.Value ?? string.Empty;
            }
            return Exec("UPDATE institutions SET " + string.Join(",", sets) + " WHERE ID=@id", parms);
        }

        public bool InstChangeInfo(int orgId, string name, string shortName, string baseUrl, string notes)
        {
            if (string.IsNullOrWhiteSpace(name))
                return Fail(2000, "An organization needs a name");
            return SetInst(orgId, new Dictionary<string, object> { { "Name", name }, { "ShortName", shortName }, { "BaseURL", baseUrl }, { "Notes", notes } });
        }

        public bool InstChangeAllowOrgAdminsPasswordReset(int orgId, bool allow) =>
            SetInst(orgId, new Dictionary<string, object> { { "AllowOrgAdminsPassReset", allow ? 1 : 0 } });

        public bool InstUpdateMaximumUsers(string orgId, string totalUsers, string endUsers, string tempUsers, bool audit)
        {
            if (!int.TryParse(orgId, out int id))
                return Fail(ErrInvalidId, "Invalid organization ID " + orgId);
            if (User.Permission < SILCurrentUser.PERMISSION_SYSADMIN)
                return Fail(ErrForbidden, "Only system administrators may change user limits");
            if (!int.TryParse(totalUsers, out int total) || !int.TryParse(endUsers, out int end) || !int.TryParse(tempUsers, out int temp) || total < -1 || end < -1 || temp < -1)
                return Fail(ErrBadValue, "Invalid user limits");
            return SetInst(id, new Dictionary<string, object> { { "MaxTotalUsers", total }, { "MaxEndUsers", end }, { "MaxTempUsers", temp } });
        }

        public bool InstUpdateMessagingOpts(int orgId, bool showAdHocInLog, AdminPackageAccessType access) =>
            SetInst(orgId, new Dictionary<string, object> { { "ShowAdHocInLog", showAdHocInLog ? 1 : 0 }, { "AdminPackageAccess", (int)access } });

        public bool InstUpdateMsgUI(string orgId, string messageUi)
        {
            if (!int.TryParse(orgId, out int id))
                return Fail(ErrInvalidId, "Invalid organization ID " + orgId);
            return SetInst(id, new Dictionary<string, object> { { "MsgUI", messageUi } });
        }

        public DateTime? InstGetKeyRotationReminder(int orgId)
        {
            DataRow r = Row("SELECT KeyRotationReminder FROM institutions WHERE ID=@i", P("@i", orgId));
            return r != null && r[0] is DateTime dt ? dt : (DateTime?)null;
        }

        public DateTime? InstSetKeyRotationReminder(int orgId, DateTime? reminder)
        {
            if (!SetInst(orgId, new Dictionary<string, object> { { "KeyRotationReminder", reminder.HasValue ? (object)reminder.Value : DBNull.Value } }))
                return null;
            return InstGetKeyRotationReminder(orgId);
        }

        public List<IdPInformationDto> InstGetSAMLIdentityProviders(int orgId, OutCollectionInfo collectionInfo, int pageNum, int perPage,
            string sortBy, bool sortAscending, bool reserved)
        {
            Engine.ClearError();
            DataTable t = Page("SELECT *", "FROM fedidps WHERE InstID=@i", P("@i", orgId), ref collectionInfo, pageNum, perPage,
                SortColumn(sortBy, "Name", "Name", "IdPID"), sortAscending);
            return t?.Rows.Cast<DataRow>().Select(r => new IdPInformationDto { Id = S(r, "ID"), Name = S(r, "Name"), EntityId = S(r, "IdPID"), Enabled = true }).ToList();
        }

        #region Audit log

        private string Q(string v) => Globs.objWrap.QuoteForSQL(v ?? string.Empty);

        private string Like(string column, string v) => column + " LIKE " + Q("%" + (v ?? string.Empty).Replace("%", "\\%").Replace("_", "\\_") + "%");

        /// <summary>The log search's WHERE terms; each value the user typed is escaped into a quoted literal.</summary>
        public HistoryFiltersDto HistoryGetFilters(DateTime start, DateTime end, LogActionFilter action, string userNameContains, string userId,
            string reserved, string fileIdContains, string fileNameContains, LogSizeComparisonFilter sizeComparison, string size,
            string folderId, string folderPathContains, string ipContains, string agentBrandContains, LogSuccessFailureFilter successFailure)
        {
            var terms = new List<string>();
            if (start > new DateTime(1753, 1, 1))
                terms.Add("log.LogTime>=" + Globs.objWrap.FormatDateTime(start));
            if (end < DateTime.MaxValue.AddDays(-1))
                terms.Add("log.LogTime<=" + Globs.objWrap.FormatDateTime(end));
            switch (action)
            {
                case LogActionFilter.Upload: terms.Add("log.Action LIKE 'file_upload%'"); break;
                case LogActionFilter.Download: terms.Add("log.Action LIKE 'file_download%'"); break;
                case LogActionFilter.FileTransfer: terms.Add("(log.Action LIKE 'file_upload%' OR log.Action LIKE 'file_download%')"); break;
                case LogActionFilter.Administration: terms.Add("(log.Action LIKE 'user_%' OR log.Action LIKE 'group_%' OR log.Action LIKE 'inst_%' OR log.Action LIKE 'sys_%')"); break;
            }
            if (!string.IsNullOrEmpty(userNameContains)) terms.Add(Like("log.Username", userNameContains));
            if (!string.IsNullOrEmpty(userId)) terms.Add("log.Username=" + Q(userId));
            if (!string.IsNullOrEmpty(fileIdContains)) terms.Add(Like("log.FileID", fileIdContains));
            if (!string.IsNullOrEmpty(fileNameContains)) terms.Add(Like("log.FileName", fileNameContains));
            if (sizeComparison != LogSizeComparisonFilter.None && long.TryParse(size, out long bytes))
                terms.Add("log.XferSize" + (sizeComparison == LogSizeComparisonFilter.LargerOrEqual ? ">=" : "<=") + bytes.ToString(CultureInfo.InvariantCulture));
            if (int.TryParse(folderId, out int fid)) terms.Add("log.FolderID=" + fid.ToString(CultureInfo.InvariantCulture));
            if (!string.IsNullOrEmpty(folderPathContains)) terms.Add(Like("log.FolderPath", folderPathContains));
            if (!string.IsNullOrEmpty(ipContains)) terms.Add(Like("log.IPAddress", ipContains));
            if (!string.IsNullOrEmpty(agentBrandContains)) terms.Add(Like("log.AgentBrand", agentBrandContains));
            if (successFailure == LogSuccessFailureFilter.Success) terms.Add("log.Error=0");
            if (successFailure == LogSuccessFailureFilter.Error) terms.Add("log.Error<>0");
            return new HistoryFiltersDto { WhereClause = string.Join(" AND ", terms) };
        }

        public List<LogDto> GetOrgLogs(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, string sortDirection,
            string secondSortBy, string secondSortDirection, bool suppressSigns, bool suppressEmailNotes, bool suppressLogViews,
            string whereClause, string whereJoin, string forceIndexList)
        {
            Engine.ClearError();
            if (User.Permission < (int)UserPermissionType.Admin)
            {
                Fail(ErrForbidden, "Only administrators may read the audit log");
                return null;
            }
            string from = "FROM log LEFT JOIN users ON users.Username=log.Username " + (whereJoin ?? string.Empty) + " WHERE log.InstID=@i";
            if (suppressSigns) from += " AND log.Action NOT LIKE 'user_signon%'";
            if (suppressEmailNotes) from += " AND log.Action NOT LIKE '%notif%'";
            if (suppressLogViews) from += " AND log.Action NOT LIKE 'log_view%'";
            if (!string.IsNullOrEmpty(whereClause)) from += " AND " + whereClause;
            string sort = "log." + SortColumn(sortBy, "LogTime", "LogTime", "Action", "Username", "FileName", "FolderPath", "IPAddress", "XferSize", "ID");
            DataTable t = Page("SELECT log.*, users.LoginName, users.RealName", from, P("@i", User.InstID), ref collectionInfo, pageNum, perPage, sort,
                !string.Equals(sortDirection, "desc", StringComparison.OrdinalIgnoreCase));
            return t?.Rows.Cast<DataRow>().Select(r => new LogDto
            {
                LogTime = D(r, "LogTime"),
                Action = S(r, "Action"),
                AgentBrand = S(r, "AgentBrand"),
                AgentVersion = S(r, "AgentVersion"),
                WebFarmNode = I(r, "ResilNode"),
                VirtualFolderID = I(r, "VirtualFolderID"),
                VirtualFolderPath = S(r, "VirtualFolderPath"),
                ContentScannerName = S(r, "CScanName"),
                InterfaceType = S(r, "InterfaceType"),
                TransferSize = L(r, "XferSize"),
                Username = S(r, "Username"),
                UserLoginName = S(r, "LoginName"),
                UserFullName = S(r, "RealName"),
                TargetID = S(r, "TargetID"),
                TargetName = S(r, "TargetName"),
                FileName = S(r, "FileName"),
                FileID = S(r, "FileID"),
                FolderID = I(r, "FolderID"),
                FolderPath = S(r, "FolderPath"),
                Duration = L(r, "Duration"),
                Parm1 = S(r, "Parm1"),
                Parm2 = S(r, "Parm2"),
                Parm3 = S(r, "Parm3"),
                Parm4 = S(r, "Parm4"),
                Message = S(r, "Message"),
                ErrorCode = I(r, "Error"),
                IPAddress = S(r, "IPAddress"),
                ID = L(r, "ID"),
                OrgID = I(r, "InstID"),
            }).ToList();
        }

        #endregion

        #region Packages and ad hoc transfer

        public bool IsClassificationFieldRequired(int orgId) => Value("SELECT ClassificationRequired FROM institutions WHERE ID=@i", P("@i", orgId)) == "1";

        public List<PackageClassificationType> GetClassificationTypes()
        {
            DataTable t = Rows("SELECT * FROM classificationtypes WHERE InstID=@i ORDER BY OrderIndex", P("@i", User.InstID));
            return t?.Rows.Cast<DataRow>().Select(r => new PackageClassificationType { Id = I(r, "ID"), Value = S(r, "Value"), OrderIndex = I(r, "OrderIndex") }).ToList();
        }

        public bool IsClassificationTypeIdExists(int classificationTypeId) =>
            Count("SELECT COUNT(*) FROM classificationtypes WHERE ID=@c AND InstID=@i", P("@c", classificationTypeId, "@i", User.InstID)) > 0;

        public AdHocTransferAgingExpirationDto InstGetAHTAgingExpiration(int orgId, bool reserved)
        {
            Engine.ClearError();
            DataRow r = Row("SELECT HistoryTime, ArchiveMessages, MaxPackageExpirationHours, DefaultPackageExpirationHours FROM institutions WHERE ID=@i", P("@i", orgId));
            if (r == null)
            {
                if (Engine.ErrorCode == 0)
                    Fail(ErrUserNotFound, "Organization " + orgId + " was not found");
                return null;
            }
            return new AdHocTransferAgingExpirationDto
            {
                PackageRemainsNewForHours = I(r, "HistoryTime"),
                ArchivePackages = I(r, "ArchiveMessages") != 0,
                MaxUserPackageExpirationHours = I(r, "MaxPackageExpirationHours"),
                DefaultUserPackageExpirationHours = I(r, "DefaultPackageExpirationHours"),
            };
        }

        #endregion

        #region Appearance, logs and passwords

        public bool InstChangeNotifBrandingSettings(int orgId, bool useCustomBranding, bool reserved, bool reserved2) =>
            SetInst(orgId, new Dictionary<string, object> { { "UseCustomNotifBranding", useCustomBranding ? 1 : 0 } });

        /// <summary>The logo files' names as 005 LogosUpdateHandler writes them (logobig_, logoright_, headerbg_ and the organization ID under images/InstLogos).</summary>
        public LogosDto InstGetLogos(string orgId)
        {
            DataRow r = Row("SELECT UseCustomNotifBranding FROM institutions WHERE ID=@i", P("@i", orgId ?? string.Empty));
            if (r == null)
                return null;
            return new LogosDto
            {
                LeftLogoFilename = System.IO.Path.GetFileName(SILUtility.FindLogoFile("logobig_", orgId)),
                RightLogoFilename = System.IO.Path.GetFileName(SILUtility.FindLogoFile("logoright_", orgId)),
                BackgroundLogoFilename = System.IO.Path.GetFileName(SILUtility.FindLogoFile("headerbg_", orgId)),
                UseCustomNotifBranding = I(r, "UseCustomNotifBranding") != 0,
            };
        }

        public bool InstChangeLogRetention(int orgId, int retentionDays, bool archiveLogs)
        {
            if (retentionDays < 0)
                return Fail(ErrBadValue, "Invalid log retention " + retentionDays);
            return SetInst(orgId, new Dictionary<string, object> { { "LogRetention", retentionDays }, { "ArchiveLogsBeforeDeleting", archiveLogs ? 1 : 0 } });
        }

        public bool ChangeXPasswordPermissions(bool allowChangeOwnPassword, PasswordChangeEmailNotificationTypes notificationType,
            bool allowPasswordChangeRequests, int emailLinkMaxAge, bool recaptchaRequired, bool securityQuestionsRequired)
        {
            if (emailLinkMaxAge < 0)
                return Fail(ErrBadValue, "Invalid e-mail link age " + emailLinkMaxAge);
            return SetInst(User.InstID, new Dictionary<string, object>
            {
                { "NoUserXPassword", allowChangeOwnPassword ? 0 : 1 }, { "PasswordChangeNotification", (int)notificationType },
                { "AllowPassChangeRequests", allowPasswordChangeRequests ? 1 : 0 }, { "PassChangeRequestMaxAge", emailLinkMaxAge },
                { "RecaptchaRequired", recaptchaRequired ? 1 : 0 }, { "SecurityQuestionsRequired", securityQuestionsRequired ? 1 : 0 },
            });
        }

        /// <summary>The institutions and users columns that hold each user class's policy.</summary>
        private static string ClassColumn(UserPermissionType userClass, string kind)
        {
            switch (userClass)
            {
                case UserPermissionType.Admin: return "Admin" + kind;
                case UserPermissionType.FileAdmin: return "FileAdmin" + kind;
                case UserPermissionType.TemporaryUser: return "TempUser" + kind;
                case UserPermissionType.User: return "User" + kind;
                default: return null;
            }
        }

        private bool ChangeClassPolicy(int orgId, UserPermissionType userClass, int policyId, bool applyToExistingUsers, string kind, string policyTable, string userColumn)
        {
            Engine.ClearError();
            string column = ClassColumn(userClass, kind);
            if (column == null)
                return Fail(ErrBadValue, "Invalid user class " + userClass);
            if (policyId != 0 && Count("SELECT COUNT(*) FROM " + policyTable + " WHERE ID=@p AND InstID=@i", P("@p", policyId, "@i", orgId)) == 0)
                return Fail(ErrNotFound, "Policy " + policyId + " was not found");
            if (!SetInst(orgId, new Dictionary<string, object> { { column, policyId } }))
                return false;
            return !applyToExistingUsers || Exec("UPDATE users SET " + userColumn + "=@p WHERE InstID=@i AND Permission=@perm", P("@p", policyId, "@i", orgId, "@perm", (int)userClass));
        }

        public bool InstChangeUserClassPasswordPolicy(int orgId, UserPermissionType userClass, int policyId, bool applyToExistingUsers) =>
            ChangeClassPolicy(orgId, userClass, policyId, applyToExistingUsers, "PasswordPolicy", "passwordpolicies", "PasswordPolicy");

        public UserClassPasswordAgingPolicyDto GetAccountUserPasswordAgingPolicy(int orgId)
        {
            DataRow r = Row("SELECT AdminPasswordPolicy, FileAdminPasswordPolicy, UserPasswordPolicy, TempUserPasswordPolicy FROM institutions WHERE ID=@i", P("@i", orgId));
            return r == null ? null : new UserClassPasswordAgingPolicyDto
            {
                AdminPasswordAgingPolicyId = I(r, "AdminPasswordPolicy"),
                FileAdminPasswordAgingPolicyId = I(r, "FileAdminPasswordPolicy"),
                UserPasswordAgingPolicyId = I(r, "UserPasswordPolicy"),
                TempUserPasswordAgingPolicyId = I(r, "TempUserPasswordPolicy"),
            };
        }

        public bool InstChangeUserClassExpirationPolicy(int orgId, UserPermissionType userClass, int policyId, bool applyToExistingUsers) =>
            ChangeClassPolicy(orgId, userClass, policyId, applyToExistingUsers, "ExpirationPolicy", "expirationpolicies", "ExpirationPolicy");

        public UserClassExpirationPolicyDto GetAccountUserExpirationPolicy(int orgId)
        {
            DataRow r = Row("SELECT AdminExpirationPolicy, FileAdminExpirationPolicy, UserExpirationPolicy, TempUserExpirationPolicy FROM institutions WHERE ID=@i", P("@i", orgId));
            return r == null ? null : new UserClassExpirationPolicyDto
            {
                AdminExpirationPolicyId = I(r, "AdminExpirationPolicy"),
                FileAdminExpirationPolicyId = I(r, "FileAdminExpirationPolicy"),
                UserExpirationPolicyId = I(r, "UserExpirationPolicy"),
                TempUserExpirationPolicyId = I(r, "TempUserExpirationPolicy"),
            };
        }

        #endregion

        #region Remote access rules

        /// <summary>Rules of one permit type are kept in Priority order (1 first); a new rule goes first, in the middle or last.</summary>
        public HostAccessPriorityValues InstGetHostAccessPriorityValues(int instid, string permitType)
        {
            long n = Count("SELECT COUNT(*) FROM hostpermits WHERE InstID=@i AND PermitID=@p", P("@i", instid, "@p", permitType ?? "0"));
            return new HostAccessPriorityValues { NewHighest = 1, NewMiddle = (int)(n / 2) + 1, NewLowest = (int)n + 1 };
        }

        public int InstAddHostAccess(int instid, string rule, string host, int permit_type, string position, string comment)
        {
            Engine.ClearError();
            if (!MayChange(instid))
                return -1;
            if (string.IsNullOrWhiteSpace(host) || host.Any(c => char.IsWhiteSpace(c) || c == '\'' || c == ';'))
            {
                Fail(3101, "Invalid host name or address " + host);
                return -1;
            }
            if (Count("SELECT COUNT(*) FROM hostpermits WHERE InstID=@i AND PermitID=@p AND Host=@h", P("@i", instid, "@p", permit_type, "@h", host)) > 0)
            {
                Fail(3104, "A rule for " + host + " already exists");
                return -1;
            }
            if (!int.TryParse(position, out int priority) || priority < 1)
                priority = (int)Count("SELECT COUNT(*) FROM hostpermits WHERE InstID=@i AND PermitID=@p", P("@i", instid, "@p", permit_type)) + 1;
            if (!Exec("UPDATE hostpermits SET Priority=Priority+1 WHERE InstID=@i AND PermitID=@p AND Priority>=@pr", P("@i", instid, "@p", permit_type, "@pr", priority)))
                return -1;
            long id = Insert("hostpermits", new Dictionary<string, object> { { "InstID", instid }, { "PermitID", permit_type }, { "Host", host }, { "Rule", rule ?? "0" }, { "Priority", priority }, { "Comment", comment ?? string.Empty } });
            return id > 0 ? (int)id : -1;
        }

        public RemoteAccessRuleDto InstGetHostAccess(int instid, int id)
        {
            DataRow r = Row("SELECT * FROM hostpermits WHERE InstID=@i AND ID=@id", P("@i", instid, "@id", id));
            if (r == null)
                return null;
            return new RemoteAccessRuleDto
            {
                Id = I(r, "ID"),
                OrgId = I(r, "InstID"),
                Rule = (RemoteAccessRuleRules)I(r, "Rule"),
                Host = S(r, "Host"),
                PermitType = (RemoteAccessRulePermits)I(r, "PermitID"),
                Comment = S(r, "Comment"),
                Priority = I(r, "Priority"),
            };
        }

        #endregion
    }
}
