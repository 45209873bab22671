/*
 * Password enums and validator callback signatures used by package import and export. Each
 * callback receives the ValidateContext plus one node type: host, sysadmin, group, user, top
 * folder, sub folder or file.
 */
namespace Priveren.ServerPackage
{
    #region Import/Export - Kept in sync with ManagementConsole\Definitions.cs

    public enum PasswordStrength
    {
        Low,
        Medium,
        High,
        /// <summary>
        /// The prefixed names are aliases sharing the values of Low, Medium and High, so either
        /// spelling parses to the same member.
        /// </summary>
        Strength_Low = Low,
        Strength_Medium = Medium,
        Strength_High = High
    }

    public enum PasswordFormat
    {
        Unspecified,
        PlainText,
        SHA256,
        SHA512Salted,
        DMZPreMD5,
        ValvoVexV1,
        Format_MD5encr,
        Format_SHA1encr
    }

    // Delegates for Validators
    public delegate void HostValidatorCallbackType(ValidateContext vc, Host h);

    public delegate void SysAdminValidatorCallbackType(ValidateContext vc, SysAdmin h);

    public delegate void GroupValidatorCallbackType(ValidateContext vc, Group h);

    public delegate void UserValidatorCallbackType(ValidateContext vc, User h);

    public delegate void TopFolderValidatorCallbackType(ValidateContext vc, TopFolder h);

    public delegate void SubFolderValidatorCallbackType(ValidateContext vc, SubFolder h);

    public delegate void FileValidatorCallbackType(ValidateContext vc, File h);

    #endregion Import/Export - Kept in sync with ManagementConsole\Definitions.cs
}
