namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Model that describes package mailbox action data that could be accepted in the integrations
    /// </summary>
    public class PackageMailboxActionModel
    {
        /// <summary>
        /// Gets or sets model's package Id property. Used to specify package
        /// </summary>
        public string PackageId { get; set; }

        
        /// <summary>
        /// Gets or sets model's Id property. Used to specify mailbox
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets a model's Action property.
        /// Action describes a specific action of a package to further adjust its mailbox attributes.
        /// </summary>
        public string Action { get; set; }
    }
}
