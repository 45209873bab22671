using System;
using System.Reflection;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Names the database table an enum member stands for.</summary>
    [AttributeUsage(AttributeTargets.Field)]
    public sealed class TableNameAttribute : Attribute
    {
        public TableNameAttribute(string name) { Name = name; }
        public string Name { get; }
    }

    /// <summary>Tables addressed through the SQL builders.</summary>
    public enum SqlTable
    {
        [TableName("files")] Files,
        [TableName("folders")] Folders,
        [TableName("institutions")] Institutions,
        [TableName("users")] Users,
        [TableName("newfiles")] NewFiles,
        [TableName("folderfile")] FolderFile,
        [TableName("filetokens")] FileTokens,
        [TableName("auditlogfailedaccess")] AuditLogFailedAccess,
        [TableName("downloadhash")] DownloadHash,
        [TableName("filedownloadhash")] FileDownloadHash,
        [TableName("userusedmfacodes")] TABLE_USER_USED_MFA_CODES,
        [TableName("files")] XFile,
        [TableName("files")] INCLUDE_FILES,
        [TableName("folders")] INCLUDE_FOLDERS,
        [TableName("filetransfers")] XferLog,
        [TableName("filetransfers")] INCLUDE_FILE_TRANSFERS,
        [TableName("xinst")] xinst,
        [TableName("wfkeymgmtstate")] wfKeyMgmtState,
        // Tables whose encrypted columns the key rotation (051) rewrites, named by the columns it reads.
        [TableName("files")] SAVED_SETTINGS,
        [TableName("filetransfers")] WORKFLOW_HISTORY,
        [TableName("authsources")] AUTOMATION,
        [TableName("certinfo")] CERTIFICATES,
        [TableName("entitlements")] ENTITLEMENTS,
        [TableName("sessionvars")] LPC_STORAGE,
        [TableName("users")] LPC_USER,
        [TableName("settings")] SETTINGS,
        [TableName("userusedmfacodes")] USED_CODES,
        /// <summary>A download of several files as one zip (its hash), as the download handler records it.</summary>
        [TableName("downloadhash")] MultipleDownload,
        /// <summary>The files of such a download.</summary>
        [TableName("filedownloadhash")] MultipleDownloadFile,
        /// <summary>The authorization codes a native client's SAML sign-on (PKCE) is given.</summary>
        [TableName("pkceauthorizationcode")] PkceAuthorizationCode,
    }

    public static class EnumExtensions
    {
        /// <summary>The table name given by the member's TableName attribute, else the member name.</summary>
        public static string GetTableNameAttribute(this Enum value)
        {
            FieldInfo field = value.GetType().GetField(value.ToString());
            var attr = field?.GetCustomAttribute<TableNameAttribute>();
            return attr != null ? attr.Name : value.ToString();
        }
    }
}
