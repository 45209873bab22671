namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Request to modify the Admin Password Reset settings for an Organization.
    /// </summary>
    public class OrgUpdateAdminPasswordResetSettingsRequest : OrgRequest
    {
        /// <summary>
        /// Carries the setting's new value. The target organization comes from the inherited OrgId.
        /// </summary>
        public bool EnableAdminPasswordReset { get; set; }
    }
}
