/*
 * Transfer shape of a user that keeps several settings as raw stored values and exposes typed
 * views over them. EmailFormat, ReceivesNotification and AuthMethod are integers where -1 means
 * unset, and their Enum properties map -1 to null and null back to -1. Status is a lowercase
 * string read back through a case-insensitive parse. Username and ID are one value under two
 * names.
 */
using System;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UserDto
{
    private const int UNDEFINED_INT = -1;

    /// <summary>
    /// Public field, not a property; ID reads and writes it, so setting either changes both.
    /// </summary>
    public string? Username;
    public virtual string? ID
    {
        get => Username;
        set => Username = value;
    }
    public int OrgID { get; set; }
    public string? LoginName { get; set; }
    public string? Realname { get; set; }
    public string? Email { get; set; }
    
    public int EmailFormat { get; set; } = UNDEFINED_INT;
    public UserEmailFormatEnum? EmailFormatEnum
    {
        get => GetNullableEnumValue<UserEmailFormatEnum>(EmailFormat);
        set => EmailFormat = value is null ? UNDEFINED_INT : (int)value.Value;
    }
    public string? Notes { get; set; }
    public UserPermissionType Permission { get; set; }
    public string? Status { get; set; }
    public UserStatusEnum? StatusEnum
    {
        get => GetNullableEnumValue<UserStatusEnum>(Status);
        // Stores the member name in lower case, and the getter parses case-insensitively, so the
        // value round-trips through StatusEnum.
        set => Status = value != null ? System.Enum.GetName(typeof(UserStatusEnum), value).ToLower() : null;
    }
    public string? StatusNote { get; set; }
    public DateTime? PasswordChangeStamp { get; set; }
    public DateTime? LastLoginStamp { get; set; }
    public int ReceivesNotification { get; set; } = UNDEFINED_INT;
    public UserReceivesNotificationEnum? ReceivesNotificationEnum
    {
        get => GetNullableEnumValue<UserReceivesNotificationEnum>(ReceivesNotification);
        set => ReceivesNotification = value is null ? UNDEFINED_INT : (int)value.Value;
    }
    public int? MustChangePassword { get; set; }
    public long? Quota { get; set; }
    public long? TotalFileSize { get; set; }

    #region UserProduct
    public int AuthMethod { get; set; } = UNDEFINED_INT;
    public UserAuthMethodEnum? AuthMethodEnum
    {
        get => GetNullableEnumValue<UserAuthMethodEnum>(AuthMethod);
        set => AuthMethod = value is null ? UNDEFINED_INT : (int)value.Value;
    }

    public string? Language { get; set; }

    public long HomeFolderID { get; set; }
    public long DefaultFolderID { get; set; }

    public int? ExpirationPolicy { get; set; }
    public int LiveViewListLength { get; set; }
    public int UserListLength { get; set; }
    public int FileListLength { get; set; }
    public virtual UserPermissions? CurrentUserPermissions { get; set; }
    #endregion

    
    /// <summary>
    /// The enum check is needed at runtime because the struct, IConvertible constraint alone also
    /// admits types such as int.
    /// </summary>
    private static T? GetNullableEnumValue<T>(string? value) where T : struct, IConvertible
    {
        if (!typeof(T).IsEnum)
            throw new ArgumentException("T must be an enum.");
        
        // A null or unparsable string makes TryParse return false, which yields null; numeric
        // strings such as "2" also parse.
        if (System.Enum.TryParse(value, ignoreCase: true, out T result))
            return result;

        return null;
    }
    
    private static T? GetNullableEnumValue<T>(int value) where T : struct, IConvertible
    {
        if (!typeof(T).IsEnum)
            throw new ArgumentException("T must be an enum.");

        // Because -1 is the unset marker, an enum member whose value is -1 would also read back as
        // null.
        if (value is UNDEFINED_INT)
            return null;

        // Unboxing an int as T works when T's underlying type is int; the value is not checked
        // against defined members, so 7 becomes (T)7.
        return (T)(object)value; 
    }
}
