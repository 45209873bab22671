namespace ValvoVex.DMZ.WebApi.Models.Settings.AdHocTransfer.AgingExpiration
{
    /// <summary>
    /// Model representing Aging and Expiration settings
    /// </summary>
    public class AdHocTransferAgingExpirationModel
    {
        /// <summary>
        /// Number of hours that package remains “new” since the last create/update time
        /// </summary>
        public int PackageRemainsNewForHours { get; set; }

        /// <summary>
        /// Maximum user select-able expiration time in hours.
        /// </summary>
        public int MaxUserPackageExpirationHours { get; set; }

        /// <summary>
        /// Move files to Archive folder when package expires
        /// </summary>
        public bool ArchivePackages { get; set; }
        /// <summary>
        /// Default package expiration time in hours, relative to when the package is created.
        /// This is set when a user selects the Auto option for package expiration.
        /// </summary>
        public int DefaultUserPackageExpirationHours { get; set; }
    }
}
