namespace ValvoVex.DMZ.Application.Contracts.Packages.Requirements
{
    /// <summary>
    /// Bundles the classification rules with the expiration-hour defaults and limits that apply
    /// when packages and requests are composed.
    /// </summary>
    public class PackageRequirementsDto
    {
        /// <summary>
        /// Package classification type requirements.
        /// </summary>
        public ClassificationTypeRequirementsDto ClassificationTypeRequirements { get; set; }

        /// <summary>
        /// The default amount of time before a package or request expires.
        /// </summary>
        public int DefaultUserPackageExpirationHours { get; set; }

        /// <summary>
        /// The maximum amount of time a package or request can expire.
        /// </summary>
        public int MaxUserPackageExpirationHours { get; set; }
    }
}
