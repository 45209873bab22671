/*
 * PATCH body for a user. Its value members are nullable, so properties left out of the request
 * stay null, and unknown JSON properties go to the base class's OverPostedData to be HTML-cleaned.
 */
using ValvoVex.DMZ.Application.Contracts.Users.Enum;
namespace ValvoVex.DMZ.WebApi.Models.Users
{
    public class UserPatchModel: PatchModelBase
    {
        public UserAuthMethodEnum? AuthMethod { get; set; }
        public long? DefaultFolderId { get; set; }
        public string Email { get; set; }
        public UserEmailFormatEnum? EmailFormat { get; set; }
        public bool? ForceChangePassword { get; set; }
        public string Language { get; set; }
        public string Notes { get; set; }
        public UserReceivesNotificationEnum? ReceivesNotification { get; set; }
        public string Password { get; set; }
        public UserPermissionType? Permission { get; set; }
        public long? FolderQuota { get; set; }
        public string FullName { get; set; }
        public UserStatusEnum? Status { get; set; }
        public string StatusNote { get; set; }
    }
}
