using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    ///     Defines the <see cref="OrgPackageAccessModel" />
    /// </summary>
    public class OrgPackageAccessModel
    {
        /// <summary>
        /// Gets or sets a value indicating whether to show ad-hoc transfer entries in the log.
        /// </summary>
        public bool ShowAdHocTransferEntriesInLog { get; set; }

        /// <summary>
        /// Gets or sets the type of packages that the launch pad users will have access to.
        /// </summary>
        public AdminPackageAccessType AdminPackageAccess { get; set; }
    }
}
