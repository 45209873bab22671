using System.ComponentModel;

namespace ValvoVex.DMZ.Application.Contracts.Reports
{
    /// <summary>
    /// Descriptions are display text; the numbers are stored, so do not renumber.
    /// </summary>
    public enum ReportCategories
    {
        [Description("File Transfer")]
        FileTransfer = 0,

        [Description("Ad Hoc Transfer")]
        AdHocTransfer = 1,

        [Description("Storage")]
        Storage = 2,

        [Description("User Maintenance")]
        UserMaintenance = 3,

        [Description("User Status")]
        UserStatus = 4,

        [Description("Security")]
        Security = 5,

        [Description("Performance")]
        Performance = 6,

        [Description("Content Scanning")]
        ContentScanning = 7,

        [Description("System")]
        System = 8,

        /// <summary>
        /// Custom, Default and Unknown follow the fixed categories and must stay last.
        /// </summary>
        [Description("Custom")]
        Custom = 9, //RC_CUSTOM

        [Description("Report Template")]
        Default = 10, //RC_DEFAULT

        [Description("Unknown")]
        Unknown = 11, //RC_UNKNOWN

        /// <summary>
        /// Named by the reports library (030) among the categories that take a date range; no
        /// report type belongs to it.
        /// </summary>
        [Description("Current User Activity")]
        CurrentUserActivity = 12
    }
}
