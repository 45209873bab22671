/*
 * Update request for a user identified by the inherited Id; every field is nullable, so each one
 * can be left unset.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.Application.Contracts.Users;

public class UpdateUserRequest : UserRequest
{
    public UpdateUserRequest() : base() { }
    public UpdateUserRequest(string id) : base(id) { }
    public UserAuthMethodEnum? AuthMethod { get; set; }
    public long? DefaultFolderId { get; set; }
    public string? Email { get; set; }
    public UserEmailFormatEnum? EmailFormat { get; set; }
    public bool? ForceChangePassword { get; set; }
    public string? Language { get; set; }
    public string? Notes { get; set; }
    public UserReceivesNotificationEnum? ReceivesNotification { get; set; }
    public string? Password { get; set; }
    public UserPermissionType? Permission { get; set; }
    public long? FolderQuota { get; set; }
    public string? FullName { get; set; }
    public UserStatusEnum? Status { get; set; }
    public string? StatusNote { get; set; }

    /// <summary>
    /// Whitespace-only or empty passwords count as absent, so "   " returns false.
    /// </summary>
    public bool HasPassword() => !string.IsNullOrWhiteSpace(Password);
    /// <summary>
    /// True whenever Status holds any value, including one not defined in the enum.
    /// </summary>
    public bool HasStatus() => Status.HasValue;
}
