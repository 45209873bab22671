namespace ValvoVex.DMZ.WebApi.Models.Packages
{
    /// <summary>
    /// Model that describes simple package classification type
    /// </summary>
    public class SimplePackageClassificationTypeModel
    {
        /// <summary>
        /// Gets or sets model's Id property. Used to identify package classification type
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Gets or sets model's Value property. Used to store package classification type value
        /// </summary>
        public string Value { get; set; }
    }
}
