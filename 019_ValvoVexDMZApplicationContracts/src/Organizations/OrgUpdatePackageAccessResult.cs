using ValvoVex.DMZ.Application.Contracts.Result;

namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Returns the resulting settings of the current organization only, even when the change was
    /// applied to all organizations.
    /// </summary>
    public class OrgUpdatePackageAccessResult : HasErrorResult
    {
        /// <summary>
        /// The package access settings specific to the current Organization
        /// </summary>
        public OrgAdminPackageAccessSettingsDto OrgAdminPackageAccessSettings { get; set; }
    }
}
