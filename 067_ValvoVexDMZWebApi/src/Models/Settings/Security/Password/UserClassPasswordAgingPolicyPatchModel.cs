using ValvoVex.DMZ.Application.Contracts.Users.Enum;
using ValvoVex.DMZ.WebApi.Infrastructure.Attributes;

namespace ValvoVex.DMZ.WebApi.Models.Settings.Security.Password
{
    /// <summary>
    /// An object used as input for updating password aging policies for a user class
    /// </summary>
    public class UserClassPasswordAgingPolicyPatchModel
    {
        /// <summary>
        /// The user class to update the password aging policy for
        /// </summary>
        [SwaggerExcludeEnumValue(UserPermissionType.SuperUser)]
        public UserPermissionType UserPermission { get; set; }

        /// <summary>
        /// The ID for the password aging policy to assign to all users of the above user class
        /// </summary>
        public int PolicyId { get; set; }

        /// <summary>
        /// If updating a user class's password aging policy, this should be set to True
        /// if you want to apply the policy to existing users.
        /// Note that RestrictExternalUsers will prevent external accounts from being changed at this time.
        /// This defaults to True.
        /// </summary>
        public bool ApplyToExistingUsers { get; set; } = true;
    }
}
