namespace ValvoVex.DMZ.Application.Contracts.Organizations
{
    /// <summary>
    /// When ApplyToAllOrganizations is true, AdminPackageAccess is applied beyond the OrgId given.
    /// It defaults to false.
    /// </summary>
    public class OrgUpdatePackageAccessRequest : OrgRequest
    {
        /// <summary>
        /// Whether Ad Hoc Transfers have an entry in the Organization Log
        /// </summary>
        public bool ShowAdHocTransferEntriesInLog { get; set; }

        /// <summary>
        /// Access settings from the username/password side
        /// </summary>
        public AdminPackageAccessType AdminPackageAccess { get; set; }

        /// <summary>
        /// Whether to apply the chosen AdminPackageAccess to all Organizations
        /// </summary>
        public bool ApplyToAllOrganizations { get; set; } = false;
    }
}
