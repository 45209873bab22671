namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    /// Organization setting for whether admins may reset other admins' passwords.
    /// </summary>
    public class OrgAdminPasswordResetSettingsModel
    {
        /// <summary>
        /// Gets or sets a value indicating whether organization admins can reset other admins passwords.
        /// </summary>
        public bool EnableAdminPasswordReset { get; set; }
    }
}
