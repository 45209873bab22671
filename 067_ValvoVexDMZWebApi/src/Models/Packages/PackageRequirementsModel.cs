using System.Collections.Generic;

namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Model, which contains information about static default requirements that we have while sending DC packages.
    /// This information will be used on the front-end for validation.
    /// </summary>
    public class PackageRequirementsModel
    {
        /// <summary>
        /// Gets or sets default user package expiration hours.
        /// </summary>
        public int DefaultUserPackageExpirationHours { get; set; }

        /// <summary>
        /// Gets or sets maximum user package expiration hours.
        /// </summary>
        public int MaxUserPackageExpirationHours { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether a classification type field is required for sending DC packages.
        /// </summary>
        public bool IsClassificationFieldRequired { get; set; }

        /// <summary>
        /// Gets or sets list of package classification types.
        /// </summary>
        public IEnumerable<PackageClassificationTypeModel> ClassificationTypes { get; set; }
    }
}
