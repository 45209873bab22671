using ValvoVex.DMZ.Application.Contracts.Organizations;

namespace ValvoVex.DMZ.WebApi.Models.Organizations
{
    /// <summary>
    ///     Defines the <see cref="OrgPackageAccessUpdateModel" />
    /// </summary>
    public class OrgPackageAccessUpdateModel : OrgPackageAccessModel
    {
        /// <summary>
        ///     Gets or sets a value indicating whether [apply to all organizations].
        /// </summary>
        /// <value>
        ///     <c>true</c> if [apply to all organizations]; otherwise, <c>false</c>.
        /// </value>
        public bool ApplyToAllOrganizations { get; set; }
    }
}
