using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Result of modifying the Admin Password Reset settings for an Organization.
    /// </summary>
    public class OrgUpdateAdminPasswordResetSettingsResult : HasErrorResult
    {
        /// <summary>
        /// The resultant admin password reset settings from the request.
        /// </summary>
        public OrgAdminPasswordResetSettingsDto OrgAdminPasswordResetSettings { get; set; }
    }
}
