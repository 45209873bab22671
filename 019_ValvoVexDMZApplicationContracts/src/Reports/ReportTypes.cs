/*
 * Enumerates report kinds, grouped by name prefix into ad hoc transfer, file transfer, user
 * maintenance, user status, security, storage, performance, content scanning, system, custom and
 * template reports, with Unknown last. Each member carries a Description attribute holding its
 * display text. That text repeats across groups, so a label such as Total only identifies a report
 * together with the member's prefix. No member has an explicit value, so the numbers run by
 * position from 0 to 111.
 */
using System;
using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    /// <summary>
    /// Numbering is positional. Inserting, removing or reordering a member renumbers every member
    /// after it, so anything holding these values as integers would then point at other reports.
    /// Adding a member just before Unknown shifts only Unknown.
    /// </summary>
    public enum ReportTypes
    {
        /// <summary>
        /// Value 0, so default(ReportTypes) and an unset field read as this snapshot report rather
        /// than as Unknown.
        /// </summary>
        [Description("User Snapshot")] AdHocTransferUserSnapshot,

        /// <summary>
        /// The ad hoc transfer group runs from 1 to 12. Combined breakdowns here put the time
        /// period before the user or group, as in AdHocTransferByMonthByUser with the text By
        /// Month, By User.
        /// </summary>
        [Description("Total")] AdHocTransferTotal,
        [Description("By Month")] AdHocTransferByMonth,
        [Description("By Week")] AdHocTransferByWeek,
        [Description("By Day")] AdHocTransferByDay,
        [Description("By User")] AdHocTransferByUser,
        [Description("By Month, By User")] AdHocTransferByMonthByUser,
        [Description("By Week, By User")] AdHocTransferByWeekByUser,
        [Description("By Day, By User")] AdHocTransferByDayByUser,
        [Description("By Group")] AdHocTransferByGroup,
        [Description("By Month, By Group")] AdHocTransferByMonthByGroup,
        [Description("By Week, By Group")] AdHocTransferByWeekByGroup,
        [Description("By Day, By Group")] AdHocTransferByDayByGroup,

        /// <summary>
        /// File transfer reports take 13 through 32. Unlike the ad hoc group, combined names put
        /// the subject first, as in FileTransferByUserByMonth with the text By User, By Month.
        /// </summary>
        [Description("Total")] FileTransferTotal,
        [Description("By Month")] FileTransferByMonth,
        [Description("By Week")] FileTransferByWeek,
        [Description("By Day")] FileTransferByDay,
        [Description("By User")] FileTransferByUser,
        [Description("By User, By Month")] FileTransferByUserByMonth,
        [Description("By User, By Week")] FileTransferByUserByWeek,
        [Description("By User, By Day")] FileTransferByUserByDay,
        [Description("By Group")] FileTransferByGroup,
        [Description("By Group, By Month")] FileTransferByGroupByMonth,
        [Description("By Group, By Week")] FileTransferByGroupByWeek,
        [Description("By Group, By Day")] FileTransferByGroupByDay,
        [Description("By IP")] FileTransferByIP,
        [Description("By IP, By Month")] FileTransferByIPByMonth,
        [Description("By IP, By Week")] FileTransferByIPByWeek,
        [Description("By IP, By Day")] FileTransferByIPByDay,
        [Description("By Interface")] FileTransferByInterface,
        [Description("By Interface, By Month")] FileTransferByInterfaceByMonth,
        [Description("By Interface, By Week")] FileTransferByInterfaceByWeek,
        [Description("By Interface, By Day")] FileTransferByInterfaceByDay,

        /// <summary>
        /// User maintenance reports take 33 through 40, and each time split is also offered per
        /// activity.
        /// </summary>
        [Description("Total")] UserMaintenanceTotal,
        [Description("By Month")] UserMaintenanceByMonth,
        [Description("By Week")] UserMaintenanceByWeek,
        [Description("By Day")] UserMaintenanceByDay,
        [Description("By Activity")] UserMaintenanceByActivity,
        [Description("By Activity, By Month")] UserMaintenanceByActivityByMonth,
        [Description("By Activity, By Week")] UserMaintenanceByActivityByWeek,
        [Description("By Activity, By Day")] UserMaintenanceByActivityByDay,

        /// <summary>
        /// User status reports take 41 through 56 and have no By Month, By Week or By Day variant.
        /// </summary>
        [Description("Folder Quota, Any")] UserStatusFolderQuotaAny,
        [Description("Folder Quota, Defined")] UserStatusFolderQuotaDefined,
        [Description("Folder Quota, Near or Above")] UserStatusFolderQuotaNearAbove,
        [Description("Package Quota, Any")] UserStatusPackageQuotaAny,
        [Description("Package Quota, Defined")] UserStatusPackageQuotaDefined,
        [Description("Package Quota, Near or Above")] UserStatusPackageQuotaNearAbove,
        [Description("Active Users")] UserStatusActiveUsers,
        [Description("Inactive Users")] UserStatusInactiveUsers,
        [Description("Password About To Expire")] UserStatusPasswordAboutToExpire,
        [Description("Sign On Notice Accepted")] UserStatusSignOnNoticeAccepted,
        [Description("Group Summary")] UserStatusGroupSummary,
        [Description("Group Membership")] UserStatusGroupMembership,
        [Description("User List For Auditors")] UserStatusUserListForAuditors,
        [Description("Default Home Folder Permissions")] UserStatusDefaultHomeFolderPermissions,
        [Description("Folder Permissions")] UserStatusFolderPermissions,
        [Description("Address Books")] UserStatusAddressBooks,

        /// <summary>
        /// Security reports take 57 through 64: four suspicious-activity views, then current and
        /// historical lockouts for IPs and for users.
        /// </summary>
        [Description("Suspicious Usernames - Many Attempts")] SecuritySuspiciousUsernamesManyAttempts,
        [Description("Suspicious Usernames - Many IPs")] SecuritySuspiciousUsernamesManyIPs,
        [Description("Suspicious IPs - Many Attempts")] SecuritySuspiciousIPsManyAttempts,
        [Description("Suspicious IPs - Many Usernames")] SecuritySuspiciousIPsManyUsernames,
        [Description("Locked Out IPs - Current")] SecurityLockedOutIPsCurrent,
        [Description("Locked Out IPs - Historical")] SecurityLockedOutIPsHistorical,
        [Description("Locked Out Users - Current")] SecurityLockedOutUsersCurrent,
        [Description("Locked Out Users - Historical")] SecurityLockedOutUsersHistorical,

        /// <summary>
        /// Storage reports take 65 through 69.
        /// </summary>
        [Description("Total")] StorageTotal,
        [Description("By Folder")] StorageByFolder,
        [Description("By Folder, Including Subfolders")] StorageByFolderIncludingSubFolders,
        [Description("By User")] StorageByUser,
        [Description("By Group")] StorageByGroup,

        /// <summary>
        /// Performance reports take 70 through 96, in threes (All, By Hour, By Day) for each of
        /// nine measures. They split by hour, not by the week and month splits the transfer groups
        /// use.
        /// </summary>
        [Description("CPU - All")] PerformanceCPUAll,
        [Description("CPU - By Hour")] PerformanceCPUByHour,
        [Description("CPU - By Day")] PerformanceCPUByDay,
        [Description("Disk - All")] PerformanceDiskAll,
        [Description("Disk - By Hour")] PerformanceDiskByHour,
        [Description("Disk - By Day")] PerformanceDiskByDay,
        [Description("Handles - All")] PerformanceHandlesAll,
        [Description("Handles - By Hour")] PerformanceHandlesByHour,
        [Description("Handles - By Day")] PerformanceHandlesByDay,
        [Description("Memory Usage - All")] PerformanceMemUsageAll,
        [Description("Memory Usage - By Hour")] PerformanceMemUsageByHour,
        [Description("Memory Usage - By Day")] PerformanceMemUsageByDay,
        [Description("Virtual Memory - All")] PerformanceVMSizeAll,
        [Description("Virtual Memory - By Hour")] PerformanceVMSizeByHour,
        [Description("Virtual Memory - By Day")] PerformanceVMSizeByDay,
        [Description("Processes - All")] PerformanceProcessesAll,
        [Description("Processes - By Hour")] PerformanceProcessesByHour,
        [Description("Processes - By Day")] PerformanceProcessesByDay,
        [Description("Sessions - All")] PerformanceSessionsAll,
        [Description("Sessions - By Hour")] PerformanceSessionsByHour,
        [Description("Sessions - By Day")] PerformanceSessionsByDay,
        [Description("Threads - All")] PerformanceThreadsAll,
        [Description("Threads - By Hour")] PerformanceThreadsByHour,
        [Description("Threads - By Day")] PerformanceThreadsByDay,
        [Description("Summary - All")] PerformanceSummaryAll,
        [Description("Summary - By Hour")] PerformanceSummaryByHour,
        [Description("Summary - By Day")] PerformanceSummaryByDay,

        /// <summary>
        /// Content scanning reports take 97 through 106. The maintenance entries repeat the user
        /// maintenance pattern, with a Maintenance - prefix in their text.
        /// </summary>
        [Description("Violations Blocked")] ContentScanningViolations,
        [Description("DLP Violations (Allowed and Blocked)")] ContentScanningDLPViolations,
        [Description("Maintenance - Total")] ContentScanningMaintenanceTotal,
        [Description("Maintenance - By Month")] ContentScanningMaintenanceByMonth,
        [Description("Maintenance - By Week")] ContentScanningMaintenanceByWeek,
        [Description("Maintenance - By Day")] ContentScanningMaintenanceByDay,
        [Description("Maintenance - By Activity")] ContentScanningMaintenanceByActivity,
        [Description("Maintenance - By Activity, By Month")] ContentScanningMaintenanceByActivityByMonth,
        [Description("Maintenance - By Activity, By Week")] ContentScanningMaintenanceByActivityByWeek,
        [Description("Maintenance - By Activity, By Day")] ContentScanningMaintenanceByActivityByDay,
        /// <summary>
        /// System reports on organization keys take 107 and 108.
        /// </summary>
        [Description("Organization Keys")] SystemOrgKeys,
        [Description("Organization Key Rotations")] SystemOrgKeyRotations,
        /// <summary>
        /// CustomCustom (109) and DefaultDefault (110) repeat their category name as the report
        /// part, keeping the prefix-plus-kind naming of the other members.
        /// </summary>
        [Description("Custom")] CustomCustom,
        [Description("Report Template")] DefaultDefault,
        /// <summary>
        /// Unknown is 111, the highest value, not 0, so it is not the default. A cast from an
        /// out-of-range integer yields an undefined value rather than Unknown.
        /// </summary>
        [Description("Unknown")] Unknown
    }
}
