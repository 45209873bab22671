namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// Holds the package access settings that are returned for a single organization.
    /// </summary>
    public class OrgAdminPackageAccessSettingsDto
    {
        /// <summary>
        /// Whether Ad Hoc Transfers have an entry in the Organization Log
        /// </summary>
        public bool ShowAdHocTransferEntriesInLog { get; set; }

        /// <summary>
        /// Access settings from the username/password side
        /// </summary>
        public AdminPackageAccessType AdminPackageAccess { get; set; }


    }
}
