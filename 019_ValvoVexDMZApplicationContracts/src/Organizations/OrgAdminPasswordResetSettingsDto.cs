namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Holds the admin password reset settings that are returned for an organization.
    /// </summary>
    public class OrgAdminPasswordResetSettingsDto
    {
        /// <summary>
        /// Whether Admins can reset passwords
        /// </summary>
        public bool EnableAdminPasswordReset { get; set; }
    }
}
