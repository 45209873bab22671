using System;
using System.Collections.Generic;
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
    /// <summary>The WHERE terms an audit log search adds (HistoryGetFilters).</summary>
    public class HistoryFiltersDto
    {
        public string WhereClause { get; set; } = string.Empty;
        public string WhereJoin { get; set; } = string.Empty;
        public string ForceIndexList { get; set; } = string.Empty;
    }

    /// <summary>Priorities a new remote access rule can take in its list.</summary>
    public class HostAccessPriorityValues
    {
        public int NewHighest { get; set; }
        public int NewMiddle { get; set; }
        public int NewLowest { get; set; }
    }

    /// <summary>Organizations and their settings.</summary>
    public interface IOrgEngine
    {
        bool InstIdExists(int orgId, bool includeDeleted);

        int InstAdd(string name, string shortName, string passphrase, string passphraseConfirm, string description,
            string techName, string techPhone, string techEmail, string baseUrl);

        void SetDefaultOrgIfNotExists(int orgId);

        OrgInfoDto InstGetInfo(int orgId, string reserved, bool includeAllFields);

        ValvoVex.DMZ.Application.Contracts.Org.OrgInfoDto InstGetInstPublicInfo(string orgId, string reserved);

        List<OrgInfoDto> InstList(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, bool sortAscending);

        bool InstDelete(int orgId, string orgName);

        bool InstChangeInfo(int orgId, string name, string shortName, string baseUrl, string notes);

        bool InstChangeAllowOrgAdminsPasswordReset(int orgId, bool allow);

        bool InstUpdateMaximumUsers(string orgId, string totalUsers, string endUsers, string tempUsers, bool audit);

        bool InstUpdateMessagingOpts(int orgId, bool showAdHocInLog, AdminPackageAccessType access);

        bool InstUpdateMsgUI(string orgId, string messageUi);

        DateTime? InstGetKeyRotationReminder(int orgId);

        DateTime? InstSetKeyRotationReminder(int orgId, DateTime? reminder);

        List<IdPInformationDto> InstGetSAMLIdentityProviders(int orgId, OutCollectionInfo collectionInfo, int pageNum, int perPage,
            string sortBy, bool sortAscending, bool reserved);

        HistoryFiltersDto HistoryGetFilters(DateTime start, DateTime end, LogActionFilter action, string userNameContains, string userId,
            string reserved, string fileIdContains, string fileNameContains, LogSizeComparisonFilter sizeComparison, string size,
            string folderId, string folderPathContains, string ipContains, string agentBrandContains, LogSuccessFailureFilter successFailure);

        List<LogDto> GetOrgLogs(ref OutCollectionInfo collectionInfo, int pageNum, int perPage, string sortBy, string sortDirection,
            string secondSortBy, string secondSortDirection, bool suppressSigns, bool suppressEmailNotes, bool suppressLogViews,
            string whereClause, string whereJoin, string forceIndexList);

        bool IsClassificationFieldRequired(int orgId);

        List<PackageClassificationType> GetClassificationTypes();

        bool IsClassificationTypeIdExists(int classificationTypeId);

        AdHocTransferAgingExpirationDto InstGetAHTAgingExpiration(int orgId, bool reserved);

        bool InstChangeNotifBrandingSettings(int orgId, bool useCustomBranding, bool reserved, bool reserved2);

        LogosDto InstGetLogos(string orgId);

        bool InstChangeLogRetention(int orgId, int retentionDays, bool archiveLogs);

        bool ChangeXPasswordPermissions(bool allowChangeOwnPassword, PasswordChangeEmailNotificationTypes notificationType,
            bool allowPasswordChangeRequests, int emailLinkMaxAge, bool recaptchaRequired, bool securityQuestionsRequired);

        bool InstChangeUserClassPasswordPolicy(int orgId, UserPermissionType userClass, int policyId, bool applyToExistingUsers);

        UserClassPasswordAgingPolicyDto GetAccountUserPasswordAgingPolicy(int orgId);

        bool InstChangeUserClassExpirationPolicy(int orgId, UserPermissionType userClass, int policyId, bool applyToExistingUsers);

        UserClassExpirationPolicyDto GetAccountUserExpirationPolicy(int orgId);

        HostAccessPriorityValues InstGetHostAccessPriorityValues(int instid, string permitType);

        int InstAddHostAccess(int instid, string rule, string host, int permit_type, string position, string comment);

        RemoteAccessRuleDto InstGetHostAccess(int instid, int id);
    }
}
