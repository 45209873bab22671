namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>
    /// Exit states and logging levels of the console programs. Exit states follow the task result codes
    /// (40 success, 20 error, 10 fatal); logging levels follow Core's LogLev scale.
    /// </summary>
    public enum SILConst
    {
        EXIT_SUCCESS = 40,
        EXIT_ERROR = 10,
        LOGGING_FATALERR = 10,
        LOGGING_HIGH = 30,
        LOGGING_STANDARD = 40,
        LOGGING_DETAIL = 50,
        LOGGING_DEBUGGING = 60,
    }

    /// <summary>Debug levels on the same 10..60 scale as Core's LogLev.</summary>
    public enum DebugLevels
    {
        DL_None = 0,
        DL_Errors = 10,
        DL_Warnings = 20,
        DL_Informuser = 30,
        DL_Info = 40,
        DL_Detail = 50,
        DL_All = 60,
        // Names the site's pages log with, on the same scale.
        Debug_Lev0_Customer_Error = 10,
        Debug_Lev2_Write_Calls_And_Failures = 20,
        Debug_Lev3_Read_Calls_And_Failures = 30,
        Debug_Lev5_Detail_Logic_Flow = 50,
        Debug_Lev6_Maximum_Detail = 60,
        Level20_AppError = 20,
        Level20_VerboseErrormessages = 20,
        Level30_TaskFailure = 30,
        Level50_APIInfo = 50,
        Level50_ProcessDiagnostic = 50,
        Level60_Diagnostic = 60,
        Level60_VariableDetail = 60,
    }

    /// <summary>Log levels of the older crypto layer, on the LogLev scale.</summary>
    public enum EX_LOGLEVELS
    {
        ERROR = 10,
        WARNING = 20,
        INFO = 40,
        DEBUG = 60,
    }

    /// <summary>Organization authentication methods (Institutions.AuthMethod).</summary>
    public enum EAuthMethod
    {
        amInternal = 0,
        amRADIUS = 1,
        amLDAP_Bind = 2,
        amLDAP_AdminBind = 3,
        amLDAP_Compare = 4,
        amExternal = 10,
    }

    /// <summary>Folder type numbers stored in folders.FolderType.</summary>
    public static class FolderTypes
    {
        public const int FTYPE_DISTRIBUTION = 4;
        public const int FTYPE_HOME = 7;
        public const int FTYPE_LOG = 10;
        public const int FTYPE_WEBPOST = 19;
        public const int FTYPE_MESSAGES = 22;
        public const int FTYPE_MAILBOX = 25;
        public const int FTYPE_ORGROOT = 99;
        public const int FTYPE_DRAFT = 26;
        // Types of the folder model 010 EmailNotify notifies in; no stored data in the tree fixes
        // their numbers, so they take free ones.
        public const int MyTable = 80;
        public const int SenderPickup = 81;
        public const int InsideEmailArchive = 82;
        public const int AccessDL = 83;
        public const int Drop = 84;
        public const int AccessOnly = 85;
    }

    /// <summary>Folder type numbers as an enum (folders.FolderType).</summary>
    public enum DbFolderType
    {
        Distribution = 4,
        HomeFolder = 7,
        SysLogs = 10,
        WebPosts = 19,
        Messages = 22,
        Mailbox = 25,
        SysReports = 28,
    }

    /// <summary>Reminder classes stored in foldernotifstamps.ReminderClass.</summary>
    public enum NotificationClass
    {
        SenderReminder = 1,
        RecipientReminder = 2,
        NoDownloadReminder = 3,
    }

    /// <summary>foldernotifstamps.ReminderClass by the names 010 EmailNotify uses.</summary>
    public enum FolderNotifStampClass
    {
        SelfNotification = NotificationClass.SenderReminder,
        RecipientNotification = NotificationClass.RecipientReminder,
    }

    /// <summary>folders.SenderReminderType of a folder whose upload confirmations are sent in batches (019 NotificationTypeEnum.Batch).</summary>
    public enum SenderFolderNoteType
    {
        NewFilesUpload = 3,
    }

    /// <summary>folders.RecipientReminderType of a folder whose new-file alerts are sent in batches (019 NotificationTypeEnum.Batch).</summary>
    public enum RecipientFolderNoteType
    {
        NewFilesAvailDL = 3,
    }

    /// <summary>folders.NotificationStyle: 0 tells every user with access (019 FolderNotificationStyleType.Normal).</summary>
    public enum VisibilitySetting
    {
        HelpDeskAdmin = 0,
    }

    /// <summary>Bits of institutions.EmailNoteFlags (1 and 16 are the reply and forward bits).</summary>
    public enum InstitutionNoteFlag
    {
        EmailNotificationCheckSenderPostingFilesHaveAntivirus = 1 << 6,
        EmailNotificationCheckSenderPostingFilesNotVirusInfected = 1 << 7,
    }

    /// <summary>Bits of files.MiscBitField (bit 3 marks UTF-8 text).</summary>
    public enum FileFlag
    {
        NoDownloadNotifyEligible = 1 << 4,
        SenderNotifySuppressedBelowQuotaCrossing = 1 << 5,
    }

    /// <summary>users.Deleted values.</summary>
    public enum UserDeletedFlag
    {
        NotDeleted = 0,
    }

    /// <summary>Which rights a folder's user list asks for.</summary>
    public enum PermissionSet
    {
        /// <summary>Every user with rights on the folder.</summary>
        All = 0,
    }

    /// <summary>Kinds of entry in folder permission lists (folderperminfo.EntryType).</summary>
    public enum EntryType
    {
        User = 0,
        UserGroup = 1,
    }

    /// <summary>User permission levels (users.Permission): higher includes lower.</summary>
    public enum Permission
    {
        EndUser = 10,
        FileAdmin = 20,
        InstAdmin = 30,
        Admin = 40,
    }
}
