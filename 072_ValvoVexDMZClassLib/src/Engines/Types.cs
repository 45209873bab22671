namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Folder types (folders.FolderType) by the names the application layer uses.</summary>
    public enum FolderType
    {
        SUBFOLDER_LINKED = 1,
        Normal = 4,
        Home = 7,
        Archive = 10,
        Webpost = 19,
        Messages = 22,
        Mailbox = 25,
        MyFolderBackupFolder = 60,
        MyFolderAccountFolder = 61,
        MyFolderFTPDefaultFolder = 62,
        WorkspaceRecycleBin = 63,
    }

    /// <summary>Kinds of rows in a folder content listing (the values of 019's ContentItemTypeEnum).</summary>
    public enum FolderContentItemType
    {
        Folder = 0,
        File = 1,
    }

    /// <summary>Relationship bits of a folder entry (folderuser.Relationship).</summary>
    public enum FolderShareRelationship
    {
        None = 0,
        Owner = 1,
        ShareWith = 2,
    }

    /// <summary>States of a file row (files.Deleted).</summary>
    public enum FileState
    {
        active = 0,
        deleted = 1,
        uploading = 2,
        Obliterated = 3,
    }

    /// <summary>files.Deleted values by the names the content queries use.</summary>
    public enum FileDeletedFlagEnum
    {
        NotDeleted = 0,
        Deleted = 1,
        Offline = 2,
    }

    /// <summary>Result codes of the engines.</summary>
    public enum ValvoVexErrorCode
    {
        Success = 0,
        NoFolderAccess = 2010,
        MissingContent = 2020,
        StorageFull = 3730,
    }

    /// <summary>Constants of the stored data.</summary>
    public static class SILConstants
    {
        /// <summary>Database command timeout (seconds) of the long machine transactions (bundle downloads).</summary>
        public const int Rapid_SIL_Dialog_DBTimeout = 300;

        public enum Booleans
        {
            FALSE = 0,
            TRUE = 1,
        }
    }

    /// <summary>Recipient roles of a package.</summary>
    public enum MsgRecipientRole
    {
        To = 0,
        Cc = 1,
        Bcc = 2,
    }
}

namespace ValvoVex.DMZ.ClassLib.Dto
{
    /// <summary>A user, group or unregistered address a folder is to be shared with.</summary>
    public class UsersGroupsToAddFolderPermissions
    {
        /// <summary>"user", "group" or "unreg".</summary>
        public string Type { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
    }
}

namespace ValvoVex.DMZ.ClassLib.Collections
{
    internal static class CollectionsNamespace { }
}

namespace ValvoVex.DMZ.ClassLib.Constants
{
    internal static class ConstantsNamespace { }
}
